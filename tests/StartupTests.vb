Imports System.IO
Imports Xunit

Public Class StartupTests

    <Fact>
    Public Sub StartupAddsTheButtonsAndEachStoresAldalixFolders()
        Using host As New TestHost()
            host.Start()
            ' Each of the four buttons is looked up by its caption on the Standard command bar.
            For Each caption As String In {"Filter Mail", "Delete as Spam", "Mark Good", "Why?"}
                Assert.NotNull(host.Button(caption))
            Next
            ' Both stores from TestHost's default folders must have both Aldalix folders under
            ' their Inbox after Start.
            For Each store As String In {"Personal Folders", "Work Mail"}
                Assert.True(Directory.Exists(Path.Combine(host.Mailbox, store, "Inbox", "Aldalix Spam")))
                Assert.True(Directory.Exists(Path.Combine(host.Mailbox, store, "Inbox", "Aldalix Questionable")))
            Next
            host.Shutdown()
        End Using
    End Sub

    <Fact>
    Public Sub ShutdownWritesTheVerdictsGivenSinceTheLastRun()
        Using host As New TestHost()
            host.Mail("Personal Folders/Inbox", "a.eml", "bob@ads.example", "News", "hello")
            host.Start()
            host.SelectItems("Personal Folders/Inbox/a.eml")
            host.Click("Delete as Spam")
            ' Delete as Spam alone leaves gogo.dat unwritten. The verdict, 1 for a.eml, appears
            ' only once Shutdown runs.
            Assert.False(File.Exists(Path.Combine(host.AppData, "gogo.dat")))
            host.Shutdown()
            Assert.Contains("a.eml@test.example" & vbTab & "1", File.ReadAllLines(Path.Combine(host.AppData, "gogo.dat")))
        End Using
    End Sub

End Class
