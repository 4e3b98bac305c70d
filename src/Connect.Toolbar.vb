' Sets up an Outlook add-in's toolbar and startup state, and runs its scan and explanation
' actions. InitHandler is the startup sequence. It captures sync objects and loads configuration.
' It asks a remote service for the newest client version and a message of the day. It then finds
' the explorer's Standard or Database command bar and rebuilds the add-in's buttons on it. Finally
' it prepares folders and message data and builds the progress form. Clicking the filter button
' counts the selected messages, starts a second thread that shows the progress dialog modally, and
' calls CheckMessages on the clicking thread. The shared threadStop flag is set to False before
' the thread starts and to True when Cancel is clicked. Buttons are matched by caption, so old
' buttons are found and removed only while those captions stay the same.
Option Strict Off

Imports Extensibility
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports System.Threading
Imports Aldalix.tools

Partial Public Class Connect
    Implements Extensibility.IDTExtensibility2

    '   holds a reference to the running Microsoft Outlook application
    '   * without Event Handlers

    Private Function GetStandardBar() As Microsoft.Office.Core.CommandBar
        ' Returns the active explorer's command bar named Standard, falling back to one named
        ' Database. It returns Nothing when there is no active explorer, no bar of either name, or
        ' an error; AddButtons then does nothing.
        Try
            Dim explorer As Microsoft.Office.Interop.Outlook.Explorer
            Dim cmdBarObj As Microsoft.Office.Core.CommandBars
            Dim cbr As Microsoft.Office.Core.CommandBar
            Dim i As Integer
            Dim bar As Microsoft.Office.Core.CommandBar
            cmdBarObj = Nothing
            explorer = OutlookNoEvents.ActiveExplorer
            If (explorer Is Nothing) Then
                Return Nothing
            End If

            If (cmdBarObj Is Nothing) Then
                cmdBarObj = OutlookNoEvents.ActiveExplorer.CommandBars
            End If

            If (Not cmdBarObj Is Nothing) Then
                ' Office collections are 1-based, so the loop runs from 1 to Count. When several
                ' bars share the name, the last one found is kept.
                For i = 1 To cmdBarObj.Count
                    bar = cmdBarObj.Item(i)
                    If (bar.Name.Equals("Standard")) Then
                        cbr = bar
                    End If
                Next
                ' The Database name is tried only when no Standard bar was found.
                If (cbr Is Nothing) Then
                    For i = 1 To cmdBarObj.Count
                        bar = cmdBarObj.Item(i)
                        If (bar.Name.Equals("Database")) Then
                            cbr = bar
                        End If
                    Next
                End If
            End If
            cmdBarObj = Nothing
            Return cbr
        Catch e As Exception
            ' The error is shown to the user and control falls through to return Nothing.
            MessageBox("Error 201b" + e.ToString + vbCrLf + e.StackTrace)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes buttons left from an earlier session, found by caption, then adds four new buttons:
    ''' filter, delete-as, good and why. MyButton's Click is handled in this class through a Handles
    ''' clause, so the field must hold the live button object.
    ''' </summary>
    Private Sub AddButtons(ByRef oStandardBar As Microsoft.Office.Core.CommandBar)

        Dim i As Integer
        Dim deleteButton As Microsoft.Office.Core.CommandBarButton
        ' A Nothing bar, as GetStandardBar returns on failure, skips all button work and leaves
        ' the button fields unchanged.
        If (Not oStandardBar Is Nothing) Then
            For i = 1 To (oStandardBar.Controls.Count)
                Dim oControl As Microsoft.Office.Core.CommandBarControl
                oControl = oStandardBar.Controls.Item(i)
                ' Captions are compared exactly and case-sensitively. A control captioned delete
                ' is only removed here, never recreated, because no new button gets that caption.
                If (oControl.Caption.Equals(filter)) Then
                    Me.MyButton = oControl
                ElseIf (oControl.Caption.Equals(delete)) Then
                    deleteButton = oControl
                ElseIf (oControl.Caption.Equals(deleteas)) Then
                    Me.SpamButton = oControl
                ElseIf (oControl.Caption.Equals(good)) Then
                    Me.GoodButton = oControl
                ElseIf (oControl.Caption.Equals(why)) Then
                    Me.WhyButton = oControl
                End If
            Next

            ' Deletion happens after the scan, so removing a control does not shift the indexes
            ' the loop walks.
            If (Not Me.MyButton Is Nothing) Then
                Me.MyButton.Delete()
            End If
            If (Not Me.SpamButton Is Nothing) Then
                Me.SpamButton.Delete()
            End If
            If (Not deleteButton Is Nothing) Then
                deleteButton.Delete()
            End If
            If (Not Me.GoodButton Is Nothing) Then
                Me.GoodButton.Delete()
            End If
            If (Not Me.WhyButton Is Nothing) Then
                Me.WhyButton.Delete()
            End If

            ' Clearing the fields makes each creation block below run, so every call ends with one
            ' new button of each kind.
            Me.MyButton = Nothing
            Me.SpamButton = Nothing
            Me.GoodButton = Nothing
            Me.WhyButton = Nothing
            Me.debug("deleted old buttons")

            If (Me.MyButton Is Nothing) Then
                ' Type 1 is msoControlButton. The empty arguments take the defaults for Id,
                ' Parameter, Before and Temporary.
                Me.MyButton = oStandardBar.Controls.Add(1, , , , )
                With Me.MyButton
                    ' BeginGroup draws a separator so the add-in's buttons sit apart from the
                    ' bar's earlier controls.
                    .BeginGroup = True
                    .Caption = filter
                    .TooltipText = filterTip
                    .Tag = filter
                    .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                    ' The OnAction string names the add-in by its ProgID so Office routes this
                    ' control's click to it.
                    .OnAction = "!<MyAddin1.Connect>"
                    .Visible = True
                End With
                ' A custom icon is used only when the bitmap reaches the clipboard. If pasting
                ' throws, built-in face 144 is used instead; if copying fails, no icon is set
                ' here.
                If (S_CopyBmpToClipboard()) Then
                    Try
                        Me.debug("about to paste the bitmap to the button")
                        Me.MyButton.PasteFace()
                        Me.debug("pasted the bitmap to the clipboard")
                    Catch e As Exception
                        Me.MyButton.FaceId = 144
                    End Try
                End If

            End If
            Me.debug("created mybutton")

            If (Me.SpamButton Is Nothing) Then

                Me.SpamButton = oStandardBar.Controls.Add(1, , , , )
                With Me.SpamButton

                    .Caption = deleteas
                    .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                    .TooltipText = deleteTip
                    .OnAction = "!<MyAddin1.Connect>"
                    .Visible = True
                    ' This button's tag is delete while its caption is deleteas, so its tag and
                    ' caption differ, unlike the other three.
                    .Tag = delete
                    ' FaceId picks a built-in Office icon by number.
                    .FaceId = 1716
                End With
            End If
            Me.debug("created spambutton")

            If (Me.GoodButton Is Nothing) Then
                Me.GoodButton = oStandardBar.Controls.Add(1, , , , )
                With Me.GoodButton
                    .Caption = good
                    .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                    .TooltipText = goodTip
                    .OnAction = "!<MyAddin1.Connect>"
                    .Visible = True
                    .Tag = good
                    .FaceId = 1715
                End With
            End If
            Me.debug("created goodbutton")

            If (Me.WhyButton Is Nothing) Then
                Me.WhyButton = oStandardBar.Controls.Add(1, , , , )
                With Me.WhyButton
                    .Caption = why
                    .Tag = why
                    .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                    .TooltipText = whyTip
                    .OnAction = "!<MyAddin1.Connect>"
                    .Visible = True
                    .FaceId = 926
                End With
            End If
            Me.debug("created whybutton")

        End If

    End Sub

    Private Sub DeleteButtons()

    End Sub

    ''' <summary>
    ''' Removes every control on the bar whose caption matches one of the five add-in captions, the
    ''' delete caption included. Problems are reported in message boxes rather than thrown.
    ''' </summary>
    Private Sub DeleteButtons2(ByRef oStandardBar As Microsoft.Office.Core.CommandBar)

        Dim i As Integer

        Try

            If (Not oStandardBar Is Nothing) Then

                ' From the last control down, so a deletion does not shift the ones still to come.
                For i = (oStandardBar.Controls.Count) To 1 Step -1
                    Dim oControl As Microsoft.Office.Core.CommandBarControl
                    oControl = oStandardBar.Controls.Item(i)
                    If (oControl.Caption.Equals(filter)) Then
                        oControl.Delete()
                        MessageBox("Deleted MyButton")
                    ElseIf (oControl.Caption.Equals(delete)) Then
                        oControl.Delete()
                    ElseIf (oControl.Caption.Equals(deleteas)) Then
                        oControl.Delete()
                    ElseIf (oControl.Caption.Equals(good)) Then
                        oControl.Delete()
                    ElseIf (oControl.Caption.Equals(why)) Then
                        oControl.Delete()
                    End If
                Next
            Else
                MessageBox("oStandardBar is nothing, can't delete")
            End If
        Catch e As Exception
            MessageBox(e.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the startup sequence with a separate Try around each stage. A failure in syncs,
    ''' configuration or the server exchange is reported, and the toolbar, folders and form are
    ''' still set up afterwards.
    ''' </summary>
    Friend Sub InitHandler()

        debug("inithandler starting")
        Try
            Try
                GetSyncs()
            Catch e As Exception
                MessageBox("Error 200d:" + e.ToString + vbCrLf + e.StackTrace)
            End Try
            Try
                GetConfiguration()
            Catch e As Exception
                MessageBox("error 200e " + e.ToString + vbCrLf + e.StackTrace)
            End Try

            Dim vInf() As Integer
            ' The timeout is set once here and stays on the service object for every call in this
            ' method.
            service.Timeout = 8000
            Dim success As Boolean = False
            Dim tries As Integer = 0
            ' Makes up to two attempts, logging each failure. If both fail, the user is told the
            ' server is not responding, and the version and message-of-the-day steps are skipped.
            While success = False And tries < 2
                Try
                    tries = tries + 1
                    vInf = service.getDetailedClientVersion("outlook")
                    success = True
                Catch e As Exception
                    debug("GetDetailedClientVersion: " + e.ToString)
                End Try
            End While
            If Not success Then
                MessageBox("Notice: The Aldalix Server appears to not be responding.  Please check your internet connection and try again in a few minutes.")
            Else
                Dim majorV As Integer
                Dim minorV As Integer
                Dim bugfixV As Integer
                'get the info to pop up for a new version if there is one
                Try
                    ' The reply is read as major, minor and bugfix numbers at indexes 0, 1 and 2.
                    ' A shorter array throws, is reported as error 200b, and also skips the
                    ' message-of-the-day fetch.
                    majorV = CType(vInf.GetValue(0), Integer)
                    minorV = CType(vInf.GetValue(1), Integer)
                    bugfixV = CType(vInf.GetValue(2), Integer)
                    ' The differences are typed Object; with Option Strict Off the comparisons
                    ' below are made late-bound.
                    Dim majorDiff As Object = majorV - vMajor
                    Dim minorDiff As Object = minorV - vMinor
                    Dim bugfixDiff As Object = bugfixV - vUpdate
                    Dim newV As String = "Version " + CType(majorV, String) + "." + CType(minorV, String) + "." + CType(bugfixV, String)
                    Dim boxTail As String = vbLf + vbLf + "The currently Available version is " + newV


                    ' Example with a local version of 1.4.2: server 3.0.0 gives majorDiff 2 and
                    ' the incompatibility notice. Server 2.0.0 gives 1 and the major update text,
                    ' 1.5.0 the minor text, and 1.4.3 the bugfix text. A client newer than the
                    ' server shows nothing.
                    If (majorDiff > 1) Then
                        MessageBox("You are more than one major release behind the newest version of the Aldalix Plugin.  This makes your plugin incompatible with this server, and the plugin is now disabled.  Please see http://www.aldalix.com for details." + boxTail)
                    ElseIf (majorDiff = 1) Then
                        Try
                            ' If fetching the text fails, the exception is dropped and whatever
                            ' majorUpdate already held is shown with the version tail.
                            majorUpdate = service.getUpdateString("major")
                        Catch e As Exception
                        End Try
                        MessageBox(CType(majorUpdate & boxTail, String))
                    ElseIf (majorDiff = 0) Then
                        If (minorDiff > 0) Then
                            Try
                                minorUpdate = service.getUpdateString("minor")
                            Catch e As Exception
                            End Try
                            MessageBox(CType(minorUpdate & boxTail, String))
                        ElseIf (minorDiff = 0) Then
                            If (bugfixDiff > 0) Then
                                Try
                                    bugfixUpdate = service.getUpdateString("bugfix")
                                Catch e As Exception
                                End Try
                                MessageBox(CType(bugfixUpdate & boxTail, String))
                            End If
                        End If
                    End If


                    'get any motd
                    success = False
                    ' The message of the day uses the same two-attempt pattern with silent
                    ' failures. A missing value becomes an empty string, which showMotd treats as
                    ' nothing to show.
                    tries = 0
                    While success = False And tries < 2
                        Try
                            tries = tries + 1
                            motd = service.getMotd()
                            success = True
                        Catch e As Exception
                        End Try
                    End While
                    If (motd Is Nothing) Then
                        motd = ""
                    End If

                    ' %v in the server text is replaced with this client's version string.
                    motd = motd.Replace("%v", versionString)
                    success = False
                    tries = 0
                    While success = False And tries < 2
                        Try
                            tries = tries + 1
                            displayMotd = service.getDisplayMotd()
                            success = True
                        Catch e As Exception
                        End Try
                    End While
                    If (displayMotd Is Nothing) Then
                        displayMotd = ""
                    End If
                    ' Lower-casing and trimming let the never and once checks match whatever the
                    ' server's spacing or case. never clears the message so it is not shown.
                    displayMotd = displayMotd.ToLower.Trim
                    If (displayMotd.ToLower.Equals("never")) Then
                        motd = ""
                    End If
                Catch e As Exception
                    MessageBox("Error 200b:" + e.ToString + vbCrLf + e.StackTrace)
                End Try
            End If
        Catch e As Exception
            MessageBox("Error 200c:" + e.ToString + vbCrLf + e.StackTrace)
        End Try

        ' The toolbar is rebuilt even when the server steps failed.
        Dim oStandardBar As Microsoft.Office.Core.CommandBar
        oStandardBar = GetStandardBar()
        AddButtons(oStandardBar)
        oStandardBar = Nothing
        Try
            Me.debug("about to create folders")
            ' started becomes True only if every call in this block succeeds. An exception skips
            ' the rest of the block and leaves started as it was.
            CreateFolders()
            Me.debug("getting userinfo")
            UserInfo()
            Me.debug("getting junk")
            GetJunk()
            Me.debug("got junk")
            Me.debug("getting deleted")
            GetDeleted()
            Me.debug("got deleted")
            OpenMessageData()
            Me.debug("open msg data")
            ' The default inbox and its top-level folder are stored in fields.
            Me.defaultInbox = OutlookNoEvents.Session.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            Me.defaultTopLevel = GetTopLevel(Me.defaultInbox)
            Me.started = True
        Catch e As Exception
            MessageBox("error 401 " + e.ToString + vbCrLf + e.StackTrace)
        End Try
        Try
            ' DoForm builds a form here, and progress builds a new one each time a scan starts.
            DoForm()
        Catch e As Exception
            MessageBox("Error 202a" + e.ToString + vbCrLf + e.StackTrace)
        End Try
        Me.debug("finished inithandler")

    End Sub

    '------------------------------------------------------------------------------------------------------------------------
    ' GetSyncs: set up the sync objects for use by the rest of the app
    '------------------------------------------------------------------------------------------------------------------------
    Private Sub GetSyncs()
        ' Stores the first ten MAPI sync objects in MySync1 to MySync10, in collection order. Any
        ' beyond ten are ignored. If the collection cannot be read, the fields are left as they
        ' were.
        Dim so As Microsoft.Office.Interop.Outlook.SyncObjects = Nothing
        Try
            so = OutlookNoEvents.GetNamespace("MAPI").SyncObjects
        Catch e As Exception
            debug("getting syncs: " + e.ToString)
        End Try
        If (Not (so Is Nothing)) Then
            debug("number of syncobjects: " + CType(so.Count, String))
            Dim i As Integer = 0
            Dim s As Microsoft.Office.Interop.Outlook.SyncObject
            ' The sync collection is 1-based, so index 1 goes to MySync1.
            For i = 1 To so.Count
                s = so.Item(i)
                If (i = 1) Then
                    Me.MySync1 = s
                ElseIf (i = 2) Then
                    Me.MySync2 = s
                ElseIf (i = 3) Then
                    Me.MySync3 = s
                ElseIf (i = 4) Then
                    Me.MySync4 = s
                ElseIf (i = 5) Then
                    Me.MySync5 = s
                ElseIf (i = 6) Then
                    Me.MySync6 = s
                ElseIf (i = 7) Then
                    Me.MySync7 = s
                ElseIf (i = 8) Then
                    Me.MySync8 = s
                ElseIf (i = 9) Then
                    Me.MySync9 = s
                ElseIf (i = 10) Then
                    Me.MySync10 = s
                End If
            Next
        Else
            debug("syncobjects array is null")
        End If
    End Sub

    '------------------------------------------------------------------------------------------------------------------------
    ' Set up spam check info form
    '------------------------------------------------------------------------------------------------------------------------
    Private Sub DoForm()
        ' Creates a new ProgressForm and places the shared progress bar, label and Cancel button
        ' on it. These controls are fields, so each call moves the same instances onto the newest
        ' form.
        form1 = New ProgressForm(Me)
        debug("sizing form")
        Me.pBar1.Value = 1
        Me.pBar1.Step = 1
        ' Sizes and locations are in pixels. The bar spans most of the form's width below the
        ' label.
        Me.pBar1.Size = New System.Drawing.Size(372, 12)
        Me.pBar1.Location = New System.Drawing.Point(10, 30)
        form1.Size = New System.Drawing.Size(491, 103)
        form1.Text = "Aldalix Progress, Ver. " + Me.versionString
        form1.HelpButton = False
        form1.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        form1.MaximizeBox = False
        form1.MinimizeBox = False
        form1.StartPosition = Windows.Forms.FormStartPosition.CenterScreen
        form1.Controls.Add(pBar1)
        Me.progressLabel.Location = New System.Drawing.Point(10, 10)
        Me.progressLabel.Name = "progressLabel"
        Me.progressLabel.Text = "Scanned "
        Me.progressLabel.Size = New System.Drawing.Size(250, 24)
        form1.Controls.Add(Me.progressLabel)
        ' Pressing Escape on the form clicks Cancel.
        form1.CancelButton = Me.cancel
        Me.cancel.Text = "Cancel"
        Me.cancel.Location = New System.Drawing.Point(395, 10)
        debug("about to add form")
        form1.Controls.Add(Me.cancel)
    End Sub
    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cancel.Click
        ' Cancel only sets the shared threadStop flag. progress also sets it when the dialog
        ' returns Cancel.
        Me.threadStop = True
        Exit Sub
    End Sub

    Private Sub showMotd()
        ' Shows the message of the day when it is non-empty. In display mode once it is cleared
        ' after the first showing, so later calls show nothing.
        If (Not Me.motd.Equals("")) Then
            MessageBox(Me.motd)
            'might as well set this now so that if the user clicks on mybutton then display won't happen
            If (Me.displayMotd.Equals("once")) Then
                Me.motd = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the counters and refuses to run when halted or without a username. Otherwise it
    ''' counts the current selection and, if there are messages, starts the progress thread before
    ''' checking them.
    ''' </summary>
    Private Sub MyButton_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles MyButton.Click

        Try

            Me.movedq = 0
            Me.currentMessage = 0
            Me.total = 0
            If (Not Me.halt) Then
                ' Comparing a String with Nothing using = is by value in VB, so an empty username
                ' also counts as missing.
                If (Me.username = Nothing) Then
                    MessageBox("Sorry, but it seems as though an account on the Aldalix server has not been created yet.  You will be unable to filter spam until an account is created.  The likely fix to this problem is to wait a few minutes, shutdown Outlook, and try again.")
                    Exit Sub
                End If
                Dim selection As Microsoft.Office.Interop.Outlook.Selection
                Try
                    selection = OutlookNoEvents.ActiveExplorer.Selection
                Catch e As Exception
                    ' With no explorer or selection, selection stays Nothing and is passed to
                    ' CountMessages as is.
                    selection = Nothing
                End Try
                Try
                    total = CountMessages(selection)
                Catch e As Exception
                    MessageBox("Error 102 " + e.ToString + vbCrLf + e.StackTrace)
                End Try
                ' total stays 0 when counting throws, so no thread starts and no messages are
                ' checked.
                If (total > 0) Then
                    Me.threadStop = False
                    Me.progressHidden = False
                    Dim t As Thread
                    ' The dialog runs on its own thread because ShowDialog blocks until closed,
                    ' which leaves this thread free to run CheckMessages.
                    t = New Thread(AddressOf progress)
                    Me.progressThread = t
                    t.Start()
                    CheckMessages(selection)
                End If
            Else
                MessageBox("Sorry, but Aldalix is currently disabled.  Try closing Outlook, waiting a few minutes, then opening Outlook back up.  If this problem continues, you should see a pop-up box (a box just like this one) that tells you what the specific problem is.")
            End If

        Catch e As Exception
            MessageBox(e.ToString + vbCrLf + e.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Runs on the progress thread. It builds a new form, sets the bar's range to 1..total, and
    ''' blocks in ShowDialog. For example, with total 25 the bar runs from 1 to 25. This thread
    ''' starts only when total is above 0, so Maximum is never below Minimum.
    ''' </summary>
    Public Sub progress()
        DoForm()
        Me.pBar1.Visible = True
        Me.pBar1.Minimum = 1
        Me.pBar1.Maximum = total
        Me.progressLabel.Text = "Beginning Message Scan"
        currentMessage = 0
        ' The DialogResult is stored as an Integer. A Cancel result sets threadStop, and any other
        ' result is reported with its number.
        Dim status As Integer = Me.form1.ShowDialog()
        If (status = System.Windows.Forms.DialogResult.Cancel) Then
            Me.threadStop = True
        Else
            MessageBox("Thread closed with status " + CType(status, String) + "  (please report this) ")
        End If
    End Sub

    ''' <summary>
    ''' Gets the explanation for a message's classification from GetDecisionInfo and shows it;
    ''' Nothing or empty results are only logged. err is passed through to GetDecisionInfo and reset
    ''' to 0 afterwards, unless the add-in is halted or an exception occurs first.
    ''' </summary>
    Private Sub AskWhy(ByRef red As Redemption.SafeMailItem, ByVal uidl As String, ByRef err As Integer)
        debug("askwhy")
        Try
            If (Not Me.halt) Then
                Dim result As String = GetDecisionInfo(red, uidl, err)
                If (Not result Is Nothing) Then
                    result = result.Trim
                    If (Not result.Equals("")) Then
                        ' Text containing ask why again is still shown to the user; only the log
                        ' line differs.
                        Dim i As Integer = result.IndexOf("ask why again")
                        If (i <> -1) Then
                            debug("message uidl: " + uidl + " returns a bad 'why' message: " + vbCrLf + " ----- " + result + vbCrLf + "-----")
                        Else
                            debug("message uidl: " + uidl + " returns an ok why message: " + vbCrLf + " ----- " + result + vbCrLf + "-----")
                        End If

                        MessageBox(result)
                    Else
                        debug("GetDecisionInfo output is empty")
                    End If
                Else
                    debug("GetDecisionInfo output is null")
                End If
                err = 0
            Else
                MessageBox("Sorry, but Aldalix is currently disabled.  Try closing Outlook, waiting a few minutes, then opening Outlook back up.  If this problem continues, you should see a pop-up box (a box just like this one) that tells you what the specific problem is.")
            End If
        Catch e As Exception
            MessageBox(e.ToString + vbCrLf + e.StackTrace)
        End Try

    End Sub

End Class
