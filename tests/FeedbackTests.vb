Imports System.IO
Imports Xunit

''' <summary>
''' Drives the add-in's feedback buttons through a TestHost and judges them by which files end up in
''' which mailbox folders and by the message box texts. Filter Mail sorts mail into Aldalix
''' Questionable and Aldalix Spam below the Inbox, as the paths used after it show.
''' </summary>
Public Class FeedbackTests

    <Fact>
    Public Sub DeleteAsSpamTeachesTheSenderAndDeletesTheMessages()
        ' A mailbox of only an Inbox and a Deleted Items folder; a.eml from bob is there before
        ' the start, so the first Filter Mail moves it into Aldalix Questionable.
        Using host As New TestHost(folders:={"Personal Folders/Inbox", "Personal Folders/Deleted Items"})
            host.Mail("Personal Folders/Inbox", "a.eml", "bob@ads.example", "News", "hello")
            host.Start()
            host.Click("Filter Mail")
            ' d.eml was never filtered: the server answers 13 and the add-in checks it, then resends.
            host.Mail("Personal Folders/Deleted Items", "d.eml", "eve@ads.example", "Offer", "hello")
            ' A note selected last must not keep the mail before it from being sent.
            File.WriteAllText(Path.Combine(host.Mailbox, "Personal Folders", "Inbox", "note.txt"), "call Bob")
            host.SelectItems("Personal Folders/Inbox/Aldalix Questionable/a.eml", "Personal Folders/Deleted Items/d.eml", "Personal Folders/Inbox/note.txt")
            host.Click("Delete as Spam")
            ' Deleted Items must then hold exactly the two mails: a.eml moved there, d.eml still
            ' there, and the note not among them.
            Assert.Equal({"a.eml", "d.eml"}, host.Files("Personal Folders/Deleted Items"))

            host.Mail("Personal Folders/Inbox", "b.eml", "bob@ads.example", "More news", "hello")
            host.Mail("Personal Folders/Inbox", "e.eml", "eve@ads.example", "More offers", "hello")
            ' With the selection emptied, the next Filter Mail must put both senders' new mail
            ' into Aldalix Spam, which shows the server learned them from the feedback.
            host.SelectItems()
            host.Click("Filter Mail")
            Assert.Equal({"b.eml", "e.eml"}, host.Files("Personal Folders/Inbox/Aldalix Spam"))
        End Using
    End Sub

    <Fact>
    Public Sub MoreThanTwentySelectedGoInBatchesOfTwenty()
        Using host As New TestHost()
            ' The first start writes userinfo.txt; debug:gizmo is then added to it and read by the
            ' second start, so the clicks below are logged.
            host.Start()
            host.AddUserInfo("debug:gizmo")
            Dim names As New List(Of String)
            For i As Integer = 1 To 25
                host.Mail("Personal Folders/Inbox", "m" & i & ".eml", "s" & i & "@ads.example", "News", "hello")
                names.Add("Personal Folders/Inbox/Aldalix Questionable/m" & i & ".eml")
            Next
            host.Start()
            host.Click("Filter Mail")
            host.SelectItems(names.ToArray())
            host.Click("Delete as Spam")
            host.Shutdown()
            ' All 25 selected mails must reach Deleted Items, while the log shows them sent as one
            ' batch of 20 and one of 5.
            Assert.Equal(25, host.Files("Personal Folders/Deleted Items").Length)
            Dim log As String = File.ReadAllText(Path.Combine(host.AppData, "gogodebug.txt"))
            Assert.Contains("giving feedback on array, length20", log)
            Assert.Contains("giving feedback on array, length5", log)
        End Using
    End Sub

    <Fact>
    Public Sub AConnectionLostWhileFeedbackIsResentEndsWithoutAnError()
        Using host As New TestHost(folders:={"Personal Folders/Inbox"})
            ' The second feedback call (the first is refused for its stale hash) answers 13 for
            ' d.eml; after it the server cannot be reached, so the resend fails.
            Dim link As New FailingLink(host.Port, "giveMultipleFeedbackUidl", 2)
            host.WriteIni("include=#@default#inbox")
            ' Rewrites every ":<server port>/" in gogo.ini to the link's port, so the add-in's
            ' calls reach the server only through FailingLink.
            File.WriteAllText(Path.Combine(host.AppData, "gogo.ini"), File.ReadAllText(Path.Combine(host.AppData, "gogo.ini")).Replace(":" & host.Port & "/", ":" & link.Port & "/"))
            host.Mail("Personal Folders/Inbox", "a.eml", "bob@ads.example", "News", "hello")
            host.Start()
            host.Click("Filter Mail")
            host.Mail("Personal Folders/Inbox", "d.eml", "eve@ads.example", "Offer", "hello")
            host.SelectItems("Personal Folders/Inbox/Aldalix Questionable/a.eml", "Personal Folders/Inbox/d.eml")
            host.Click("Delete as Spam")
            ' Both mails must still reach Deleted Items although the resend got no answer, and no
            ' box may mention an exception.
            Assert.Equal({"a.eml", "d.eml"}, host.Files("Personal Folders/Deleted Items"))
            Assert.DoesNotContain("Exception", host.BoxTexts())
        End Using
    End Sub

    <Fact>
    Public Sub MarkGoodMovesMailBackToTheInboxAndTheNextFilterKeepsIt()
        Using host As New TestHost(folders:={"Personal Folders/Inbox", "Personal Folders/Junk E-Mail", "Personal Folders/Deleted Items"})
            host.Mail("Personal Folders/Inbox", "q.eml", "ann@friends.example", "Cheap pills", "for your cold")
            host.Mail("Personal Folders/Inbox", "s0.eml", "bob@friends.example", "Hi", "hello")
            host.Mail("Personal Folders/Inbox", "s.eml", "bob@friends.example", "Lunch", "Friday?")
            host.Mail("Personal Folders/Junk E-Mail", "j.eml", "cid@friends.example", "Casino night", "at the club")
            host.Mail("Personal Folders/Deleted Items", "d.eml", "dan@friends.example", "Lottery", "results")
            host.Start()
            host.SelectItems("Personal Folders/Inbox/s0.eml")
            ' Reporting s0.eml as spam first teaches the server bob's address. The filter after it
            ' then sends s.eml to Aldalix Spam while q.eml lands in Aldalix Questionable, as the
            ' selection below expects.
            host.Click("Delete as Spam")
            host.SelectItems()
            host.Click("Filter Mail")
            host.SelectItems("Personal Folders/Inbox/Aldalix Questionable/q.eml", "Personal Folders/Inbox/Aldalix Spam/s.eml", "Personal Folders/Junk E-Mail/j.eml", "Personal Folders/Deleted Items/d.eml")
            host.Click("Mark Good")
            ' Mark Good brings all four back to the Inbox, from the two filter folders, Junk
            ' E-Mail and Deleted Items alike.
            Assert.Equal({"d.eml", "j.eml", "q.eml", "s.eml"}, host.Files("Personal Folders/Inbox"))
            ' s.eml's stored spam verdict must not undo the user's choice.
            host.SelectItems()
            host.Click("Filter Mail")
            Assert.Equal({"d.eml", "j.eml", "q.eml", "s.eml"}, host.Files("Personal Folders/Inbox"))
        End Using
    End Sub

    <Fact>
    Public Sub WhyShowsTheServersReasonWithoutAnErrorAfterIt()
        Using host As New TestHost()
            host.Mail("Personal Folders/Inbox", "a.eml", "x@ads.example", "Win the lottery", "now")
            host.Start()
            host.Click("Filter Mail")
            host.Boxes.Clear()
            host.SelectItems("Personal Folders/Inbox/Aldalix Questionable/a.eml")
            host.Click("Why?")
            ' Boxes were cleared before the click, so exact equality proves the reason is the only
            ' box shown, with no error box after it.
            Assert.Equal("This message holds the word 'lottery', which is common in spam.", host.BoxTexts())
        End Using
    End Sub

    <Fact>
    Public Sub WhyRefusesAnythingButOneFilteredMail()
        Using host As New TestHost()
            host.Mail("Personal Folders/Inbox", "a.eml", "x@ads.example", "Hi", "there")
            host.Mail("Personal Folders/Inbox", "b.eml", "x@ads.example", "Hi", "there")
            File.WriteAllText(Path.Combine(host.Mailbox, "Personal Folders", "Inbox", "note.txt"), "call Bob")
            host.Start()
            host.Boxes.Clear()
            host.SelectItems()
            ' Four refusals in turn: an empty selection, two mails, a note, and a mail that was
            ' never filtered because Filter Mail was not clicked after the start.
            host.Click("Why?")
            Assert.Equal("Sorry, but you must select a message for the 'Why' feature to work", host.BoxTexts())
            host.Boxes.Clear()
            host.SelectItems("Personal Folders/Inbox/a.eml", "Personal Folders/Inbox/b.eml")
            host.Click("Why?")
            Assert.Equal("Sorry, but the 'Why' feature only works when you have ONE message selected.", host.BoxTexts())
            host.Boxes.Clear()
            host.SelectItems("Personal Folders/Inbox/note.txt")
            host.Click("Why?")
            Assert.StartsWith("This message cannot be filtered, so you can't ask 'Why?'", host.BoxTexts())
            host.Boxes.Clear()
            host.SelectItems("Personal Folders/Inbox/a.eml")
            host.Click("Why?")
            Assert.Equal("Sorry, but it seems as though Aldalix has not processed this message.  Please filter your mail, and then ask why again.", host.BoxTexts())
        End Using
    End Sub

    ''' <summary>
    ''' Passes the add-in's calls on to the test's server until it has passed on the given number
    ''' of calls to operation; after that it drops every call unanswered.
    ''' </summary>
    Private Class FailingLink
        Private ReadOnly listener As New Net.HttpListener
        Public ReadOnly Port As Integer = TestHost.FreePort()

        Public Sub New(ByVal serverPort As Integer, ByVal operation As String, ByVal calls As Integer)
            listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
            listener.Start()
            ' One background thread serves the requests one after another, so calls is touched
            ' only there, and the thread does not keep the test process alive when the test ends.
            Dim worker As New Threading.Thread(
                Sub()
                    While True
                        Dim context As Net.HttpListenerContext = listener.GetContext()
                        Dim request As New MemoryStream
                        ' The whole request body is read before the decision, so it can be
                        ' forwarded as it is and then searched for operation.
                        context.Request.InputStream.CopyTo(request)
                        If calls = 0 Then
                            ' Once the count is spent, every call, whatever its operation, is
                            ' aborted without a reply, so the add-in sees a dropped connection
                            ' rather than an answer.
                            context.Response.Abort()
                            Continue While
                        End If
                        Using web As New Net.WebClient
                            ' Copies the content type and SOAPAction headers and keeps RawUrl, so
                            ' the server sees the same path and query the add-in sent.
                            web.Headers("Content-Type") = context.Request.ContentType
                            web.Headers("SOAPAction") = context.Request.Headers("SOAPAction")
                            Dim reply() As Byte = web.UploadData("http://127.0.0.1:" & serverPort & context.Request.RawUrl, request.ToArray())
                            context.Response.ContentType = web.ResponseHeaders("Content-Type")
                            context.Response.OutputStream.Write(reply, 0, reply.Length)
                        End Using
                        context.Response.Close()
                        ' The count drops only after the reply, so the call that brings calls to
                        ' zero is still answered. With calls at 2, the first two calls naming
                        ' operation go through, and every call after the second is dropped, while
                        ' calls of other operations before that pass freely.
                        If Text.Encoding.UTF8.GetString(request.ToArray()).Contains(operation) Then calls -= 1
                    End While
                End Sub) With {.IsBackground = True}
            worker.Start()
        End Sub
    End Class

End Class
