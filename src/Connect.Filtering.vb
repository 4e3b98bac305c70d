Imports Extensibility
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class Connect
    Implements Extensibility.IDTExtensibility2

    ''' <summary>
    ''' Shows text to the user in a message box unless suppress is set. The text always goes to the
    ''' debug log.
    ''' </summary>
    Private Sub MessageBox(ByVal text As String, Optional ByVal suppress As Boolean = False)
        debug(text)
        If Not suppress Then
            If progressHidden Then
                EndProgress()
            End If
            System.Windows.Forms.MessageBox.Show(text, "Aldalix")
        End If
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
        debug("begin shutdown")
        WriteMessageData()
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
        debug("add-ins updated")
    End Sub

    ''' <summary>
    ''' The selection's count when it holds items, else the count of every folder that
    ''' recursiveCount takes.
    ''' </summary>
    Public Function CountMessages(ByVal selection As Outlook.Selection) As Integer
        If Not selection Is Nothing Then
            If selection.Count > 0 Then
                Return selection.Count
            End If
        End If
        Return recursiveCount(OutlookNoEvents.Session.Folders)
    End Function

    ''' <summary>
    ''' The hash the filter calls send: the password followed by the server's time for this user.
    ''' When the time cannot be had it counts as 0, and the calls' own retry on status 5 or their
    ''' own connection error takes over.
    ''' </summary>
    Public Function RegisterWithService() As String
        Dim time As Long
        Try
            service.Timeout = 10000
            time = service.getTime(username)
        Catch e As Exception
            debug("RegisterWithService: " & e.ToString)
        End Try
        Return getHash(password & time)
    End Function

    ''' <summary>
    ''' Filters the selected messages, or with no selection every folder that include admits.
    ''' </summary>
    Public Sub CheckMessages(ByVal selection As Outlook.Selection)
        Dim md5 As String = RegisterWithService()
        If Not selection Is Nothing AndAlso selection.Count > 0 Then
            FilterSelected(md5)
        Else
            recurseFolders(OutlookNoEvents.Session.Folders, md5, Nothing, "")
        End If
        EndProgress()
        form1.Hide()
        WriteMessageData()
        showMotd()
    End Sub

    ''' <summary>
    ''' Filters one folder's mail when the folder has unread items (the rule recursiveCount counts
    ''' by); spam and questionable mail go to topLevel's Aldalix folders.
    ''' </summary>
    Public Sub CheckFolder(ByRef folder As Outlook.MAPIFolder, ByVal md5 As String, ByRef topLevel As Outlook.MAPIFolder)
        If folder.UnReadItemCount > 0 Then
            Dim items As Outlook.Items = folder.Items
            Dim list As New ArrayList
            For i As Integer = 1 To items.Count
                list.Add(items.Item(i))
            Next
            FilterItems(list, md5, topLevel, folder.Name)
        End If
    End Sub

    ''' <summary>
    ''' Filters the queued new mail; each message goes to its own store's Aldalix folders.
    ''' </summary>
    Public Sub FilterArray(ByVal md5 As String, ByVal messages As ArrayList)
        FilterItems(messages, md5, Nothing, "New Mail")
    End Sub

    ''' <summary>
    ''' Sends every mail item of items through Process, or through ProcessMulti in batches of
    ''' FILLSIZE when multiFilter is on, advancing the progress dialog per message. Moves start only
    ''' after the scan. With topLevel Nothing each message's own store is used.
    ''' </summary>
    Private Sub FilterItems(ByVal items As ArrayList, ByVal md5 As String, ByVal topLevel As Outlook.MAPIFolder, ByVal place As String)
        Dim questionableMail As New Collection
        Dim spamMail As New Collection
        Dim goodMail As New Collection
        Dim mails As New ArrayList
        For Each o As Object In items
            If isMessage(o) Then
                mails.Add(o)
            End If
        Next
        Dim start As Integer = 0
        While start < mails.Count
            Dim count As Integer = 1
            If multiFilter Then
                count = Math.Min(FILLSIZE, mails.Count - start)
                Dim batch(count - 1) As Outlook.MailItem
                mails.CopyTo(start, batch, 0, count)
                ProcessMulti(batch, username, md5, questionableMail, spamMail, goodMail)
            Else
                Process(mails(start), username, md5, questionableMail, spamMail, goodMail)
            End If
            For i As Integer = 1 To count
                pBar1.PerformStep()
                currentMessage += 1
            Next
            progressLabel.Text = "Scanned " & currentMessage & " of " & total & " (" & place & ")"
            start += count
        End While

        For Each mail As Outlook.MailItem In spamMail
            MoveSQ(mail, mail.Parent, shash.Item(StoreOf(mail, topLevel).EntryID), "spam, " & place)
        Next
        For Each mail As Outlook.MailItem In questionableMail
            MoveSQ(mail, mail.Parent, qhash.Item(StoreOf(mail, topLevel).EntryID), "questionable, " & place)
        Next
    End Sub

    Private Function StoreOf(ByVal mail As Outlook.MailItem, ByVal topLevel As Outlook.MAPIFolder) As Outlook.MAPIFolder
        If topLevel Is Nothing Then
            Return GetTopLevel(mail.Parent)
        End If
        Return topLevel
    End Function

    ''' <summary>
    ''' Climbs Parent up to the store's top folder, the one whose parent is no folder.
    ''' </summary>
    Public Function GetTopLevel(ByVal folder As Outlook.MAPIFolder) As Outlook.MAPIFolder
        While TypeOf folder.Parent Is Outlook.MAPIFolder
            folder = folder.Parent
        End While
        Return folder
    End Function

    ''' <summary>
    ''' The stored verdict for a message: this session's over the loaded ones; 0 when there is none.
    ''' </summary>
    Private Function GetFilteredStatus(ByVal messageId As String) As Integer
        If gogodatCurrent.ContainsKey(messageId) Then
            Return gogodatCurrent.Item(messageId)
        ElseIf gogodat.ContainsKey(messageId) Then
            Return gogodat.Item(messageId)
        End If
        Return 0
    End Function

    Private Sub AddCurrentData(ByVal messageId As String, ByVal status As Integer)
        gogodatCurrent.Item(messageId) = status
    End Sub

    ''' <summary>
    ''' Loads the stored verdicts from gogo.dat beside gogo.ini, one "id TAB status" a line.
    ''' </summary>
    Private Sub OpenMessageData()
        Me.ChangeToAppData()
        If IO.File.Exists("gogo.dat") Then
            For Each line As String In IO.File.ReadAllLines("gogo.dat")
                Dim parts() As String = line.Split(vbTab)
                If parts.Length = 2 Then
                    gogodat.Item(parts(0)) = CInt(parts(1))
                End If
            Next
        End If
        debug("loaded " & gogodat.Count & " stored verdicts")
    End Sub

    ''' <summary>
    ''' Writes the loaded verdicts, updated by this session's, to gogo.dat.
    ''' </summary>
    Private Sub WriteMessageData()
        For Each id As String In gogodatCurrent.Keys
            gogodat.Item(id) = gogodatCurrent.Item(id)
        Next
        Me.ChangeToAppData()
        Dim writer As IO.StreamWriter = IO.File.CreateText("gogo.dat")
        For Each id As String In gogodat.Keys
            writer.WriteLine(id & vbTab & gogodat.Item(id))
        Next
        writer.Close()
    End Sub

    ''' <summary>
    ''' Asks the progress dialog to close: set by a Hide from another thread and when a run ends (a
    ''' run that ends before its dialog is made hides the form that dialog replaces, which is not
    ''' visible, so that Hide does nothing). A dialog not up yet closes as soon as it is. Each run
    ''' clears it before it starts its dialog.
    ''' </summary>
    Private progressHidden As Boolean = False

    ''' <summary>The thread of the latest run's progress dialog.</summary>
    Private progressThread As Threading.Thread

    ''' <summary>
    ''' Asks the progress dialog to close and, from another thread, waits until it is gone: under
    ''' Mono a modal window that comes up while another thread's dialog is open or closing can
    ''' leave that dialog open for good. A run's end and a box after a Hide wait here.
    ''' </summary>
    Private Sub EndProgress()
        progressHidden = True
        If Not progressThread Is Nothing AndAlso Not progressThread Is Threading.Thread.CurrentThread Then
            progressThread.Join(10000)
        End If
    End Sub

    ''' <summary>
    ''' The progress dialog runs ShowDialog on its own thread, and hiding it from the filtering
    ''' thread blocks under Mono. A Hide from another thread only asks for the close, and the dialog
    ''' closes itself on its own thread.
    ''' </summary>
    Private Class ProgressForm
        Inherits Form
        Private ReadOnly addIn As Connect
        Private ReadOnly dialogThread As Threading.Thread = Threading.Thread.CurrentThread
        Private WithEvents closer As New Windows.Forms.Timer With {.Interval = 50}

        Public Sub New(ByVal addIn As Connect)
            Me.addIn = addIn
        End Sub

        Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
            If Not value And Not Threading.Thread.CurrentThread Is dialogThread Then
                addIn.progressHidden = True
                Exit Sub
            End If
            MyBase.SetVisibleCore(value)
        End Sub

        ' Once the dialog is up, its own timer closes it when a close is asked for, whether the
        ' request came before or after it was shown.
        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            closer.Start()
        End Sub

        Private Sub closer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles closer.Tick
            If addIn.progressHidden Then
                closer.Stop()
                Close()
            End If
        End Sub
    End Class

End Class
