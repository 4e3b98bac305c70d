' Sends the user's spam verdicts on mail to a remote web service, asks it why a message was
' classified, builds a message key from a Message-ID header, and moves Outlook items between
' paired folders. Each service call signs in with getHash of the stored password joined to a
' server time. That time starts at 0 and is fetched again with service.getTime when the server
' answers WS_NO_TIME (and, for batch feedback, WS_INVALID_PASSWORD), and the call is then retried
' a fixed number of times. The three service methods do nothing useful while halt is set or
' username is empty. Failures are reported through MessageBox, MsgBox or debug rather than thrown,
' and service status codes reach callers through the ByRef err argument.
Imports Extensibility
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Office = Microsoft.Office.Core
Imports System.Windows.Forms

Partial Public Class Connect
    Implements Extensibility.IDTExtensibility2
    ''' <summary>
    ''' Returns the server's explanation for one message, found by its UIDL. On success the result
    ''' is reply(1). After three failed tries it is Nothing. It is "" when halt is set, when
    ''' username is empty, or when an exception escapes. red is not used here.
    ''' </summary>
    Private Function GetDecisionInfo(ByRef red As Redemption.SafeMailItem, ByVal uidl As String, ByRef err As Integer) As String
        Me.debug("getdecisioninfo")
        Try
            If Not halt Then
                ' The timeout is set on the shared service object on every call, so the value from
                ' whichever of these methods ran last stays in force until another one sets its
                ' own.
                service.Timeout = 10000

                ' time is never assigned before this line, so it is 0 and the first hash is of
                ' the password followed by "0". A fresh server time is fetched only after
                ' WS_NO_TIME.
                Dim time As Long
                Dim pass As String
                pass = password & time
                pass = getHash(pass)
                Me.debug("about to get decision")
                'message will be the md5
                If Not username = vbNullString Then
                    ' reply is read as a two-element array: element 0 is the status code and
                    ' element 1 is the response text, which on failure is also put into the
                    ' server-error message.
                    Dim reply As Object() = Nothing
                    Dim responce As String = ""
                    Try
                        ' An exception here leaves reply as Nothing, and that is treated below as
                        ' WS_SERVER_ERROR.
                        reply = service.getDecision(username, pass, uidl)
                    Catch e As Exception

                    End Try
                    Dim status As Integer = 0
                    If reply Is Nothing Then
                        status = WS_SERVER_ERROR
                    Else
                        status = reply(0)
                        responce = reply(1)
                    End If
                    Dim cont As Boolean = True
                    Dim index As Integer = 0
                    Dim e2 As Exception = Nothing
                    Me.debug("about to start loop")
                    ' WS_SERVER_SUCCESS is the only success. The first call above plus the calls
                    ' at index 1 and 2 make three tries in all. At index 3 the last status is
                    ' shown and Nothing is returned without setting err.
                    While Not status = WS_SERVER_SUCCESS And cont
                        index += 1
                        ' The counter rises once per pass, so with a status that keeps failing,
                        ' passes 1 and 2 retry and pass 3 reports. For example, WS_UNKNOWN_USER
                        ' three times in a row gives one message and a Nothing result.
                        If index = 3 Then
                            cont = False
                            If status = WS_INVALID_PASSWORD Then
                                MessageBox("It seems as though you have an invalid password with the Aldalix Server.  If this error continues, locate userinfo.txt on your hard drive, and delete this file.")
                            ElseIf status = WS_SERVER_ERROR Then
                                MessageBox("There seems to be an error (1001) with the Aldalix Server.  ErrorMsg: " & responce)
                            ElseIf status = WS_SERVER_SUCCESS Then
                                'already filtered, remove spam if it checks out
                            ElseIf status = WS_UNKNOWN_USER Then
                                MessageBox("There seems to be a problem with your account.  Namely, the Aldalix Server does not know about a user named " & username & ".  If this error continues, locate userinfo.txt on your hard drive, and delete the file.")
                            ElseIf status = WS_NO_TIME Then
                                MessageBox("There seems to be an error (1002) with the Aldalix Server.")
                                time = service.getTime(username)
                                pass = password & time
                                pass = getHash(pass)
                            ElseIf status = WS_UNKNOWN_MESSAGE Then
                                MessageBox("Sorry, but it seems as though Aldalix has not processed this message.  Please filter your mail, and then ask why again.")
                                Me.debug("Aldalix has not processed this message.  UIDL: " & uidl)
                            ElseIf status = -1 Then
                                Dim estr As String = "Unknown Error"
                                If Not e2 Is Nothing Then
                                    estr = e2.Message
                                End If
                                MessageBox("Sorry, but there was an error contacting the Aldalix server.  The error is as follows: " & vbCrLf & vbCrLf & estr)
                            Else
                                MessageBox("Why error #" & status & vbCrLf & "username = " & username & ", md5= " & pass & ", uidl = " & uidl & ", status = ")
                            End If
                            Return Nothing
                        End If
                        ' WS_NO_TIME means the server time is stale, so the hash is rebuilt from a
                        ' fresh getTime before the next try.
                        If status = WS_NO_TIME Then
                            time = service.getTime(username)
                            pass = password & time
                            pass = getHash(pass)
                        End If
                        ' Every retry replaces both status and responce, so only the most recent
                        ' reply decides whether the loop goes on.
                        Try
                            reply = service.getDecision(username, pass, uidl)
                            status = reply(0)
                            responce = reply(1)
                        Catch e As Exception
                            ' Marks a failed call so that the next pass, or the final report, can
                            ' tell it apart from a server status.
                            status = -1
                            e2 = e
                        End Try
                    End While
                    If status <> WS_SERVER_SUCCESS Then
                        err = status
                        Return "There was an error gathering extra information."
                    Else
                        ' Index 1 of the last successful reply is the explanation text returned to
                        ' the caller.
                        Return reply(1)
                    End If
                End If
            Else
                ' While halt is set, no request is made and the caller gets an empty string.
                Return ""
            End If
        Catch e As Exception
            ' Any exception that escapes is shown with its stack trace, and the function then
            ' falls through to return "".
            MessageBox(e.ToString & vbCrLf & e.StackTrace)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Sends verdicts for a batch of messages in one request. uidls(k) and stats(k) describe
    ''' msgs(k). Items that the server accepts are recorded through AddCurrentData. Items that fail
    ''' with a retryable status are sent again on later passes. msgs is ByRef, so the caller's array
    ''' ends up holding only the items still unresolved after the last pass that failed some of
    ''' them.
    ''' </summary>
    Private Sub GiveMultipleFeedback(ByRef msgs As Redemption.SafeMailItem(), ByVal uidls() As String, ByVal stats() As Integer, ByRef err As Integer, ByVal suppress As Boolean)
        Try
            If Not halt Then
                Dim i As Integer = 0
                ' Null entries are only reported. The method still goes on to send the whole
                ' batch.
                For i = 0 To msgs.Length - 1
                    If msgs(i) Is Nothing Then
                        MessageBox("Item " & i & " is null, size = " & msgs.Length)
                    End If
                    If uidls(i) Is Nothing Then
                        MessageBox("UIDL " & i & " is null, size = " & uidls.Length)
                    End If
                Next

                ' A batch gets 15 seconds, more than the 8 and 10 used for single-message calls.
                service.Timeout = 15000

                Dim time As Long
                Dim pass As String
                pass = password & time
                pass = getHash(pass)
                'message will be the md5
                If Not username = vbNullString Then
                    ' The elements start at zero, and an exception clears them again, so it
                    ' leaves statuses(0) = 0 and the loop simply retries; a previous reply, which
                    ' may belong to longer arrays, is never read again.
                    Dim statuses(uidls.Length) As Integer
                    Dim j As Integer
                    ' At most three requests are made. Setting j to 10 or 100 inside the loop ends
                    ' it at the next increment, because the upper bound is 2.
                    For j = 0 To 2
                        Try
                            statuses = service.giveMultipleFeedbackUidl(username, pass, uidls, stats)
                        Catch e As Exception
                            ReDim statuses(uidls.Length)
                        End Try
                        ' Element 0 stays 0 only when no reply arrived, because the service call
                        ' threw, so that pass is spent and the same request is sent again.
                        If statuses(0) = 0 Then
                            Continue For
                        End If
                        ' Element 0 is tested against whole-request codes first. Only when it
                        ' matches none of them are the elements read one per message.
                        If statuses(0) = WS_SERVER_ERROR Then
                            MessageBox("There is a problem with the Aldalix Server. (Error: 19c)")
                            j = 10
                        ElseIf statuses(0) = WS_UNKNOWN_USER Then
                            MessageBox("Sorry, but you do not seem to have an account with the Aldalix Server.")
                            j = 10
                        ElseIf statuses(0) = WS_NO_TIME Then
                            time = service.getTime(username)
                            pass = password & time
                            pass = getHash(pass)
                        ElseIf statuses(0) = WS_INVALID_PASSWORD Then
                            ' The password warning appears only on the third pass, j = 2. Earlier
                            ' passes just fetch a new server time and try again.
                            If j >= 2 Then
                                MessageBox("It seems as though you have an invalid password with the Aldalix Server.  If this error continues, locate userinfo.txt on your hard drive, and delete this file.", suppress)
                            End If
                            time = service.getTime(username)
                            pass = password & time
                            pass = getHash(pass)
                        ElseIf statuses(0) = WS_BAD_INPUT Then
                            MessageBox("It seems as though there is a bug in this version of the plugin.  Please upgrade if possible.  Error 20c")
                            j = 10
                        Else
                            ' errs counts the items that can be retried. It is declared As Object,
                            ' so errs + 1 and errs - 1 are resolved at run time and converted with
                            ' CType to size the arrays.
                            Dim errs As Object = 0
                            Dim idx As Integer = 0
                            ' statuses is read by position against uidls and stats, so the reply
                            ' is expected to hold one status per UIDL, in the same order.
                            For Each status As Integer In statuses
                                If status = WS_SERVER_SUCCESS Then
                                    ' The user's verdict is stored, so a stored filter verdict
                                    ' does not undo it.
                                    AddCurrentData(uidls(idx), stats(idx))
                                    idx += 1
                                    Continue For
                                End If
                                ' These three statuses are the only ones kept for another pass.
                                ' Any other failure is reported and then dropped.
                                If status = WS_UNKNOWN_MESSAGE Or status = WS_DATABASE_ERROR Or status = WS_SERVER_ERROR Then
                                    errs += 1
                                ElseIf status = WS_BAD_INPUT Then
                                    MessageBox("got bad input response for item " & idx & " and uidls(j) = " & uidls(idx))
                                Else
                                    MessageBox("multifeedback err: " & status)
                                End If
                                idx += 1
                            Next
                            If errs > 0 Then
                                ' The retry arrays hold only the counted items. For example, with
                                ' statuses {S, UM, S, DB, S}, where S is success, UM unknown
                                ' message and DB database error, errs = 2 and the arrays receive
                                ' items 1 and 3, so the next pass sends just those two.
                                Dim mails2 As Redemption.SafeMailItem() = New Redemption.SafeMailItem(CType(errs - 1, Integer)) {}
                                Dim uids2 As String() = New String(CType(errs - 1, Integer)) {}
                                Dim stats2 As Integer() = New Integer(CType(errs - 1, Integer)) {}
                                idx = 0
                                Dim j2 As Integer = 0
                                For Each status As Integer In statuses
                                    If status = WS_UNKNOWN_MESSAGE Or status = WS_DATABASE_ERROR Or status = WS_SERVER_ERROR Then
                                        If status = WS_UNKNOWN_MESSAGE Then
                                            ' A message the server does not know is submitted
                                            ' through SpamCheck first, so that the feedback sent
                                            ' again on the next pass can find it.
                                            SpamCheck(msgs(idx), pass)
                                        End If
                                        mails2(j2) = msgs(idx)
                                        uids2(j2) = uidls(idx)
                                        stats2(j2) = stats(idx)
                                        j2 += 1
                                    End If
                                    idx += 1
                                Next
                                ' Only msgs reaches the caller, because it is ByRef. uidls and
                                ' stats are ByVal, so the new arrays are seen only by the
                                ' remaining passes here.
                                msgs = mails2
                                uidls = uids2
                                stats = stats2
                            Else
                                ' No retryable failures were left, so the batch is finished.
                                j = 100
                            End If
                        End If
                    Next
                Else
                    ' -1 is the only value this method writes to err, and only when username is
                    ' empty.
                    err = -1
                End If
            Else
                ' While halt is set, nothing is sent and err keeps whatever value the caller
                ' passed in.
                MessageBox("Sorry, but Aldalix is currently disabled.  Try closing Outlook, waiting a few minutes, then opening Outlook back up.  If this problem continues, you should see a pop-up box (a box just like this one) that tells you what the specific problem is.")
            End If
        Catch e As Exception
            MessageBox(e.ToString & vbCrLf & e.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Sends one verdict for one message, found by its UIDL, with i passed through to
    ''' giveFeedbackUidl unchanged. err becomes 0 on success, the last status on failure, or -1 when
    ''' username is empty.
    ''' </summary>
    Private Sub GiveFeedback(ByRef red As Redemption.SafeMailItem, ByVal uidl As String, ByVal i As Integer, ByRef err As Integer, ByVal suppress As Boolean)
        Try
            If Not halt Then
                service.Timeout = 8000

                Dim time As Long
                Dim md5 As String
                md5 = password & time
                md5 = getHash(md5)

                'message will be the md5
                If Not username = vbNullString Then
                    ' Status stays 0 if the first call throws. The exception text is then kept in
                    ' responce and reported if no later call gets a reply.
                    Dim status As Integer = 0
                    Dim responce As String = Nothing
                    Try
                        status = service.giveFeedbackUidl(username, md5, uidl, i)
                    Catch ex As Exception
                        responce = ex.Message
                    End Try
                    Dim cont As Boolean = True
                    Dim index As Integer = 0
                    ' The first call plus the calls at index 1 to 3 make four tries. At index
                    ' 4 the message is shown and the loop ends, so err is the status shown.
                    While Not status = WS_SERVER_SUCCESS And cont
                        index += 1
                        If index = 4 Then
                            cont = False
                            If status = WS_INVALID_PASSWORD Then
                                MessageBox("It seems as though you have an invalid password with the Aldalix Server.  If this error continues, locate userinfo.txt on your hard drive, and delete this file.", suppress)
                            ElseIf status = WS_SERVER_ERROR Then
                                MessageBox("There seems to be an error (1003) with the Aldalix Server.", suppress)
                            ElseIf status = WS_SERVER_SUCCESS Then
                                'already filtered, remove spam if it checks out
                            ElseIf status = WS_UNKNOWN_USER Then
                                MessageBox("There seems to be a problem with your account.  Namely, the Aldalix Server does not know about a user named " & username & ".  If this error continues, locate userinfo.txt on your hard drive, and delete the file.", suppress)
                            ElseIf status = WS_NO_TIME Then
                                MessageBox("There seems to be an error (1004) with the Aldalix Server.", suppress)
                                time = service.getTime(username)
                                md5 = password & time
                                md5 = getHash(md5)
                            ElseIf status = WS_UNKNOWN_MESSAGE Then
                                MessageBox("Unknown Message Error from Aldalix Web Service", suppress)
                            ElseIf status = -1 Then
                                MessageBox("Sorry, but the Aldalix server is currently not responding.  This is possibly because it is under heavy load, so please try again.")
                            ElseIf status = 0 And Not responce Is Nothing Then
                                MessageBox("There was an error connecting to the Aldalix Enterprise Server: " & vbCrLf & responce)
                            ElseIf status = WS_DATABASE_ERROR Then
                                MessageBox("There is a problem with the Aldalix Server. (Error: 16)")
                            Else
                                MessageBox("Error giving feedback #" & status & vbCrLf & "username = " & username & ", md5= " & md5 & ", uidl = " & uidl & ", status = " & i, suppress)
                            End If
                            ' The report is made once, and the loop stops without another request.
                            ' err then takes the status that was just reported.
                            Exit While
                        ElseIf status = WS_NO_TIME Then
                            time = service.getTime(username)
                            md5 = password & time
                            md5 = getHash(md5)
                        End If

                        ' Runs before each new request, so a message the server does not know is
                        ' submitted just ahead of the feedback that refers to it.
                        Try
                            ' WS_UNKNOWN_MESSAGE means the server does not know the message.
                            ' SpamCheck submits it before feedback is resent.
                            If status = WS_UNKNOWN_MESSAGE Then
                                SpamCheck(red, md5)
                            End If
                        Catch e As Exception
                            ' This -1 lasts only if the following giveFeedbackUidl call also
                            ' throws. Otherwise that call's status replaces it.
                            status = -1
                        End Try
                        Try
                            status = service.giveFeedbackUidl(username, md5, uidl, i)
                        Catch ex As Exception
                            responce = ex.Message
                        End Try
                    End While
                    ' Any non-success status, including 0 when no call ever got a reply, goes to
                    ' the caller through err.
                    If status <> WS_SERVER_SUCCESS Then
                        err = status
                    Else
                        err = 0
                    End If
                Else
                    err = -1
                End If
            Else
                MessageBox("Sorry, but Aldalix is currently disabled.  Try closing Outlook, waiting a few minutes, then opening Outlook back up.  If this problem continues, you should see a pop-up box (a box just like this one) that tells you what the specific problem is.")
            End If
        Catch e As Exception
            MessageBox(e.ToString & vbCrLf & e.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a key for a message from its raw header text: the Message-ID value, lowercased,
    ''' without angle brackets and without any character found in illegals. If there is no such
    ''' header, it returns getHash of the whole text. It returns Nothing for Nothing input, or after
    ''' an exception, which is shown with MsgBox.
    ''' </summary>
    Private Function GetMessageID(ByVal str As String) As String
        Try
            Dim messageID As String = Nothing
            If str Is Nothing Then

                Return Nothing
            End If
            ' Splitting only on CR leaves LF at the start of each line. The Trim below removes
            ' it. A header folded onto lines that start with a space or tab is joined first.
            Dim lines() As String = str.Replace(vbCrLf & " ", " ").Replace(vbCrLf & vbTab, " ").Split(vbCr)
            Dim line As String
            For Each line In lines
                ' Lowercasing makes the header name match in any case, and it also lowercases the
                ' ID itself. For example, "Message-ID: <AB@X>" gives "ab@x".
                line = line.ToLower.Trim
                If line.StartsWith("message-id:") Then
                    ' The value after the header name, without its angle brackets if it has them.
                    line = line.Substring(11).Trim.TrimStart("<"c)
                    messageID = line.TrimEnd(">"c)

                    Dim ch As Char
                    Dim messageID2 As String = ""
                    For Each ch In messageID
                        ' Characters found in illegals are dropped one at a time. If every
                        ' character is dropped, the result is an empty string, not the hash.
                        If Array.IndexOf(illegals, ch) = -1 Then
                            messageID2 += ch
                        End If
                    Next
                    messageID = messageID2
                    Return messageID
                End If
            Next
            ' Reached only when no line starts with the header name, because a match returns
            ' inside the loop. messageID is then still Nothing, so the hash is used.
            If messageID = vbNullString Then
                Me.debug("couldnt find message-id tag, using hash")
                messageID = getHash(str)
                Return messageID
            End If
        Catch ex As Exception
            MsgBox("Error 112: " + ex.ToString + vbCrLf + ex.StackTrace + " str: " + str)
        End Try
    End Function
    ''' <summary>
    ''' Moves an item out of a spam-related folder into the folder paired with its parent. The pair
    ''' is found by the parent's EntryID in qihash, sihash, dihash or jihash, chosen by the parent's
    ''' display name. A pairing that yields Nothing leaves the item where it is, and any exception
    ''' is only written to debug.
    ''' </summary>
    Private Sub MoveGood(ByRef it As Microsoft.Office.Interop.Outlook.MailItem, ByRef par As Microsoft.Office.Interop.Outlook.MAPIFolder)
        Try

            ' The display names are matched exactly and case-sensitively. Folders with other names
            ' are looked up in dihash and then in jihash by EntryID alone.
            If par.Name.Equals("Aldalix Questionable") Then
                Dim fol1 As Outlook.MAPIFolder = CType(qihash.Item(par.EntryID), Outlook.MAPIFolder)
                If Not fol1 Is Nothing Then
                    it.Move(fol1)
                End If
            ElseIf par.Name.Equals("Aldalix Spam") Then
                Dim fol2 As Outlook.MAPIFolder = CType(sihash.Item(par.EntryID), Outlook.MAPIFolder)
                If Not fol2 Is Nothing Then
                    it.Move(fol2)
                End If
            ElseIf par.Name.Equals("Deleted Items") Then
                Dim fol2 As Outlook.MAPIFolder = CType(dihash.Item(par.EntryID), Outlook.MAPIFolder)
                If Not fol2 Is Nothing Then
                    it.Move(fol2)
                End If
            ElseIf par.Name.Equals("Junk E-Mail") Then
                Dim fol2 As Outlook.MAPIFolder = CType(jihash.Item(par.EntryID), Outlook.MAPIFolder)
                If fol2 Is Nothing Then
                    Me.debug("not moving message " + it.Subject.ToString + " to the inbox, because there is no inbox paired with this junk mail folder: " + par.Name.ToString)
                Else
                    it.Move(fol2)
                End If
            Else
                'maybe it is one of those new personal ones
                If dihash.ContainsKey(par.EntryID) Then
                    Dim fol3 As Outlook.MAPIFolder = CType(dihash.Item(par.EntryID), Outlook.MAPIFolder)
                    If Not fol3 Is Nothing Then
                        it.Move(fol3)
                    End If
                ElseIf jihash.ContainsKey(par.EntryID) Then
                    Dim fol2 As Outlook.MAPIFolder = CType(jihash.Item(par.EntryID), Outlook.MAPIFolder)
                    If fol2 Is Nothing Then
                        Me.debug("not moving message " + it.Subject.ToString + " to the inbox, because there is no inbox paired with this junk mail folder: " + par.Name.ToString)
                    Else
                        it.Move(fol2)
                    End If
                Else
                    ' None of the tables holds the parent's EntryID, so the item stays where it is
                    ' and only a debug line is written.
                    Me.debug("not moving message to inbox, because i can't figure out where to move it -- " + it.Subject + " in folder " + par.Name.ToString)
                End If
            End If

        Catch e As Exception
            Me.debug(e.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Moves an item into the given folder unless its parent is named "Deleted Items". idstr is
    ''' used only in the debug text written when the move throws.
    ''' </summary>
    Private Sub MoveSQ(ByRef it As Microsoft.Office.Interop.Outlook.MailItem, ByRef par As Microsoft.Office.Interop.Outlook.MAPIFolder, ByRef into As Microsoft.Office.Interop.Outlook.MAPIFolder, ByRef idstr As String)
        Try
            If Not par.Name.Equals("Deleted Items") Then
                it.Move(into)
            End If
        Catch ex As Exception
            Me.debug(ex.ToString + "idstring: " + idstr)
        End Try
    End Sub
End Class
