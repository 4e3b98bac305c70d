Imports System.IO
Imports Xunit

Public Class StartupTests

    <Fact>
    Public Sub StartupAddsTheButtonsAndEachStoresAldalixFolders()
        Using host As New TestHost()
            host.Start()
            For Each caption As String In {"Filter Mail", "Delete as Spam", "Mark Good", "Why?"}
                Assert.NotNull(host.Button(caption))
            Next
            For Each store As String In {"Personal Folders", "Work Mail"}
                Assert.True(Directory.Exists(Path.Combine(host.Mailbox, store, "Inbox", "Aldalix Spam")))
                Assert.True(Directory.Exists(Path.Combine(host.Mailbox, store, "Inbox", "Aldalix Questionable")))
            Next
            host.Shutdown()
        End Using
    End Sub

End Class
