' Classifies Outlook mail items as spam, good or questionable by sending trimmed headers and
' bodies to a remote web service, either one item at a time or in a batch. ProcessMail and
' ProcessMailMulti call SpamCheck or SpamCheckMulti and add each item to one of three collections.
' SpamCheckMulti first uses PreCheck to reuse verdicts that GetFilteredStatus already holds, and
' sends only the remaining items through MultiAction. Both network paths make up to two calls,
' refreshing the hash between them, and pass results to AddCurrentData. On error codes they hide
' form1, tell the user and set threadStop, after which SpamCheck refuses further work.
' CreateFolders walks the MAPI stores and calls DoFolders for each inbox it finds.
Imports Extensibility
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports System.Web.Services.Protocols
Imports System.Net
Imports System.Threading
Imports System.IO

Partial Public Class Connect
    Implements Extensibility.IDTExtensibility2
    ''' <summary>
    ''' Returns one status code for a single message; the function has no declared type. It first
    ''' looks for a verdict cached by GetFilteredStatus and calls the service only when none is
    ''' found. The result is either a verdict, WS_UNLISTED, or an error code from the mapping at the
    ''' end.
    ''' </summary>
    Public Function SpamCheck(ByRef Red As Redemption.SafeMailItem, ByVal md5 As String)
        ' threadStop is set by any failure branch here or in MultiAction, so once one check fails
        ' every later call returns WS_SERVER_ERROR without touching the server.
        If threadStop Then
            Return WS_SERVER_ERROR
        End If
        Dim body, htmlbody As String
        Try
            Dim PR_TRANSPORT_MESSAGE_HEADERS As Object = &H7D001E
            Dim headers As String
            headers = Red.Fields(PR_TRANSPORT_MESSAGE_HEADERS)
            ' Headerless mail is rejected as WS_UNKNOWN_USER unless userType is "EX". In that case
            ' nothing in this branch returns, so control reaches the final Return WS_SERVER_ERROR
            ' after the Try.
            If headers Is Nothing Then
                If userType.Equals("EX") Then
                    ' do nothing
                Else
                    Return WS_UNKNOWN_USER
                End If
            Else
                Dim msgID As String = GetMessageID(headers)
                ' Only a recorded spam or good verdict skips the network call; any other recorded
                ' status leads to a fresh check.
                Dim status As Integer = GetFilteredStatus(msgID)
                If status = WS_SPAM Or status = WS_GOOD Then
                    Return status
                End If
                ' A failure reading either body is shown to the user but is not fatal. The
                ' variable stays Nothing and becomes "" below.
                Try
                    body = Red.Body
                Catch ex As Exception
                    MessageBox("Error 113 " + ex.ToString + vbNewLine + ex.StackTrace)
                End Try
                Try
                    htmlbody = Red.HTMLBody
                Catch ex As Exception
                    MessageBox("Error 114 " + ex.ToString + vbNewLine + ex.StackTrace)
                End Try
                ' Bodies are cut to their first 2000 characters to bound the request; for example,
                ' a 5000-character body sends characters 0 to 1999.
                If Not body Is Nothing Then
                    If body.Length > 2000 Then
                        body = body.Substring(0, 2000)
                    End If
                Else
                    body = ""
                End If
                If Not htmlbody Is Nothing Then
                    If htmlbody.Length > 2000 Then
                        htmlbody = htmlbody.Substring(0, 2000)
                    End If
                Else
                    htmlbody = ""
                End If
                ' FilterIllegalXML takes its argument ByRef and replaces each string in place,
                ' dropping any line that holds a character from illegals before the text goes into
                ' the request.
                FilterIllegalXML(headers)
                FilterIllegalXML(body)
                FilterIllegalXML(htmlbody)
                Dim counter As Integer = 0
                Dim result As Integer = 100
                Dim lastEx As Exception = Nothing
                service.Timeout = 10000
                ' At most two calls are made. The loop repeats only while result is above
                ' WS_UNLISTED, and the starting value of 100 forces the first call.
                While counter < 2 And result > WS_UNLISTED
                    Try
                        result = service.checkSpamOutlook(username, md5, headers, body, htmlbody, msgID)
                        debug("filtering message " & msgID & ", and status = " & result)
                        ' WS_NO_TIME and WS_INVALID_PASSWORD make a fresh hash of the password joined with the server's
                        ' time; for example, password "pw" at time 1234 gives getHash("pw1234").
                        ' md5 is ByVal, so the new value lives only for this call's retry.
                        If result = WS_NO_TIME Or result = WS_INVALID_PASSWORD Then
                            ' it could be that this password has expired; while this
                            ' does not happen too often, we must now change the password
                            ' and try again.
                            Dim currentTime As Long = service.getTime(username)
                            md5 = password & currentTime
                            md5 = getHash(md5)
                        End If
                    Catch soapex As SoapException
                        ' Exceptions are turned into status codes so the loop condition and the
                        ' mapping below treat them like server replies. Any WebException counts as
                        ' WS_TIMEOUT, whatever its cause.
                        result = WS_EXCEPTION
                        lastEx = soapex
                    Catch timex As WebException
                        result = WS_TIMEOUT
                        lastEx = timex
                    Catch e As Exception
                        result = WS_EXCEPTION
                        lastEx = e
                    End Try
                    counter = counter + 1
                End While
                ' The final result, error codes included, is passed to AddCurrentData before it is
                ' mapped.
                AddCurrentData(msgID, result)
                ' Codes below WS_UNLISTED are verdicts and go back as they are; so does an
                ' unlisted message, which ProcessMail queues as questionable.
                If result < WS_UNLISTED Then
                    Return result
                ElseIf result = WS_UNLISTED Then
                    Return WS_UNLISTED
                End If

                ' Each error branch hides form1, shows a message and sets threadStop;
                ' WS_INVALID_PERMISSION also sets halt. Both WS_NO_TIME and WS_INVALID_PASSWORD
                ' return WS_SERVER_ERROR, so callers cannot tell them apart. A code that matches
                ' no branch is shown raw and returned as WS_EXCEPTION.
                If result = WS_NO_TIME Then
                    form1.Hide()
                    MessageBox("There seems to be an error  (1005.5) with the Aldalix Server.  Please check your internet connection and try again in a few minutes.")
                    threadStop = True
                    Return WS_SERVER_ERROR
                ElseIf result = WS_INVALID_PASSWORD Then
                    form1.Hide()
                    MessageBox("It seems as though you have an invalid password with the Aldalix Server.  If this error continues, locate userinfo.txt on your hard drive, and delete this file.")
                    threadStop = True
                    Return WS_SERVER_ERROR
                ElseIf result = WS_SERVER_ERROR Then
                    form1.Hide()
                    MessageBox("There seems to be an error  (1005.7) with the Aldalix Server.  Please check your internet connection and try again in a few minutes.")
                    threadStop = True
                    Return WS_SERVER_ERROR
                ElseIf result = WS_UNKNOWN_USER Then
                    form1.Hide()
                    MessageBox("There seems to be a problem with your account.  Namely, the Aldalix Server does not know about a user named " + username + ".  If this error continues, locate userinfo.txt on your hard drive, and delete the file.")
                    threadStop = True
                    Return WS_UNKNOWN_USER
                ElseIf result = WS_INVALID_PERMISSION Then
                    form1.Hide()
                    MessageBox("Sorry, but your account doesn't seem to be registered to use this service.")
                    threadStop = True
                    halt = True
                    Return WS_INVALID_PERMISSION
                ElseIf result = WS_EXCEPTION Then
                    form1.Hide()
                    MessageBox("There was a problem connecting to the Aldalix Server (1005.12).  Please wait a few minutes and try again.")
                    threadStop = True
                    Return WS_EXCEPTION
                ElseIf result = WS_DATABASE_ERROR Then
                    form1.Hide()
                    MessageBox("There is a problem with the Aldalix Server. (Error: 16)")
                    threadStop = True
                    Return WS_DATABASE_ERROR
                ElseIf result = WS_TIMEOUT Then
                    form1.Hide()
                    MessageBox("Your connection to the Aldalix Server has timed out.  Please wait a few minutes and try again.")
                    threadStop = True
                    Return WS_TIMEOUT
                Else
                    threadStop = True
                    MessageBox("Error: 111a, Status: " & result)
                    Return WS_EXCEPTION
                End If
            End If
        Catch ex As Exception
            ' Any unexpected failure, including reading the headers, returns WS_SERVER_ERROR
            ' without setting threadStop, so later calls still try.
            MessageBox("Error 111b " + ex.ToString + vbNewLine + ex.StackTrace)
            Return WS_SERVER_ERROR
        End Try
        ' Reached only for headerless mail of an "EX" user.
        Return WS_SERVER_ERROR
    End Function
    ''' <summary>
    ''' Does the same header and cache lookup as SpamCheck but never calls the service. It returns a
    ''' cached spam or good verdict, or WS_UNKNOWN_MESSAGE when the item needs checking. Headerless
    ''' mail gives WS_UNKNOWN_USER, or WS_SERVER_ERROR for an "EX" user via the final return.
    ''' SpamCheckMulti treats WS_SERVER_ERROR like WS_UNKNOWN_MESSAGE, so that internal mail is
    ''' still sent in the batch.
    ''' </summary>
    Public Function PreCheck(ByRef Red As Redemption.SafeMailItem) As Integer
        Try
            Dim PR_TRANSPORT_MESSAGE_HEADERS As Object = &H7D001E
            Dim headers As String
            headers = Red.Fields(PR_TRANSPORT_MESSAGE_HEADERS)
            If headers Is Nothing Then
                If userType.Equals("EX") Then
                    debug("not doing anything -- internal mail -- " + Red.Body)
                Else
                    Return WS_UNKNOWN_USER
                End If
            Else
                Dim msgID As String = GetMessageID(headers)
                Dim status As Integer = GetFilteredStatus(msgID)
                If status = WS_SPAM Or status = WS_GOOD Then
                    Return status
                End If
                Return WS_UNKNOWN_MESSAGE
            End If
        Catch ex As Exception
            MessageBox("Error 111b " + ex.ToString + vbNewLine + ex.StackTrace)
            Return WS_SERVER_ERROR
        End Try
        Return WS_SERVER_ERROR
    End Function
    ''' <summary>
    ''' Returns one status per item, aligned with Reds by index. For example, if PreCheck gives
    ''' GOOD, UNKNOWN_MESSAGE, SPAM, UNKNOWN_MESSAGE, then found is {1, 3}, RedList holds items 1
    ''' and 3, and MultiAction's two results are copied into resStats(1) and resStats(3).
    ''' </summary>
    Public Function SpamCheckMulti(ByRef Reds() As Redemption.SafeMailItem, ByVal md5 As String) As Integer()
        Try
            Dim j As Integer = 0
            Dim resStats(Reds.Length - 1) As Integer
            Dim found As ArrayList = New ArrayList
            While j < Reds.Length
                Dim res = PreCheck(Reds(j))
                ' A WS_UNKNOWN_USER from PreCheck is kept as that item's result and the item is
                ' not sent.
                If res = WS_SERVER_ERROR Or res = WS_UNKNOWN_MESSAGE Then
                    found.Add(j)
                Else
                    resStats(j) = res
                End If
                j = j + 1
            End While
            j = 0
            ' When found is empty the bound is -1, giving an empty array, and the check below
            ' skips the service call.
            Dim RedList(found.Count - 1) As Redemption.SafeMailItem
            While j < found.Count
                Dim jj As Integer = found(j)
                RedList(j) = Reds(jj)
                j = j + 1
            End While
            If found.Count > 0 Then
                Dim res As Integer() = MultiAction(RedList, md5)
                ' The batch is judged by its first entry only. On failure the error code
                ' overwrites resStats(0), even if item 0 had a cached verdict, because
                ' ProcessMailMulti reads resStats(0) to detect failure.
                If res(0) < WS_UNLISTED Then
                    j = 0
                    While j < found.Count
                        Dim jj As Integer = found(j)
                        resStats(jj) = res(j)
                        j = j + 1
                    End While
                Else
                    resStats(0) = res(0)
                End If
            End If
            Return resStats
        Catch ex As Exception
            MessageBox(ex.ToString)
            ' On an exception the returned array has a single element and no longer lines up with
            ' Reds.
            Return New Integer() {WS_SERVER_ERROR}
        End Try
    End Function

    ''' <summary>
    ''' Builds four parallel arrays indexed like Reds and sends them in one batch call, made at most
    ''' twice. The returned array holds one status per item, and its first entry also carries the
    ''' batch's error code. No cache lookup is done here; SpamCheckMulti has already filtered the
    ''' items.
    ''' </summary>
    Public Function MultiAction(ByRef Reds() As Redemption.SafeMailItem, ByVal md5 As String) As Integer()
        Dim allHeaders(Reds.Length - 1) As String
        Dim bodies(Reds.Length - 1) As String
        Dim htmls(Reds.Length - 1) As String
        Dim ids(Reds.Length - 1) As String

        debug("multiaction checking: " & Reds.Length)

        Dim i As Integer = 0
        Dim PR_TRANSPORT_MESSAGE_HEADERS As Object = &H7D001E
        While i < Reds.Length
            Dim Red = Reds(i)
            Dim headers As String = Red.Fields(PR_TRANSPORT_MESSAGE_HEADERS)
            ' An "EX" user's internal mail has no headers; PreCheck still sends it, with none.
            If headers Is Nothing Then headers = ""
            Dim msgID As String = GetMessageID(headers)
            ' These start as "", but the assignments below can still leave Nothing, so the checks
            ' after them are still needed.
            Dim body As String = ""
            Dim html As String = ""
            Try
                body = Red.Body
            Catch ex As Exception
                MessageBox("Error 113 " + ex.ToString + vbNewLine + ex.StackTrace)
            End Try
            Try
                html = Red.HTMLBody
            Catch ex As Exception
                MessageBox("Error 114 " + ex.ToString + vbNewLine + ex.StackTrace)
            End Try
            If Not body Is Nothing Then
                If body.Length > 2000 Then
                    body = body.Substring(0, 2000)
                End If
            Else
                body = ""
            End If
            If Not html Is Nothing Then
                If html.Length > 2000 Then
                    html = html.Substring(0, 2000)
                End If
            Else
                html = ""
            End If
            FilterIllegalXML(headers)
            FilterIllegalXML(body)
            FilterIllegalXML(html)
            allHeaders(i) = headers
            bodies(i) = body
            htmls(i) = html
            ids(i) = msgID
            i = i + 1
        End While
        Dim lastEx As Exception = Nothing
        ' Every entry starts at 100 so that the loop test on result(0) forces the first call.
        Dim result(allHeaders.Length - 1) As Integer
        Dim j As Integer = 0
        While j < result.Length
            result(j) = 100
            j = j + 1
        End While
        i = 0
        service.Timeout = 12000
        ' The loop tests only result(0). For example, if the first call returns WS_NO_TIME there,
        ' a new md5 is made and a second call follows. After two calls the loop stops whatever the
        ' outcome.
        While i < 2 And result(0) > WS_UNLISTED
            Try
                ' The service's array replaces result entirely; the loops below index it by the
                ' positions in ids.
                result = service.checkSpamOutlookMulti(username, md5, allHeaders, bodies, htmls, ids)
                debug("strs.length = " & allHeaders.Length & ", results length = " & result.Length)
                j = 0
                While j < ids.Length
                    debug("filtering message " & ids(j) & ", and status = " & result(j))
                    j = j + 1
                End While
                ' The password and server time are hashed again as in SpamCheck; md5 is ByVal, so
                ' the new hash serves only the second call.
                If result(0) = WS_NO_TIME Or result(0) = WS_INVALID_PASSWORD Then
                    ' it could be that this password has expired; while this
                    ' does not happen too often, we must now change the password
                    ' and try again.
                    Dim currentTime As Long = service.getTime(username)
                    md5 = password & currentTime
                    md5 = getHash(md5)
                End If
            Catch soapex As SoapException
                ' On failure only result(0) is overwritten. The other entries keep 100, or values
                ' from an earlier successful call.
                result(0) = WS_EXCEPTION
                lastEx = soapex
                debug("multiloop a: " + soapex.ToString)
            Catch timex As WebException
                result(0) = WS_TIMEOUT
                lastEx = timex
                debug("multiloop b: " + timex.ToString)
            Catch e As Exception
                result(0) = WS_EXCEPTION
                lastEx = e
                debug("multiloop c: " + e.ToString)
            End Try
            i = i + 1
        End While
        ' Each WS_UNLISTED entry becomes WS_QUESTIONABLE before it is recorded. Every entry goes
        ' to AddCurrentData, including an error code in result(0) and any leftover 100s.
        j = 0
        While j < ids.Length
            If result(j) = WS_UNLISTED Then
                result(j) = WS_QUESTIONABLE
            End If
            debug("result for item " & j & " is " & result(j))
            AddCurrentData(ids(j), result(j))
            j = j + 1
        End While
        debug("multiaction checked " & Reds.Length)
        If result(0) < WS_UNLISTED Then
            Return result
        ElseIf result(0) = WS_UNLISTED Then
            MessageBox("multi shouldnt have unlisted -- error 501b")
            Return result
        End If
        ' The messages match SpamCheck's, but no branch returns. After the chain, result(0) is
        ' overwritten with WS_SERVER_ERROR, so callers see a single error code whatever the cause.
        If result(0) = WS_NO_TIME Then
            form1.Hide()
            MessageBox("There seems to be an error  (1005.5a) with the Aldalix Server.  Please check your internet connection and try again in a few minutes.")
            threadStop = True
        ElseIf result(0) = WS_INVALID_PASSWORD Then
            form1.Hide()
            MessageBox("It seems as though you have an invalid password with the Aldalix Server.  If this error continues, locate userinfo.txt on your hard drive, and delete this file.")
            threadStop = True
        ElseIf result(0) = WS_SERVER_ERROR Then
            form1.Hide()
            MessageBox("There seems to be an error  (1005.7a) with the Aldalix Server.  Please check your internet connection and try again in a few minutes.")
            threadStop = True
        ElseIf result(0) = WS_UNKNOWN_USER Then
            form1.Hide()
            MessageBox("There seems to be a problem with your account.  Namely, the Aldalix Server does not know about a user named " + username + ".  If this error continues, locate userinfo.txt on your hard drive, and delete the file.")
            threadStop = True
        ElseIf result(0) = WS_INVALID_PERMISSION Then
            form1.Hide()
            MessageBox("Sorry, but your account doesn't seem to be registered to use this service.")
            threadStop = True
            halt = True
        ElseIf result(0) = WS_EXCEPTION Then
            form1.Hide()
            MessageBox("There was a problem connecting to the Aldalix Server (1005.12a).  Please wait a few minutes and try again. - ")
            threadStop = True
        ElseIf result(0) = WS_DATABASE_ERROR Then
            form1.Hide()
            MessageBox("There is a problem with the Aldalix Server. (Error: 16a)")
            threadStop = True
        ElseIf result(0) = WS_TIMEOUT Then
            form1.Hide()
            MessageBox("The connection to the Aldalix Server has timed out.  Please wait a few minutes and try again.")
            threadStop = True
        Else
            threadStop = True
            MessageBox("Error: MU101, Status: " & result(0))
        End If
        result(0) = WS_SERVER_ERROR
        Return result
    End Function
    ''' <summary>
    ''' Returns True once mymail is added to the spam, good or questionable collection, and False
    ''' for any other code or exception. It adds the Outlook MailItem, not the Redemption wrapper
    ''' that SpamCheck read.
    ''' </summary>
    Public Function ProcessMail(ByRef Red As Redemption.SafeMailItem, ByVal username As String, ByVal md5 As String, ByRef mymail As Outlook.MailItem, ByRef moveq As Collection, ByRef moves As Collection, ByRef moveg As Collection)
        Try
            Dim result As Integer = SpamCheck(Red, md5)
            If result = WS_SPAM Then
                moves.Add(mymail)
                Return True
            ElseIf result = WS_GOOD Then
                moveg.Add(mymail)
                Return True
            ElseIf result = WS_QUESTIONABLE Or result = WS_UNLISTED Then
                moveq.Add(mymail)
                Return True
            End If
            Return False
        Catch e As Exception
            MessageBox("Error 110 " + e.ToString + vbNewLine + e.StackTrace)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' mymails must align by index with Reds, since stats(i) decides where mymails(i) goes. A
    ''' stats(0) at or above WS_UNLISTED is taken as a batch error and nothing is moved.
    ''' </summary>
    Public Function ProcessMailMulti(ByRef Reds() As Redemption.SafeMailItem, ByVal username As String, ByVal md5 As String, ByRef mymails() As Outlook.MailItem, ByRef moveq As Collection, ByRef moves As Collection, ByRef moveg As Collection) As Boolean
        Dim i As Integer = 0
        Try
            Dim stats As Integer() = SpamCheckMulti(Reds, md5)
            If stats(0) >= WS_UNLISTED Then
                ' basically, we have an error code
                Return False
            End If
            ' A length mismatch is only reported. The loop still reads stats(i) for each mail, and
            ' any exception from that is caught below and returns False.
            If mymails.Length <> stats.Length Then
                MessageBox("mymails.length != stats.length,  " & mymails.Length & "!=" & stats.Length)
            End If
            While i < mymails.Length
                If Not mymails(i) Is Nothing Then
                    If stats(i) = WS_SPAM Then
                        moves.Add(mymails(i))
                    ElseIf stats(i) = WS_GOOD Then
                        moveg.Add(mymails(i))
                    ElseIf stats(i) = WS_QUESTIONABLE Or stats(i) = WS_UNLISTED Then
                        moveq.Add(mymails(i))
                    Else
                        debug("spamcheckmulti returns something weird: " & stats(i))
                        ' An unexpected code on the first item aborts with False, possibly after
                        ' nothing was moved. On later items it is logged and skipped, and the
                        ' remaining mails are still sorted.
                        If i = 0 Then
                            Return False
                        End If
                    End If
                Else
                    debug("error PMM-01")
                End If
                i = i + 1
            End While
            Return True
        Catch e As Exception
            MessageBox("Error 110 " + e.ToString + vbNewLine + e.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like ProcessMail but takes a Redemption MessageItem, checks it with
    ''' SpamCheckRedemption, and adds that item itself to the chosen collection.
    ''' </summary>
    Public Function ProcessMailRedemption(ByRef Red As Redemption.MessageItem, ByVal username As String, ByVal md5 As String, ByRef moveq As Collection, ByRef moves As Collection, ByRef moveg As Collection)
        Try
            Dim result As Integer = SpamCheckRedemption(Red, md5)
            If result = WS_SPAM Then
                moves.Add(Red)
                Return True
            ElseIf result = WS_GOOD Then
                moveg.Add(Red)
                Return True
            ElseIf result = WS_QUESTIONABLE Or result = WS_UNLISTED Then
                moveq.Add(Red)
                Return True
            End If
            Return False
        Catch e As Exception
            MessageBox("Error 110 " + e.ToString + vbNewLine + e.StackTrace)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' True when str holds any character of illegals; a Nothing str raises an exception.
    ''' </summary>
    Public Function ContainsIllegalXML(ByVal str As String)
        If str.IndexOfAny(illegals) > -1 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' CChar keeps only the first character of vbNewLine, so the split is on carriage return alone
    ''' and each later piece keeps its line feed. Each kept piece gets a vbNewLine in front, so "a"
    ''' CR LF "b" becomes CR LF "a" CR LF LF "b", and an empty string becomes a lone vbNewLine.
    ''' </summary>
    Public Sub FilterIllegalXML(ByRef str As String)
        Dim str2() As String = str.Split(CChar(vbNewLine))
        Dim string1 As String
        str = ""
        For Each string1 In str2
            If ContainsIllegalXML(string1) = False Then
                str += (vbNewLine + string1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Outlook collections are 1-based, hence the loops from 1 to Count. Top-level folders named
    ''' "archive folders", in any case, are skipped. DoFolders gets each subfolder named "inbox"
    ''' together with its parent. Nested Try blocks report a failing store or subfolder and carry on
    ''' with the rest.
    ''' </summary>
    Public Sub CreateFolders()
        Try
            Dim folders As Outlook.Folders = OutlookNoEvents.GetNamespace("MAPI").Folders
            Dim folder As Outlook.MAPIFolder
            Dim subfolder As Outlook.MAPIFolder
            topLevelCount = folders.Count
            For toplevel = 1 To (folders.Count)
                Try
                    folder = folders(toplevel)
                    If Not folder.Name.ToString.ToLower.Equals("archive folders") Then
                        Try
                            For second = 1 To folder.Folders.Count
                                Try
                                    subfolder = folder.Folders(second)
                                    If subfolder.Name.ToString.ToLower.Equals("inbox") Then
                                        DoFolders(subfolder, folder)
                                    End If
                                Catch outer As Exception
                                    MessageBox("Error C01: " + outer.ToString)
                                End Try
                            Next
                        Catch outer4 As Exception
                            MessageBox("Error C04: " + outer4.Message)
                        End Try
                    End If

                Catch outer2 As Exception
                    MessageBox("Error C02: " + outer2.ToString)
                End Try

            Next
        Catch outer3 As Exception
            MessageBox("Error C03: " + outer3.ToString + vbNewLine + outer3.StackTrace)
        End Try
    End Sub

End Class
