' Handles the command bar buttons that report selected Outlook mail as good or as spam, and the
' button that asks why about one message. GoodButton_Click and SpamButton_Click clear threadStop
' and pass a status to FeedbackButton. FeedbackButton walks the current selection and wraps each
' mail item in a Redemption SafeMailItem to read its transport headers. It gathers wrappers,
' message IDs and statuses into parallel arrays of up to FILLSIZE entries, and
' GiveMultipleFeedback receives them batch by batch, while header-less mail in an Exchange profile
' is moved or deleted at once instead. isMessage decides which selected items count as mail on
' every path, and WhyButton_Click passes one message's ID to AskWhy.
Imports Extensibility
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Office = Microsoft.Office.Core
Imports Redemption
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Data.SqlTypes

Partial Public Class Connect
    Implements IDTExtensibility2

    ''' <summary>
    ''' Runs in two passes over the selection. The first pass sorts items into batches for
    ''' GiveMultipleFeedback and acts at once on header-less Exchange mail. The second pass moves
    ''' each remaining mail item with MoveGood for WS_GOOD, or deletes it for WS_SPAM. A status
    ''' other than these two still sends feedback but moves nothing.
    ''' </summary>
    Private Sub FeedbackButton(ByVal STATUS As Integer)
        Try
            ' if more than one message selected, give feedback for all messages
            ' use FILLSIZE messages unless fewer than this many are selected.

            Dim errored As Boolean = False
            ' Positions of the internal mail that the first pass already moved or deleted.
            Dim handled As New ArrayList

            Dim selItems As Outlook.Selection = Nothing
            Try
                ' When the selection cannot be read, selItems stays Nothing, a notice is shown and
                ' the method does nothing more.
                selItems = OutlookNoEvents.ActiveExplorer.Selection
            Catch ex As Exception
                MessageBox("Error accessing selected messages.  Please select fewer messages and try again.")
                debug("error getting selection -- " & ex.ToString)
            End Try

            If selItems IsNot Nothing Then
                ' selItemCount and filled are declared as Object, so the comparisons and the
                ' increment on filled are resolved at run time; both only ever hold whole numbers
                ' here.
                Dim selItemCount As Object = selItems.Count
                ' The three arrays are parallel: slot k holds the wrapper, the message ID and the
                ' status of the same message, and filled counts the slots in use and is the next
                ' free index.
                Dim red(FILLSIZE - 1) As SafeMailItem
                Dim uidl(FILLSIZE - 1) As String
                Dim statuses(FILLSIZE - 1) As Integer
                Dim filled As Object = 0

                Dim i As Integer
                Dim mail As Outlook.MailItem
                ' Selection indexes start at 1, and i is also the number shown to the user and the
                ' value stored in handled.
                For i = 1 To selItemCount
                    ' err is reset to zero for every item and handed to GiveMultipleFeedback; this
                    ' method does not read it afterwards.
                    Dim err As Integer = 0

                    Try
                        Dim item As Object = selItems.Item(i)
                        ' Non-mail items leave mail as Nothing and are reported one by one. They
                        ' never enter a batch.
                        If Not isMessage(item) Then
                            mail = Nothing
                        Else
                            mail = CType(item, Outlook.MailItem)
                        End If
                    Catch ex As Exception
                        ' A failure while fetching or casting the item shows the exception and
                        ' then falls through to the not-a-normal-message notice below, so the user
                        ' sees two boxes for that item.
                        MessageBox(ex.ToString & vbCrLf & ex.StackTrace)
                        mail = Nothing
                    End Try

                    If mail Is Nothing Then
                        MessageBox("Not giving feedback on message " & i & " because it's not a normal message")
                    Else
                        ' A new wrapper is created for each mail item; when the message joins a
                        ' batch, this wrapper is the object GiveMultipleFeedback receives.
                        Dim red1 As SafeMailItem = New Redemption.SafeMailItem
                        red1.Item = mail
                        Dim PR_TRANSPORT_MESSAGE_HEADERS As Object = &H7D001E
                        Dim headers As String = CType(red1.Fields(PR_TRANSPORT_MESSAGE_HEADERS), String)
                        ' When PR_TRANSPORT_MESSAGE_HEADERS is absent, the field comes back as Nothing.
                        ' Such a message cannot be added to a batch because GetMessageID needs the
                        ' headers.
                        If headers Is Nothing Then
                            ' no transport headers exist on the message, some are set to null when sent between users
                            ' on the same Exchange server.
                            If userType.Equals("EX") Then
                                ' mail.Parent is the folder holding the message, and its display
                                ' name decides below whether a spam message is deleted.
                                Dim Exfolder As Outlook.MAPIFolder = CType(mail.Parent, Outlook.MAPIFolder)
                                If STATUS = WS_GOOD Then
                                    ' On this path the wrapper is dropped and never added to a
                                    ' batch, so no feedback is sent for this message.
                                    red1 = Nothing
                                    MoveGood(mail, Exfolder)
                                ElseIf STATUS = WS_SPAM Then
                                    ' A spam message already in the folder named Deleted Items is
                                    ' left in place; the match is by exact, case-sensitive name.
                                    If Not (Exfolder.Name.Equals("Deleted Items")) Then
                                        mail.Delete()
                                    End If
                                End If
                                ' Recording i here keeps the second pass from moving or deleting
                                ' this message again. It is recorded even when the status is
                                ' neither WS_GOOD nor WS_SPAM.
                                handled.Add(i)
                                debug("This message was not filtered because it is internal mail.")
                            Else
                                ' Outside an Exchange profile the message is neither batched nor
                                ' recorded in handled, so the second pass still moves or deletes
                                ' it.
                                MessageBox("debug: not filtering a message because no headers are available")
                            End If
                        Else
                            ' GetMessageID derives the ID from the header text, and the ID is
                            ' stored in uidl at the same index as the wrapper.
                            Dim umsgid As String = GetMessageID(headers)
                            debug("putting message into reds: " & filled)
                            red(filled) = red1
                            uidl(filled) = umsgid
                            statuses(filled) = STATUS
                            ' After this increment filled can equal FILLSIZE, which triggers the
                            ' send below on the same iteration, so the next store never indexes
                            ' past the arrays.
                            filled += 1
                        End If
                    End If
                    ' A batch is sent when it reaches FILLSIZE entries or when the last
                    ' selected item, mail or not, is reached. For example, with FILLSIZE = 10 and 23
                    ' selected messages that all have headers, batches of 10, 10 and 3 are
                    ' sent.
                    If filled > 0 And (filled = FILLSIZE Or i = selItemCount) Then
                        ' A short final batch is copied into arrays of exactly filled entries, so
                        ' GiveMultipleFeedback gets no empty slots. For example, with FILLSIZE = 8
                        ' and filled = 5, the new arrays have indices 0 to 4 and red.Length is 5
                        ' at the call.
                        If filled < FILLSIZE Then
                            Dim newRed(filled - 1) As SafeMailItem
                            Dim newUidl(filled - 1) As String
                            Dim newStatuses(filled - 1) As Integer
                            Dim extra As Integer = 0
                            For extra = 0 To filled - 1
                                debug("copying over item " & extra)
                                newRed(extra) = red(extra)
                                newUidl(extra) = uidl(extra)
                                newStatuses(extra) = statuses(extra)
                            Next
                            red = newRed
                            uidl = newUidl
                            statuses = newStatuses
                            newRed = Nothing
                            newUidl = Nothing
                            newStatuses = Nothing
                        Else
                            debug("fillcount = " & filled & " fillSize = " & FILLSIZE)
                        End If
                        debug("giving feedback on array, length" & red.Length)
                        GiveMultipleFeedback(red, uidl, statuses, err, errored)
                        ' New arrays are allocated instead of overwriting the old ones, so the
                        ' arrays just passed to GiveMultipleFeedback are not changed when the next
                        ' batch fills.
                        red = New SafeMailItem(FILLSIZE - 1) {}
                        uidl = New String(FILLSIZE - 1) {}
                        statuses = New Integer(FILLSIZE - 1) {}
                        filled = 0
                    End If
                Next

                ' This pass checks isMessage and skips the internal mail handled above. It does not
                ' check whether the message had headers or was sent in a batch, so the same move or
                ' delete applies to every other mail item in the selection.
                For i = 1 To selItemCount
                    ' Items are fetched again by index; non-mail items and indexes recorded in
                    ' handled are skipped.
                    Dim item As Object = selItems.Item(i)
                    ' handled holds boxed Integers, and Contains compares them by value, so the
                    ' loop index i finds the entries added in the first pass.
                    If isMessage(item) And Not handled.Contains(i) Then
                        ' The assignment from Object converts implicitly; isMessage has just
                        ' confirmed that the cast to MailItem succeeds.
                        Dim tmp_msg2 As Outlook.MailItem = item
                        Dim folder As Outlook.MAPIFolder = tmp_msg2.Parent
                        If STATUS = WS_GOOD Then
                            MoveGood(tmp_msg2, folder)
                        ElseIf STATUS = WS_SPAM Then
                            ' The same Deleted Items rule as in the first pass applies, and no
                            ' notice is shown when the message is left in place.
                            If Not (folder.Name.Equals("Deleted Items")) Then
                                tmp_msg2.Delete()
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' The exception text is lower-cased so the out-of-memory check matches regardless of
            ' case, and only that case gets the shorter advice.
            Dim text As String = ex.ToString.ToLower
            Dim found As Integer = text.IndexOf("out of memory")
            If found = -1 Then
                MessageBox(ex.ToString & vbCrLf & ex.StackTrace)
            Else
                MessageBox("It appears that you don't have enough free memory to complete this action.  Please close some applications, restart Outlook, and try again.")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Builds and sends the same batches as FeedbackButton but acts on each batch's messages right
    ''' after its GiveMultipleFeedback call. It reaches them through the wrappers in red instead of
    ''' making a second pass over the selection, and releases each wrapper afterwards. Header-less
    ''' Exchange mail is handled at once, as in FeedbackButton.
    ''' </summary>
    Private Sub FeedbackButton_OLD(ByVal STATUS As Integer)
        Try
            ' if more than one message selected, give feedback for all messages
            ' use FILLSIZE messages unless fewer than this many are selected.

            Dim errored As Boolean = False

            Dim selItems As Outlook.Selection = Nothing
            Try
                selItems = OutlookNoEvents.ActiveExplorer.Selection
            Catch ex As Exception
                MessageBox("Error accessing selected messages.  Please select fewer messages and try again.")
                debug("error getting selection -- " & ex.ToString)
            End Try

            If selItems IsNot Nothing Then
                Dim selItemCount As Object = selItems.Count
                Dim red(FILLSIZE - 1) As SafeMailItem
                Dim uidl(FILLSIZE - 1) As String
                Dim statuses(FILLSIZE - 1) As Integer
                Dim filled As Object = 0

                Dim i As Integer
                Dim mail As Outlook.MailItem
                For i = 1 To selItemCount
                    Dim err As Integer = 0

                    Try
                        Dim item As Object = selItems.Item(i)
                        If Not isMessage(item) Then
                            mail = Nothing
                        Else
                            mail = CType(item, Outlook.MailItem)
                        End If
                    Catch ex As Exception
                        MessageBox(ex.ToString & vbCrLf & ex.StackTrace)
                        mail = Nothing
                    End Try

                    If mail Is Nothing Then
                        MessageBox("Not giving feedback on message " & i & " because it's not a normal message")
                    Else
                        Dim red1 As SafeMailItem = New Redemption.SafeMailItem
                        red1.Item = mail
                        Dim PR_TRANSPORT_MESSAGE_HEADERS As Object = &H7D001E
                        Dim headers As String = CType(red1.Fields(PR_TRANSPORT_MESSAGE_HEADERS), String)
                        If headers Is Nothing Then
                            ' no transport headers exist on the message, some are set to null when sent between users
                            ' on the same Exchange server.
                            If userType.Equals("EX") Then
                                Dim Exfolder As Outlook.MAPIFolder = CType(mail.Parent, Outlook.MAPIFolder)
                                If STATUS = WS_GOOD Then
                                    red1 = Nothing
                                    MoveGood(mail, Exfolder)
                                ElseIf STATUS = WS_SPAM Then
                                    If Not (Exfolder.Name.Equals("Deleted Items")) Then
                                        mail.Delete()
                                    End If
                                End If
                            Else
                                MessageBox("debug: not filtering a message because no headers are available")
                            End If
                        Else
                            Dim umsgid As String = GetMessageID(headers)
                            red(filled) = red1
                            uidl(filled) = umsgid
                            statuses(filled) = STATUS
                            filled += 1
                        End If
                    End If
                    ' The send condition and the trimming of a short batch follow the same rules
                    ' as in FeedbackButton.
                    If filled > 0 And (filled = FILLSIZE Or i = selItemCount) Then
                        If filled < FILLSIZE Then
                            Dim newRed(filled - 1) As SafeMailItem
                            Dim newUidl(filled - 1) As String
                            Dim newStatuses(filled - 1) As Integer
                            Dim extra As Integer = 0
                            For extra = 0 To filled - 1
                                newRed(extra) = red(extra)
                                newUidl(extra) = uidl(extra)
                                newStatuses(extra) = statuses(extra)
                            Next
                            red = newRed
                            uidl = newUidl
                            statuses = newStatuses
                            newRed = Nothing
                            newUidl = Nothing
                            newStatuses = Nothing
                        Else
                        End If
                        ' err is read after this call. When it is above zero, no message in the
                        ' batch is moved or deleted and errored is set, though each wrapper is
                        ' still released.
                        GiveMultipleFeedback(red, uidl, statuses, err, errored)
                        Dim j As Integer = 0
                        ' Walks the batch from its last slot to its first: with red.Length = 3,
                        ' to_free takes 2, then 1, then 0.
                        For j = 0 To red.Length - 1
                            Dim to_free As Object = red.Length - 1 - j
                            Dim curRED As Object = red(to_free)
                            ' Short batches are trimmed and full ones are filled, so every slot of
                            ' a sent batch holds a wrapper; the check only skips empty slots.
                            If Not curRED Is Nothing Then
                                If err > 0 Then
                                    MessageBox("curErr = " & err)
                                    errored = True
                                Else
                                    Dim tmpRED As SafeMailItem = curRED
                                    ' The mail item is taken back from the wrapper, so the move or
                                    ' delete acts on exactly the messages that were sent for
                                    ' feedback.
                                    Dim tmp_msg As Outlook.MailItem = tmpRED.Item
                                    Dim folder As Outlook.MAPIFolder = tmp_msg.Parent
                                    If STATUS = WS_GOOD Then
                                        MoveGood(tmp_msg, folder)
                                    ElseIf STATUS = WS_SPAM Then
                                        If Not (folder.Name.Equals("Deleted Items")) Then
                                            tmp_msg.Delete()
                                        Else
                                            ' showDeletedMessage is held outside this method, so
                                            ' the Deleted Items notice appears at most once while
                                            ' it stays at 1.
                                            If showDeletedMessage = 0 Then
                                                MessageBox("This message is currently in your Deleted Items folder.  " _
                                                        & "The Aldalix Plugin is leaving the message where it is, but " _
                                                        & "it is recording your decision about this message.  " _
                                                        & "This message will not be shown again during this Outlook Session.")
                                                showDeletedMessage = 1
                                            End If
                                        End If
                                    Else
                                        ' A status other than WS_GOOD or WS_SPAM leaves the
                                        ' message in place and shows the status value in a box.
                                        MessageBox("not deleting or moving b/c status = " & STATUS)
                                    End If
                                End If
                                ' The wrapper's COM reference is released and its slot cleared
                                ' after the message is handled, whether or not an error was
                                ' reported.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(red(to_free))
                                red(to_free) = Nothing
                            End If
                        Next j
                        ' Full-size arrays are allocated again, so the next batch starts at index
                        ' 0 with FILLSIZE slots.
                        red = New SafeMailItem(FILLSIZE - 1) {}
                        uidl = New String(FILLSIZE - 1) {}
                        statuses = New Integer(FILLSIZE - 1) {}
                        filled = 0
                    End If
                Next
            End If
        Catch ex As Exception
            Dim text As String = ex.ToString.ToLower
            Dim found As Integer = text.IndexOf("out of memory")
            If found = -1 Then
                MessageBox(ex.ToString & vbCrLf & ex.StackTrace)
            Else
                MessageBox("It appears that you don't have enough free memory to complete this action.  Please close some applications, restart Outlook, and try again.")
            End If
        End Try
    End Sub

    ' Good mail
    Private Sub GoodButton_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles GoodButton.Click
        ' Clears the shared threadStop flag before feedback starts; SpamButton_Click and
        ' WhyButton_Click do the same before their work.
        threadStop = False
        FeedbackButton(WS_GOOD)
    End Sub

    ' Bulk
    Private Sub SpamButton_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles SpamButton.Click
        threadStop = False
        FeedbackButton(WS_SPAM)
    End Sub

    ''' <summary>
    ''' Returns True only when o casts to Outlook.MailItem. Every other path returns False, and the
    ''' later casts only choose which debug line is written. Each failed cast throws and is caught,
    ''' so the order of the checks affects only the logging, and o is never reassigned despite
    ''' ByRef.
    ''' </summary>
    Private Function isMessage(ByRef o As Object) As Boolean
        Try
            Dim tmpMsg As Outlook.MailItem = CType(o, Outlook.MailItem)
            isMessage = True
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.AppointmentItem = CType(o, Outlook.AppointmentItem)
            debug("AppointmentItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.ContactItem = CType(o, Outlook.ContactItem)
            debug("ContactItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.DistListItem = CType(o, Outlook.DistListItem)
            debug("DistListItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.DocumentItem = CType(o, Outlook.DocumentItem)
            debug("DocumentItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.JournalItem = CType(o, Outlook.JournalItem)
            debug("JournalItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.MeetingItem = CType(o, Outlook.MeetingItem)
            debug("MeetingItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.NoteItem = CType(o, Outlook.NoteItem)
            debug("NoteItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.PostItem = CType(o, Outlook.PostItem)
            debug("PostItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.RemoteItem = CType(o, Outlook.RemoteItem)
            debug("RemoteItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.ReportItem = CType(o, Outlook.ReportItem)
            debug("ReportItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.TaskItem = CType(o, Outlook.TaskItem)
            debug("TaskItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.TaskRequestAcceptItem = CType(o, Outlook.TaskRequestAcceptItem)
            debug("TaskRequestAcceptItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.TaskRequestDeclineItem = CType(o, Outlook.TaskRequestDeclineItem)
            debug("TaskRequestDeclineItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.TaskRequestItem = CType(o, Outlook.TaskRequestItem)
            debug("TaskRequestItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        Try
            Dim tmpMsg As Outlook.TaskRequestUpdateItem = CType(o, Outlook.TaskRequestUpdateItem)
            debug("TaskRequestUpdateItem is not a message")
            isMessage = False
            Exit Function
        Catch ex As Exception
        End Try
        ' Reached when none of the casts succeeds; the result is False with no debug line.
        isMessage = False
    End Function

    ''' <summary>
    ''' Requires exactly one selected item. An unreadable selection, a count of zero and a count
    ''' above one each end with a notice before any wrapper is created.
    ''' </summary>
    Private Sub WhyButton_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles WhyButton.Click
        debug("whybutton click")
        Try
            threadStop = False
            Dim selItems As Outlook.Selection = Nothing
            Dim curError As Integer = 0
            Try
                ' A failure here is swallowed and leaves selItems as Nothing, which the check
                ' below reports as no selection.
                selItems = OutlookNoEvents.ActiveExplorer.Selection
            Catch ex As Exception

            End Try
            If selItems Is Nothing Then
                MessageBox("Sorry, but you must select a message for the 'Why' feature to work")
                Exit Sub
            End If
            Dim s_size As Object = selItems.Count
            If s_size > 1 Then
                MessageBox("Sorry, but the 'Why' feature only works when you have ONE message selected.")
                Exit Sub
            ElseIf s_size = 0 Then
                MessageBox("Sorry, but you must select a message for the 'Why' feature to work")
                Exit Sub
            End If
            Dim red1 As SafeMailItem = New Redemption.SafeMailItem
            ' item stays Nothing when isMessage rejects the object or the fetch throws, and the
            ' check below then reports it with its own notice.
            Dim item As Outlook.MailItem
            Try
                Dim o As Object = selItems.Item(1)
                If Not isMessage(o) Then
                    MessageBox("This message cannot be filtered, so you can't ask 'Why?'")
                    item = Nothing
                Else
                    item = CType(o, Outlook.MailItem)
                End If
            Catch ex As Exception
                MessageBox(ex.ToString & vbCrLf & ex.StackTrace)
            End Try
            If item Is Nothing Then
                MessageBox("debug: not doing anything because message equals null")
            Else
                red1.Item = item
                Dim PR_TRANSPORT_MESSAGE_HEADERS As Object = &H7D001E
                ' The header text decides the path. With headers, GetMessageID produces the ID
                ' that AskWhy receives with the wrapper; without them, Exchange profiles get the
                ' internal-mail notice and others a debug notice.
                Dim headers As String = CType(red1.Fields(PR_TRANSPORT_MESSAGE_HEADERS), String)
                If Not headers Is Nothing Then
                    Dim umsgid As String = GetMessageID(headers)
                    debug("asking why for message: " & item.Subject & ", UIDL: " & umsgid)
                    ' curError starts at zero and is not read after AskWhy returns.
                    AskWhy(red1, umsgid, curError)
                Else
                    If userType.Equals("EX") Then
                        MessageBox("This message was not filtered because it is internal mail.")
                    Else
                        MessageBox("debug: Not doing anything because headers are null")
                    End If
                End If
            End If
            ' Detaches the wrapped mail item, then releases the Redemption COM object, when it is
            ' one. Early exits happen before red1 is created, so there is nothing to release on
            ' those paths.
            red1.Item = Nothing
            If System.Runtime.InteropServices.Marshal.IsComObject(red1) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(red1)
            red1 = Nothing
        Catch ex As Exception
            MessageBox(ex.ToString & vbCrLf & ex.StackTrace)
        End Try
    End Sub
End Class
