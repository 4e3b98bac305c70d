' Scans Outlook mail against a remote spam-checking web service and sorts it into spam and
' questionable folders. FilterSelected walks the active explorer's selection and passes each
' message through Process, which wraps it in a Redemption SafeMailItem for ProcessMail.
' FilterSelected then moves the spam and questionable results. SpamCheckRedemption checks one
' message: first a local status lookup by message ID, then up to five service calls, and any
' status above unlisted sets threadStop, after which Process, ProcessMulti and SpamCheckRedemption
' return without doing more work. recurseFolders and recursiveCount walk folder trees, skipping
' drafts, deleted items and the two quarantine folders, and includeFolder limits recurseFolders to
' configured '#'-separated paths.
Imports System.IO
Imports System.Timers
Imports System.Runtime.InteropServices

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Extensibility
Imports System.Data.Odbc
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Web.Services.Protocols

Imports Redemption

Imports Aldalix.com.aldalix.soap

Partial Public Class Connect
    Implements Extensibility.IDTExtensibility2

    ''' <summary>
    ''' Sorts the currently selected messages into spam, questionable and good collections via
    ''' Process, then moves spam and questionable mail. Good mail is collected but not moved here.
    ''' </summary>
    Public Sub FilterSelected(ByVal md5 As String)
        Dim mail As Outlook.MailItem
        Dim questionableMail As New Collection
        Dim spamMail As New Collection
        Dim goodMail As New Collection
        Dim qfolder As Outlook.MAPIFolder
        Dim sfolder As Outlook.MAPIFolder
        Dim topLevel As Outlook.MAPIFolder
        Dim selected As Outlook.Selection
        Try
            ' A failure to read the selection is only logged. selected stays Nothing and the scan
            ' is skipped.
            selected = OutlookNoEvents.ActiveExplorer.Selection
        Catch ex As System.Exception
            debug(ex.ToString())
            selected = Nothing
        End Try

        Try
            If Not selected Is Nothing Then
                debug("selected count = " & selected.Count)
                If selected.Count > 0 Then
                    ' Outlook collections are 1-based, so the loop runs from 1 to Count inclusive.
                    For itemNumber As Integer = 1 To selected.Count
                        Dim item As Object = selected.Item(itemNumber)
                        ' Items that are not messages, such as meeting requests, are logged and
                        ' left out of the progress count.
                        If (isMessage(item)) Then
                            Dim myMail As Outlook.MailItem = CType(item, Outlook.MailItem)
                            If Not myMail Is Nothing Then
                                ' The store is resolved from the first message only. Every
                                ' selected message is moved to the spam and questionable folders
                                ' of that first message's top-level folder, looked up in shash and
                                ' qhash by its EntryID.
                                If topLevel Is Nothing Then
                                    topLevel = GetTopLevel(CType(myMail.Parent, Outlook.MAPIFolder))
                                    sfolder = CType(shash.Item(topLevel.EntryID), Outlook.MAPIFolder)
                                    qfolder = CType(qhash.Item(topLevel.EntryID), Outlook.MAPIFolder)
                                End If
                                ' Process fills the three collections passed by reference. It
                                ' returns at once without adding anything once threadStop is set.
                                Process(myMail, username, md5, questionableMail, spamMail, goodMail)
                                pBar1.PerformStep()
                                currentMessage += 1
                                progressLabel.Text = "Scanned " & currentMessage & " of " & total & " (Selected Messages) "
                            Else
                                debug("it is nothing in filterselected")
                            End If
                        Else
                            debug("object is not message in filterselected")
                        End If
                    Next
                End If
            Else
                debug("selected is null")
            End If
        Catch e1 As System.Exception
            MessageBox("error 2200a: " & e1.ToString)
            MessageBox(selected.Item(1).GetType().ToString())
        End Try

        ' Moving starts only after every selected item has been classified. Each move has its own
        ' Try, so one failed move is logged and the rest still go ahead.
        Try

            For Each mail In spamMail
                Try
                    MoveSQ(mail, CType(mail.Parent, Outlook.MAPIFolder), sfolder, "spam, selected")
                Catch e1 As System.Exception
                    debug("in selected: can't move " & mail.Subject & vbCrLf & e1.ToString & vbCrLf & e1.StackTrace)
                End Try
            Next

            For Each mail In questionableMail
                Try
                    ' Questionable mail that already sits in the questionable folder is left where
                    ' it is, so it is not moved onto itself.
                    If Not mail.Parent.name.Equals("Aldalix Questionable") Then
                        MoveSQ(mail, CType(mail.Parent, Outlook.MAPIFolder), qfolder, "questionable, selected")
                    End If
                Catch e1 As System.Exception
                    debug("can't move " & mail.Subject & vbCrLf & e1.ToString & vbCrLf & e1.StackTrace)
                End Try
            Next
        Catch e1 As System.Exception
            MessageBox("error 99g:" & e1.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Splits a '#'-separated path into trimmed, lowercased, non-empty parts and reports whether it
    ''' prefix-matches any stored path in includedFolders. For example, "#Mailbox#Inbox" becomes
    ''' [mailbox, inbox]. With an empty includedFolders it returns False.
    ''' </summary>
    Public Function includeFolder(ByRef path As String) As Boolean


        Dim parts() As String = path.Split("#".ToCharArray)
        Dim packet As New ArrayList



        For Each p1 As String In parts
            p1 = p1.Trim.ToLower
            ' Dropping empty parts discards the empty first element that a leading '#' produces,
            ' and also doubled separators.
            If Not p1.Equals("") Then
                packet.Add(p1)
            End If
        Next
        printArray(packet)
        For Each li As ArrayList In includedFolders
            If compareArray(packet, li) Then
                debug("matches:")
                printArray(li)
                Return True
            End If

        Next
        Return False
    End Function
    Private Sub printArray(ByRef li As ArrayList)
        Dim str As String = ""
        For Each st As String In li
            str &= "#" & st
        Next
        debug("printArray: " & str)
    End Sub
    ''' <summary>
    ''' Compares position by position over the shorter of the two lists, so True means one is a
    ''' prefix of the other. With stored [mailbox, inbox], both current [mailbox] and current
    ''' [mailbox, inbox, work] match, while [mailbox, sent] fails at index 1. An empty stored list
    ''' matches everything. Because ancestors match, recursion can pass through parent folders to
    ''' reach a deeper included folder.
    ''' </summary>
    Private Function compareArray(ByRef current As ArrayList, ByRef stored As ArrayList) As Boolean
        For i As Integer = 0 To stored.Count - 1
            Dim ss As String = CType(stored.Item(i), String)
            If current.Count > i Then
                Dim cs As String = CType(current.Item(i), String)
                If Not ss.Equals(cs) Then
                    Return False
                End If
            Else
                Return True
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Depth-first walk that runs CheckFolder on each included folder and then recurses into its
    ''' children. topLevel is Nothing on the first level, so each first-level folder becomes the
    ''' top-level folder for everything beneath it.
    ''' </summary>
    Public Sub recurseFolders(ByRef folders As Outlook.Folders, ByVal md5 As String, ByRef topLevel As Outlook.MAPIFolder, ByRef path As String)
        For i As Integer = 1 To folders.Count
            Try
                Dim current As Outlook.MAPIFolder = folders.Item(i)
                Dim tl As Outlook.MAPIFolder = Nothing
                If topLevel Is Nothing Then
                    tl = current
                Else
                    tl = topLevel
                End If

                ' Path segments are built from lowercased names joined by '#', the same form
                ' includeFolder splits and compares.
                Dim newPath As String = path & "#" & current.Name.ToString.ToLower
                If includeFolder(newPath) Then
                    ' A whole top-level tree is skipped when its root is "archive folders" or
                    ' listed in excludedFolders. An individual folder is skipped by its own name,
                    ' and so are its subfolders, because recursion happens only inside this
                    ' branch.
                    If Not (tl.Name.ToLower.Equals("archive folders") Or excludedFolders.Contains(tl.Name.ToLower)) Then
                        If Not (excludedFolders.Contains(current.Name.ToLower) Or current.Name.ToLower.Equals("drafts") Or current.Name.ToString.ToLower.Equals("deleted items") _
                        Or current.Name.ToString.ToLower.Equals("aldalix spam") Or current.Name.ToString.ToLower.Equals("aldalix questionable")) Then
                            ' if not a drafts, not in the terms list, etc

                            CheckFolder(current, md5, tl)
                            ' Failures while descending are sorted by message text. Those
                            ' mentioning "exchange" or "operation aborted" are only logged, and
                            ' any other failure is shown to the user. Either way the walk goes on
                            ' with the next sibling.
                            Try
                                recurseFolders(current.Folders, md5, tl, newPath)
                            Catch ex As System.Exception
                                Dim emessage As String = ex.Message.ToLower
                                If emessage.IndexOf("exchange") <> -1 Then
                                    debug(ex.ToString)
                                ElseIf emessage.IndexOf("operation aborted") <> -1 Then
                                    debug(ex.ToString)
                                Else
                                    MessageBox(ex.ToString)
                                End If
                            End Try
                        End If
                    End If
                End If
            Catch ex As System.Exception
                MessageBox(ex.ToString)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sums Items.Count over folders that have at least one unread item, recursing into subfolders.
    ''' A folder with 10 items of which 1 is unread adds 10, while one with no unread items adds 0
    ''' but its subfolders are still counted. Unlike recurseFolders, it does not consult
    ''' includedFolders or excludedFolders, and it skips "archive folders" at any depth rather than
    ''' only at the top.
    ''' </summary>
    Public Function recursiveCount(ByRef folders As Outlook.Folders) As Integer
        Dim total As Integer = 0
        For i As Integer = 1 To folders.Count
            Try
                Dim current As Outlook.MAPIFolder = folders.Item(i)

                If Not (current.Name.ToLower.Equals("drafts") Or current.Name.ToLower.Equals("archive folders") Or current.Name.ToLower.Equals("deleted items") _
                Or current.Name.ToLower.Equals("aldalix spam") Or current.Name.ToLower.Equals("aldalix questionable")) Then

                    Dim readable As Boolean = True
                    Try
                        If current.UnReadItemCount > 0 Then
                            total += current.Items.Count
                        End If
                    Catch ex As System.Exception
                        ' If the unread count cannot be read, the folder's whole subtree is left
                        ' out of the total.
                        readable = False
                        debug("error RC01 on Folder: " & current.Name & ", exception = " & ex.ToString())

                    End Try
                    If readable Then
                        Dim subfolders As Outlook.Folders = Nothing
                        Try
                            subfolders = current.Folders
                        Catch ex As System.Exception
                            debug("Error in recusiveCount, current folder name: " & current.Name.ToString & " -- " & ex.ToString)
                        End Try
                        ' Reading Folders is tried a second time after a failure. A second failure
                        ' is shown to the user, and the subtree contributes nothing.
                        If subfolders Is Nothing Then
                            Try
                                subfolders = current.Folders
                            Catch ex As System.Exception
                                MessageBox(ex.ToString)
                            End Try
                        End If

                        If Not subfolders Is Nothing Then
                            total += recursiveCount(subfolders)
                        End If
                    End If
                End If
            Catch ex As System.Exception
                debug("error RC02: " & ex.ToString)
            End Try
        Next
        Return total
    End Function

    ''' <summary>
    ''' Runs one mail item through ProcessMail, passing both the Redemption SafeMailItem wrapper and
    ''' the original item, along with the three result collections. Once threadStop is set it
    ''' returns True without processing, and an error in processing returns False.
    ''' </summary>
    Public Function Process(ByRef mymail As Object, ByVal username As Object, ByVal md5 As Object, ByRef moveq As Object, ByRef moves As Object, ByRef moveg As Object)
        Try
            If Not threadStop = True Then
                Try
                    Dim safeMail As Redemption.SafeMailItem = New Redemption.SafeMailItemClass
                    safeMail.Item() = mymail
                    Return ProcessMail(safeMail, username, md5, mymail, moveq, moves, moveg)
                Catch e1 As System.Exception
                    MessageBox("Error 108 " & e1.ToString & vbCrLf & e1.StackTrace)
                    Return False
                End Try
            Else
                Return True
            End If
        Catch e1 As System.Exception
            MessageBox(e1.ToString & vbCrLf & e1.StackTrace)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Batch form of Process. It builds a SafeMailItem array parallel to mymail, with the same
    ''' indexes, and hands both to ProcessMailMulti.
    ''' </summary>
    Public Function ProcessMulti(ByRef mymail() As Outlook.MailItem, ByVal username As String, ByVal md5 As String, ByRef moveq As Collection, ByRef moves As Collection, ByRef moveg As Collection) As Boolean
        Try
            If Not threadStop = True Then
                Try
                    Dim safeMail(mymail.Length - 1) As Redemption.SafeMailItem
                    For i As Integer = 0 To mymail.Length - 1
                        Dim safeItem As Redemption.SafeMailItem = New Redemption.SafeMailItemClass
                        Dim mail As Outlook.MailItem = mymail(i)
                        ' A Nothing entry is reported but still wrapped and stored, so the arrays
                        ' stay the same length.
                        If mail Is Nothing Then
                            MessageBox("item passed into processmulti is null -- item# " & i)
                        End If
                        safeItem.Item() = mail
                        safeMail(i) = safeItem
                    Next

                    Return ProcessMailMulti(safeMail, username, md5, mymail, moveq, moves, moveg)
                Catch e1 As System.Exception
                    MessageBox("Error 108 " & e1.ToString & vbCrLf & e1.StackTrace)
                    Return False
                End Try
            Else
                Return True
            End If
        Catch e1 As System.Exception
            MessageBox(e1.ToString & vbCrLf & e1.StackTrace)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Returns a status code for one message. Known spam or good statuses come from
    ''' GetFilteredStatus without calling the service. Otherwise the headers and the first 2000
    ''' characters of the plain and HTML bodies are sent to checkSpamOutlook. It returns
    ''' WS_SERVER_ERROR when threadStop is already set, and also on every path that has no verdict.
    ''' </summary>
    Public Function SpamCheckRedemption(ByRef Red As Redemption.MessageItem, ByVal md5 As String) As Object
        Dim msg As String
        Dim html As String
        Dim counter As Integer
        Dim PR_TRANSPORT_MESSAGE_HEADERS As Object = &H7D001E
        If Not threadStop = True Then
            Try

                Dim headers As String = Red.Fields(PR_TRANSPORT_MESSAGE_HEADERS)
                ' When there are no transport headers, non-"EX" users get WS_GOOD. "EX" users fall
                ' through and get WS_SERVER_ERROR.
                If headers Is Nothing Then
                    If userType.Equals("EX") Then
                    Else
                        Return WS_GOOD
                    End If
                Else

                    ' The message ID drawn from the headers is the key for both the cached-status
                    ' lookup and AddCurrentData.
                    Dim mid As String = GetMessageID(headers)

                    Dim status As Integer = GetFilteredStatus(mid)
                    If status = Me.WS_SPAM Or status = Me.WS_GOOD Then
                        Return status
                    End If


                    Try
                        msg = Red.Body
                    Catch e As System.Exception
                        MessageBox("Error 113 " & e.ToString & vbCrLf & e.StackTrace)
                    End Try
                    Try
                        html = Red.HTMLBody
                    Catch e As System.Exception
                        MessageBox("Error 114 " & e.ToString & vbCrLf & e.StackTrace)
                    End Try


                    ' Bodies that fail to load, or are empty, are sent as empty strings. Longer
                    ' bodies are cut to their first 2000 characters.
                    If Not msg Is Nothing Then
                        If msg.Length > 2000 Then
                            msg = msg.Substring(0, 2000)
                        End If
                    Else
                        msg = ""
                    End If

                    If Not html Is Nothing Then
                        If html.Length > 2000 Then
                            html = html.Substring(0, 2000)
                        End If
                    Else
                        html = ""
                    End If

                    FilterIllegalXML(headers)
                    FilterIllegalXML(msg)
                    FilterIllegalXML(html)
                    Dim k As Integer = 0
                    ' Starting at 100 makes the first pass enter the loop only if 100 exceeds
                    ' WS_UNLISTED.
                    Dim status2 As Integer = 100

                    Dim ex As System.Exception = Nothing
                    ' Timeout is in milliseconds, so each call waits at most 10 seconds.
                    service.Timeout = 10000
                    ' The label text is saved before the loop, so each retry note replaces the
                    ' previous one instead of piling up.
                    Dim text As String = progressLabel.Text
                    ' Up to five calls are made, and only while the status is above WS_UNLISTED, so a
                    ' verdict ends the loop at once. With the 10-second timeout each call can
                    ' wait, a run of timeouts holds this message for about 50 seconds.
                    While k < 5 And status2 > WS_UNLISTED

                        Try
                            status2 = service.checkSpamOutlook(username, md5, headers, msg, html, mid)
                            debug("filtering message " & mid & ", and status = " & status2)
                            ' For WS_NO_TIME or WS_INVALID_PASSWORD the hash is rebuilt from the password plus the
                            ' server's current time before the next try. The loop condition lets
                            ' that retry happen.
                            If status2 = WS_NO_TIME Or status2 = WS_INVALID_PASSWORD Then
                                Dim currentTime As Long = service.getTime(username)
                                ' md5 is ByVal, so the rebuilt hash is used only by later tries
                                ' within this call.
                                md5 = password & currentTime
                                md5 = getHash(md5)
                            End If
                        Catch e As SoapException
                            status2 = Me.WS_EXCEPTION
                            ex = e
                            debug(e.ToString)
                        Catch e As System.Net.WebException
                            status2 = Me.WS_TIMEOUT
                            debug("checkSpamOutlook timed out.  k=" & k)
                            counter = k + 1
                            progressLabel.Text = (text & " - Retry #" & k)
                            ex = e
                        Catch e As System.Exception
                            status2 = Me.WS_EXCEPTION
                            ex = e
                            debug(e.ToString)
                        End Try
                        k += 1
                    End While

                    ' The final status, an error status included, is recorded against the message
                    ' ID after the retries end.
                    AddCurrentData(mid, status2)

                    ' Statuses below WS_UNLISTED are returned as they are, and unlisted becomes
                    ' WS_QUESTIONABLE.
                    ' Every other status hides the progress form and stops the run.
                    If status2 < Me.WS_UNLISTED Then
                        Return status2
                    ElseIf status2 = Me.WS_UNLISTED Then
                        Return WS_QUESTIONABLE
                    Else
                        If status2 = Me.WS_NO_TIME Then
                            form1.Hide()
                            MessageBox("There seems to be an error  (1005.5) with the Aldalix Server.  Please check your internet connection and try again in a few minutes.")
                            threadStop = True
                        ElseIf status2 = Me.WS_INVALID_PASSWORD Then
                            form1.Hide()
                            MessageBox("It seems as though you have an invalid password with the Aldalix Server.  If this error continues, locate userinfo.txt on your hard drive, and delete this file.")
                            threadStop = True
                        ElseIf status2 = Me.WS_SERVER_ERROR Then
                            form1.Hide()
                            MessageBox("There seems to be an error  (1005.7) with the Aldalix Server.  Please check your internet connection and try again in a few minutes.")
                            threadStop = True
                        ElseIf status2 = Me.WS_UNKNOWN_USER Then
                            form1.Hide()
                            MessageBox("There seems to be a problem with your account.  Namely, the Aldalix Server does not know about a user named " & username & ".  If this error continues, locate userinfo.txt on your hard drive, and delete the file.")
                            threadStop = True
                        ElseIf status2 = Me.WS_INVALID_PERMISSION Then
                            form1.Hide()
                            MessageBox("Sorry, but your account doesn't seem to be registered to use this service.")
                            threadStop = True
                            halt = True
                        ElseIf status2 = Me.WS_EXCEPTION Then
                            form1.Hide()
                            MessageBox("There was a problem connecting to the Aldalix Server (1005.12).  Please wait a few minutes and try again. - ")
                            threadStop = True
                        ElseIf status2 = Me.WS_DATABASE_ERROR Then
                            form1.Hide()
                            MessageBox("There is a problem with the Aldalix Server. (Error: 16)")
                            threadStop = True
                        ElseIf status2 = Me.WS_TIMEOUT Then
                            form1.Hide()
                            MessageBox("The connection to the Aldalix Server has timed out.  Please wait a few minutes and try again. ")
                            threadStop = True
                        Else
                            threadStop = True
                            MessageBox("Error: 111a, Status: " & status2)
                        End If
                    End If
                End If
            Catch e As System.Exception
                ' An unexpected error anywhere in the check is shown to the user and reported as
                ' WS_SERVER_ERROR.
                MessageBox("Error 111b " & e.ToString & vbCrLf & e.StackTrace)
                Return WS_SERVER_ERROR
            End Try
        End If
        ' Reached when threadStop was already set, when an "EX" user has no transport headers, or
        ' after any stopping status. Each of these yields WS_SERVER_ERROR.
        Return WS_SERVER_ERROR
    End Function
End Class
