Imports System.Windows.Forms
Imports System.IO
Imports Xunit

''' <summary>
''' Each test builds a fresh TestHost inside a Using block, so its mailbox, filter server and
''' environment settings are discarded when the test ends. Results are read back as the sorted file
''' names in a mailbox folder.
''' </summary>
Public Class FilterTests

    <Fact>
    Public Sub FilterMailWithNothingSelectedChecksEveryIncludedFolder()
        Using host As New TestHost()
            ' The include list names the default store's inbox and the Work Mail inbox. The
            ' assertions show that subfolders of an included inbox are checked as well, except the
            ' folder named by exclude=skipped. Junk E-Mail lies outside every included folder, so
            ' e.eml stays where it is.
            host.WriteIni("include=#@default#inbox,#work mail#inbox", "exclude=skipped")
            host.Mail("Personal Folders/Inbox", "a.eml", "x@spam.example", "Cheap pills", "buy")
            host.Mail("Personal Folders/Inbox", "b.eml", "ann@friends.example", "Lunch", "Friday?")
            ' c.eml comes from the Projects subfolder, yet it ends up in the inbox's own Aldalix
            ' Questionable folder, not in a folder under Projects.
            host.Mail("Personal Folders/Inbox/Projects", "c.eml", "x@spam.example", "Hello", "a lottery for you")
            host.Mail("Personal Folders/Inbox/Skipped", "d.eml", "x@spam.example", "Casino", "bonus")
            host.Mail("Personal Folders/Junk E-Mail", "e.eml", "x@spam.example", "Casino", "bonus")
            ' f.eml lands in Work Mail's own Aldalix Questionable folder, so each store keeps its
            ' flagged mail to itself.
            host.Mail("Work Mail/Inbox", "f.eml", "x@spam.example", "You are a winner", "claim")
            host.Start()
            host.Click("Filter Mail")
            ' b.eml holds nothing the server knows: unlisted mail is questionable too.
            Assert.Equal({"a.eml", "b.eml", "c.eml"}, host.Files("Personal Folders/Inbox/Aldalix Questionable"))
            Assert.Equal({"d.eml"}, host.Files("Personal Folders/Inbox/Skipped"))
            Assert.Equal({"e.eml"}, host.Files("Personal Folders/Junk E-Mail"))
            Assert.Equal({"f.eml"}, host.Files("Work Mail/Inbox/Aldalix Questionable"))
            ' WindowsLeft waits up to ten seconds for the progress dialog and any message box to
            ' close before it reports.
            Assert.False(host.WindowsLeft())
        End Using
    End Sub

    <Fact>
    Public Sub FilterMailWithASelectionChecksOnlyThoseMessages()
        Using host As New TestHost()
            host.Mail("Personal Folders/Inbox", "a.eml", "x@spam.example", "Cheap pills", "buy")
            host.Mail("Personal Folders/Inbox", "b.eml", "x@spam.example", "Cheap pills", "buy")
            host.Start()
            ' a.eml and b.eml have identical content and only b.eml is selected. Because a.eml
            ' stays put, the selection, not the content, decides what is checked.
            host.SelectItems("Personal Folders/Inbox/b.eml")
            host.Click("Filter Mail")
            Assert.Equal({"a.eml"}, host.Files("Personal Folders/Inbox"))
            Assert.Equal({"b.eml"}, host.Files("Personal Folders/Inbox/Aldalix Questionable"))
        End Using
    End Sub

    <Fact>
    Public Sub MultifilterSendsTheMailInBatches()
        Using host As New TestHost()
            ' The first run comes before AddUserInfo because AddUserInfo appends to userinfo.txt
            ' without creating the application-data folder.
            host.Start()
            host.Shutdown()
            ' The multifilter lines are added before the second Start, so the add-in sees them
            ' when it connects again.
            host.AddUserInfo("multifilter", "debug:gizmo")
            host.Mail("Personal Folders/Inbox", "a.eml", "x@spam.example", "Cheap pills", "buy")
            host.Mail("Personal Folders/Inbox", "b.eml", "y@spam.example", "Hello", "you are a winner")
            host.Start()
            host.Click("Filter Mail")
            host.Shutdown()
            Assert.Equal({"a.eml", "b.eml"}, host.Files("Personal Folders/Inbox/Aldalix Questionable"))
            ' Both messages are expected in a single batch, so the log must report two checked.
            Assert.Contains("multiaction checked 2", File.ReadAllText(Path.Combine(host.AppData, "gogodebug.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub AnExchangeUsersBatchWithInternalMailIsSorted()
        Using host As New TestHost()
            ' "EX" is passed to the fake Outlook.Application as the account type, in place of the
            ' default "SMTP".
            host.Start(type:="EX")
            host.Shutdown()
            host.AddUserInfo("multifilter")
            ' a.eml has no headers at all, only a blank line and a body. The test asks only that
            ' b.eml is still sorted and that no message box mentions an exception.
            File.WriteAllText(Path.Combine(host.Mailbox, "Personal Folders", "Inbox", "a.eml"), vbCrLf & "The meeting moved to 3pm." & vbCrLf)
            host.Mail("Personal Folders/Inbox", "b.eml", "x@spam.example", "Cheap pills", "buy")
            host.Start(type:="EX")
            host.Click("Filter Mail")
            Assert.Contains("b.eml", host.Files("Personal Folders/Inbox/Aldalix Questionable"))
            ' BoxTexts joins every message box text collected so far, so this one check covers all
            ' of them.
            Assert.DoesNotContain("Exception", host.BoxTexts())
        End Using
    End Sub

    <Fact>
    Public Sub StoredVerdictsAreReusedAndSurviveARestart()
        Using host As New TestHost()
            host.Mail("Personal Folders/Inbox", "known.eml", "ann@friends.example", "Lunch", "Friday?")
            host.Mail("Personal Folders/Inbox", "new.eml", "x@spam.example", "Cheap pills", "buy")
            host.Start()
            ' Starting and shutting down once comes before gogo.dat is written into the
            ' application-data folder.
            host.Shutdown()
            ' Each gogo.dat line is a Message-ID without angle brackets, a tab, then a verdict.
            ' known.eml's entry matches the ID that Mail builds from the file name.
            File.WriteAllText(Path.Combine(host.AppData, "gogo.dat"), "known.eml@test.example" & vbTab & "1" & vbLf & "folded@test.example" & vbTab & "1" & vbLf & "bare@test.example" & vbTab & "1" & vbLf)
            ' A Message-ID folded onto the next line, and one without angle brackets.
            File.WriteAllText(Path.Combine(host.Mailbox, "Personal Folders", "Inbox", "folded.eml"), "From: bob@friends.example" & vbCrLf & "Message-ID:" & vbCrLf & " <folded@test.example>" & vbCrLf & vbCrLf & "hi" & vbCrLf)
            File.WriteAllText(Path.Combine(host.Mailbox, "Personal Folders", "Inbox", "bare.eml"), "From: cid@friends.example" & vbCrLf & "Message-ID: bare@test.example" & vbCrLf & vbCrLf & "hi" & vbCrLf)
            host.Start()
            host.Click("Filter Mail")
            host.Shutdown()
            ' All three messages with a stored entry end up in Aldalix Spam, so each was matched
            ' by its Message-ID. new.eml has no entry and is not among them.
            Assert.Equal({"bare.eml", "folded.eml", "known.eml"}, host.Files("Personal Folders/Inbox/Aldalix Spam"))
            Dim stored() As String = File.ReadAllLines(Path.Combine(host.AppData, "gogo.dat"))
            Assert.Contains("known.eml@test.example" & vbTab & "1", stored)
            ' The server's verdict for new.eml is stored as 3 and written back on Shutdown, while
            ' known.eml's existing entry is kept.
            Assert.Contains("new.eml@test.example" & vbTab & "3", stored)
        End Using
    End Sub

    <Fact>
    Public Sub ArrivingMailIsFilteredAfterTheTimer()
        Using host As New TestHost()
            host.Start()
            ' Mail writes into an "incoming" folder outside the stores, and Deliver receives the
            ' path that Mail returns.
            host.App.Deliver(host.Mail("incoming", "a.eml", "x@spam.example", "Cheap pills", "buy"))
            ' The message loop runs for up to 20 seconds so the add-in's timer can fire. It stops
            ' as soon as the questionable folder holds a file.
            host.Pump(20, Function() host.Files("Personal Folders/Inbox/Aldalix Questionable").Any())
            Assert.Equal({"a.eml"}, host.Files("Personal Folders/Inbox/Aldalix Questionable"))
        End Using
    End Sub

    <Fact>
    Public Sub SendReceiveFiltersOnlyWhenItBroughtMail()
        Using host As New TestHost()
            host.Start()
            host.Mail("Personal Folders/Inbox", "old.eml", "x@spam.example", "Cheap pills", "buy")
            ' SyncObjects is 1-based, so this is the session's first Send/Receive group.
            Dim sync As Microsoft.Office.Interop.Outlook.SyncObject = host.App.Session.SyncObjects(1)
            sync.Start()
            ' The first Send/Receive brings nothing, and old.eml stays in the inbox: a sync with
            ' no new mail does not filter.
            Assert.Equal({"old.eml"}, host.Files("Personal Folders/Inbox"))
            sync.Incoming.Add(host.Mail("incoming", "new.eml", "x@spam.example", "Cheap pills", "buy"))
            sync.Start()
            ' There is no pumping here, so filtering must be finished by the time Start returns.
            ' Once new mail arrives, the whole inbox is filtered, which moves old.eml too.
            Assert.Equal({"new.eml", "old.eml"}, host.Files("Personal Folders/Inbox/Aldalix Questionable"))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutOutlooksEventsArrivingMailIsQueuedAndFiltered()
        Using host As New TestHost()
            ' Here refuseEvents sets the fake application's RefuseEvents flag, and auto2k=1 sits
            ' in gogo.ini; delivered mail is still expected in the questionable folder.
            host.WriteIni("include=#@default#inbox", "auto2k=1")
            host.Start(refuseEvents:=True)
            ' Filter Mail is clicked before anything arrives; the test then waits on the message
            ' loop, as in the timer test.
            host.Click("Filter Mail")
            host.App.Deliver(host.Mail("incoming", "a.eml", "x@spam.example", "Cheap pills", "buy"))
            host.Pump(20, Function() host.Files("Personal Folders/Inbox/Aldalix Questionable").Any())
            Assert.Equal({"a.eml"}, host.Files("Personal Folders/Inbox/Aldalix Questionable"))
        End Using
    End Sub

    <Theory>
    <InlineData("once", 1)>
    <InlineData("never", 0)>
    Public Sub TheMessageOfTheDayFollowsItsDisplayMode(ByVal mode As String, ByVal shown As Integer)
        ' vbLf is part of the search text because "displaymotd=" also contains "motd="; only the
        ' line that starts with motd= should be filled in.
        Using host As New TestHost(TestHost.ServerIni.Replace(vbLf & "motd=", vbLf & "motd=Hello from %v").Replace("displaymotd=always", "displaymotd=" & mode))
            host.Mail("Personal Folders/Inbox", "a.eml", "ann@friends.example", "Lunch", "Friday?")
            host.Start()
            host.Click("Filter Mail")
            host.Click("Filter Mail")
            ' %v is expected to become "1.1.16 Beta". Across two Filter Mail runs, "once" must
            ' show the message a single time and "never" not at all.
            Assert.Equal(shown, host.Boxes.Where(Function(b) b = "Hello from 1.1.16 Beta").Count)
        End Using
    End Sub

    <Fact>
    Public Sub CancelInTheProgressDialogStopsTheRun()
        Using host As New TestHost()
            ' Two hundred messages keep the run going long enough for the canceller to find the
            ' progress dialog while it is open.
            For i As Integer = 1 To 200
                host.Mail("Personal Folders/Inbox", "m" & i & ".eml", "x@spam.example", "Cheap pills", "buy")
            Next
            host.Start()
            ' The background thread polls every 50 ms for the first visible form that has a
            ' CancelButton. It then clicks that button through BeginInvoke, so the click runs on
            ' the form's own thread.
            Dim canceller As New Threading.Thread(
                Sub()
                    Dim dialog As Form = Nothing
                    While dialog Is Nothing
                        Threading.Thread.Sleep(50)
                        dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso f.CancelButton IsNot Nothing)
                    End While
                    dialog.BeginInvoke(New MethodInvoker(AddressOf CType(dialog.CancelButton, Button).PerformClick))
                End Sub) With {.IsBackground = True}
            canceller.Start()
            host.Click("Filter Mail")
            ' The range 0 to 199 only proves the run did not finish; the cancel may land before
            ' the first move.
            Assert.InRange(host.Files("Personal Folders/Inbox/Aldalix Questionable").Length, 0, 199)
            Assert.False(host.WindowsLeft())
            ' A second run, with no canceller, must move the rest, ending with all 200 messages.
            host.Click("Filter Mail")
            Assert.Equal(200, host.Files("Personal Folders/Inbox/Aldalix Questionable").Length)
        End Using
    End Sub

    <Fact>
    Public Sub AStoppedServerEndsTheRunWithTheCodesMessage()
        Using host As New TestHost()
            host.Mail("Personal Folders/Inbox", "a.eml", "x@spam.example", "Cheap pills", "buy")
            host.Mail("Personal Folders/Inbox", "b.eml", "x@spam.example", "Cheap pills", "buy")
            host.Start()
            ' The server is stopped only after the add-in has started, so it is the filter run
            ' itself that cannot reach it.
            host.Server.Stop()
            host.Click("Filter Mail")
            ' A refused connection ends in the timed-out message; Mono sometimes reports it as another error.
            Assert.True(host.Boxes.Where(Function(b) b.StartsWith("Your connection to the Aldalix Server has timed out.") Or b.StartsWith("There was a problem connecting to the Aldalix Server (1005.12).")).Count = 1, host.BoxTexts())
            ' Neither message is moved when the server cannot be reached.
            Assert.Equal({"a.eml", "b.eml"}, host.Files("Personal Folders/Inbox"))
            Assert.False(host.WindowsLeft())
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownUserGetsTheAccountMessage()
        Using host As New TestHost()
            ' WriteUserInfo creates the folder and replaces userinfo.txt entirely, leaving only an
            ' account the server does not know.
            host.WriteUserInfo("username:nobody", "email:nobody@example.com", "password:0123")
            host.Mail("Personal Folders/Inbox", "a.eml", "x@spam.example", "Cheap pills", "buy")
            host.Start()
            host.Click("Filter Mail")
            Assert.Contains("does not know about a user named nobody", host.BoxTexts())
        End Using
    End Sub

End Class
