Imports System.IO
Imports Xunit

''' <summary>
''' Runs the add-in in a TestHost against the test's server, and judges its account handling by the
''' userinfo.txt it writes in AppData and by the texts of the message boxes it shows.
''' </summary>
Public Class AccountTests

    <Fact>
    Public Sub FirstStartRegistersAndWritesUserInfoThatTheNextStartReads()
        Using host As New TestHost()
            host.Start()
            Dim lines() As String = File.ReadAllLines(Path.Combine(host.AppData, "userinfo.txt"))
            Assert.Equal("username:user@example.com", lines(0))
            Assert.Equal("email:user@example.com", lines(1))
            Assert.Matches("^password:[0-9a-f]{32}$", lines(2))
            Assert.Contains("Successfully created account with username: user@example.com,", host.BoxTexts())
            host.Shutdown()

            ' Clears the recorded boxes so the second start is judged only by its own; with
            ' userinfo.txt present, it must neither register again nor change the file.
            host.Boxes.Clear()
            host.Start()
            Assert.DoesNotContain("registering", host.BoxTexts())
            Assert.Equal(lines, File.ReadAllLines(Path.Combine(host.AppData, "userinfo.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub AFailedRegistrationWritesNoAccount()
        Using host As New TestHost()
            ' With the server stopped before the first start, registration cannot reach it, so no
            ' userinfo.txt may be left behind.
            host.Server.Stop()
            host.Start()
            Assert.False(File.Exists(Path.Combine(host.AppData, "userinfo.txt")))
            Assert.Contains("could not contact the Aldalix Server", host.BoxTexts())
            Assert.DoesNotContain("Successfully created account", host.BoxTexts())
        End Using
    End Sub

    <Fact>
    Public Sub ATakenNameIsRetriedWithANumber()
        Using host As New TestHost()
            host.Start()
            ' Deleting userinfo.txt makes the next start register again with the same address,
            ' which the server already holds, so the username must come back with 2 appended.
            File.Delete(Path.Combine(host.AppData, "userinfo.txt"))
            host.Start()
            Assert.Contains("username:user@example.com2", File.ReadAllLines(Path.Combine(host.AppData, "userinfo.txt")))
        End Using
    End Sub

    <Theory>
    <InlineData("1.1.16", Nothing)>
    <InlineData("1.1.17", "Bugfix release.")>
    <InlineData("1.2.0", "Minor release.")>
    <InlineData("2.0.0", "Major release.")>
    <InlineData("3.0.0", "more than one major release behind")>
    Public Sub TheServersVersionGivesTheMatchingUpdateNotice(ByVal version As String, ByVal notice As String)
        ' Only the version line of the server's ini changes. 1.1.16, its value there, must give no
        ' notice. A later patch, minor or major number picks the bugfix, minor or major text, and
        ' 3.0.0 is two majors ahead.
        Using host As New TestHost(TestHost.ServerIni.Replace("version=1.1.16", "version=" & version))
            host.Start()
            If notice Is Nothing Then
                Assert.DoesNotContain("currently Available version", host.BoxTexts())
            Else
                Assert.Contains(notice, host.BoxTexts())
                Assert.Contains("The currently Available version is Version " & version, host.BoxTexts())
            End If
        End Using
    End Sub

    <Fact>
    Public Sub DebugGizmoWritesTheLog()
        Using host As New TestHost()
            ' Writes a ready account whose debug:gizmo line turns on the log in gogodebug.txt;
            ' both texts must be in the log after Shutdown.
            host.WriteUserInfo("username:someone", "email:someone@example.com", "password:0123", "debug:gizmo")
            host.Start()
            host.Shutdown()
            Dim log As String = File.ReadAllText(Path.Combine(host.AppData, "gogodebug.txt"))
            Assert.Contains("debug mode is now enabled", log)
            Assert.Contains("finished inithandler", log)
        End Using
    End Sub

End Class
