' Part of an Outlook add-in class that sends incoming mail through a filtering SOAP web service
' and shows a progress form while it runs. New mail reaches the filter by two paths: Outlook's own
' NewMail event restarts mailTimer, whose tick calls RunFilter, while the Redemption MAPIUtils
' NewMail event, when useTimer is set, queues items in FreshMail and restarts tmrTimer, whose tick
' filters that batch. The ten SyncObject handlers set syncInProgress so that new-mail events only
' count arrivals during a synchronization, and SyncEnd then decides whether filtering is still
' needed. Both paths reset total, threadStop and progressHidden before starting the progress
' thread.
Imports System
Imports Extensibility
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Office = Microsoft.Office.Core
Imports System.Windows.Forms
Imports Redemption


<GuidAttribute("B372D1EF-DA66-4F1F-BEE5-4A580B715BC0"), ProgIdAttribute("MyAddin1.Connect")> _
Partial Public Class Connect
    Implements Extensibility.IDTExtensibility2
    Private WithEvents tmrTimer As Windows.Forms.Timer
    Private vMajor As Integer = 1
    Private vMinor As Integer = 1
    Private vUpdate As Integer = 16
    Private vType As String = "Beta"
    ''' <summary>
    ''' Field initializers run in declaration order, so the three numbers and vType are already set
    ''' here, giving "1.1.16 Beta".
    ''' </summary>
    Private versionString As String = vMajor & "." & vMinor & "." & vUpdate & " " & vType
    Private WithEvents MyOutlook As Outlook.Application
    Private WithEvents MySync1 As Outlook.SyncObject
    Private WithEvents MySync2 As Outlook.SyncObject
    Private WithEvents MySync3 As Outlook.SyncObject
    Private WithEvents MySync4 As Outlook.SyncObject
    Private WithEvents MySync5 As Outlook.SyncObject
    Private WithEvents MySync6 As Outlook.SyncObject
    Private WithEvents MySync7 As Outlook.SyncObject
    Private WithEvents MySync8 As Outlook.SyncObject
    Private WithEvents MySync9 As Outlook.SyncObject
    Private WithEvents MySync10 As Outlook.SyncObject
    ''' <summary>
    ''' Raises the NewMail event handled by the item-taking NewMail method, which feeds the
    ''' FreshMail queue.
    ''' </summary>
    Private WithEvents utils As Redemption.MAPIUtils
    Private halt As Boolean = False
    Private WithEvents WhyButton As Office.CommandBarButton
    Private WithEvents mailTimer As New Windows.Forms.Timer
    Private OutlookNoEvents As Outlook.Application
    Private useTimer As Boolean = False
    ''' <summary>
    ''' Items from the MAPIUtils NewMail event wait here until the next tmrTimer tick takes them as
    ''' one batch.
    ''' </summary>
    Private FreshMail As New ArrayList
Private defaultInbox As Outlook.MAPIFolder
Private defaultTopLevel As Outlook.MAPIFolder
    Private WithEvents MyButton As Office.CommandBarButton
    Private WithEvents GoodButton As Office.CommandBarButton
    Private WithEvents SpamButton As Office.CommandBarButton

Private service As New com.aldalix.soap.AldalixService
private started As Boolean = False
    Private filter As String = "Filter Mail"
    Private delete As String = "Delete Spam"
    Private deleteas As String = "Delete as Spam"
    Private good As String = "Mark Good"
    Private why As String = "Why?"
    Private filterTip As String = "Filter your email with Aldalix"
    Private deleteTip As String = "Mark this message as spam, and move it to your 'Deleted Items' folder"
    Private goodTip As String = "Mark this message as good email, and move it to your inbox"
    Private whyTip As String = "Receive an explanation as to why this message was considered spam, good, or questionable"
    Private qhash As Hashtable = New Hashtable
    Private shash As Hashtable = New Hashtable
Private qihash As Hashtable = New Hashtable
Private sihash As Hashtable = New Hashtable
Private jihash As Hashtable = New Hashtable
Private dihash As Hashtable = New Hashtable
Private username As String
Private password As String
    Private eaddress As String
''' <summary>
''' Holds every character code below 32 except 9, 10 and 13, so tab, line feed and carriage return
''' are left out of this set.
''' </summary>
Private illegals() As Char = {ChrW(0), ChrW(1), ChrW(2), ChrW(3), ChrW(4), ChrW(5), ChrW(6), ChrW(7), ChrW(8), ChrW(11), ChrW(12), ChrW(14), ChrW(15), ChrW(16), ChrW(17), ChrW(18), ChrW(19), ChrW(20), ChrW(21), ChrW(22), ChrW(23), ChrW(24), ChrW(25), ChrW(26), ChrW(27), ChrW(28), ChrW(29), ChrW(30), ChrW(31)}
Private pBar1 As New ProgressBar
Private form1 As Form
Private progressLabel As New Windows.Forms.Label
    Private WithEvents cancel As New Button
Private total As Integer
Private currentMessage As Integer
Private threadStop As Boolean = False

Private webServiceUrl As String = "http://soap.mailfilter.example:8080/axis/services/MailFilter?wsdl"
''' <summary>
''' Numeric status codes for replies from the web service; the values are not in sequence, so add
''' new codes by value rather than by position.
''' </summary>
Private WS_SPAM As Integer = 1
Private WS_GOOD As Integer = 2
Private WS_QUESTIONABLE As Integer = 3
Private WS_UNLISTED As Integer = 4
Private WS_VERYFEW As Integer = 14
Private WS_NO_TIME As Integer = 5
Private WS_INVALID_PASSWORD As Integer = 6
Private WS_SERVER_ERROR As Integer = 7
Private WS_SERVER_SUCCESS As Integer = 8
Private WS_DUPLICATE_ENTRY As Integer = 9
Private WS_UNKNOWN_USER As Integer = 10
Private WS_INVALID_PERMISSION As Integer = 11
Private WS_NO_MATCH As Integer = 12
Private WS_UNKNOWN_MESSAGE As Integer = 13
Private WS_NO_HEADERS As Integer = 15
Private WS_DATABASE_ERROR As Integer = 16
Private WS_BAD_INPUT As Integer = 17
Private WS_TIMEOUT As Integer = 100
Private WS_EXCEPTION As Integer = 101
Private movedq As Integer = 0
Private FILLSIZE As Integer = 20
Private motd As String = ""
Private displayMotd As String = "always"
Private debugmode As Boolean = False
Private debugWriter As System.IO.StreamWriter = Nothing
Private userType As String = Nothing
Private applicationData As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\aldalix"
Private applicationDataBackup As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
Private installDir As String = System.Environment.GetEnvironmentVariable("programfiles") & "\Aldalix\Aldalix Outlook Plugin"
Private gogodat As New Hashtable
Private gogodatCurrent As New Hashtable

Private majorUpdate As Object = "There is a major release available for the Aldalix Plugin. Major releases contain significantly enhanced functionality as well as bugfixes.  Please update to the newest version.  For information, see http://www.mailfilter.example"
Private minorUpdate As Object = "There is a minor release available for the Aldalix Plugin. Minor releases some enhanced functionality as well as bugfixes.  Please update to the newest version.  For information, see http://www.mailfilter.example"
Private bugfixUpdate As Object = "There is an bugfix update available for the Aldalix Plugin. Bugfix updates contain minor feature adjustments, as well as bugfixes.  Please update to the newest version.  For information, see http://www.mailfilter.example"
Private topLevelCount As Object = 0

    Private debugOpportunity As Boolean = False
    Private preDebug As String = vbCrLf & "--- PreDebug ---"
    ''' <summary>
    ''' Until debugOpportunity becomes true, lines are only appended to preDebug in memory. After
    ''' that, a line is written only when debugmode is on and debugWriter exists; otherwise it is
    ''' dropped. Each written line is flushed at once.
    ''' </summary>
    Private Sub debug(ByRef str As Object)
        If Not (debugOpportunity) Then
            preDebug = preDebug & vbCrLf & str
        Else
            If debugmode And Not debugWriter Is Nothing Then
                Dim tick As Long = Environment.TickCount
                ' This is the number of milliseconds since the previous written line. For the
                ' first line it counts from when this object was constructed, because lastTick is
                ' set then.
                Dim ts As Long = tick - lastTick
                lastTick = tick
                Dim dt As Date = Date.Now
                debugWriter.WriteLine(dt.ToString & "(" & ts & "): " & str)
                debugWriter.Flush()
            End If
        End If
    End Sub
    Private excludedFolders As New ArrayList
    Private includedFolders As New ArrayList
Private lastTick As Long = Environment.TickCount

''' <summary>
''' Returns the MD5 of the ASCII bytes of str as 32 lowercase hex digits. Each byte is padded to two
''' digits, so byte 10, which Hex gives as "A", becomes "0a". The ByVal parameter is reused as the
''' output buffer.
''' </summary>
Private Function getHash(ByVal str)
Dim md5Obj As New System.Security.Cryptography.MD5CryptoServiceProvider()
Dim bytesToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(str)
Dim myHash() As Byte = md5Obj.ComputeHash(bytesToHash)
Dim x
Dim y As String
Dim HashVal As Byte
str = ""
For x = 0 To myHash.Length - 1
HashVal = myHash(x)
y = Hex(HashVal)
If y.Length = 1 Then
    y = "0" + y
End If
str = str & y
Next
str = str.ToLower
Return str
End Function
    Private showDeletedMessage As Object = 0
Private multiFilter As Boolean = False
    Private newmails As Integer = 0
Private syncInProgress As Object = False
Private syncCount As Integer = 0
''' <summary>
''' Only queues when useTimer is set. Stopping and restarting tmrTimer pushes back the tick for each
''' new arrival, so a burst of mail is filtered as one batch after the last item.
''' </summary>
Public Sub NewMail(ByVal item As Object) Handles utils.NewMail
Try
    If useTimer Then
        debug("utils.newmail AND useTimer = true")
        FreshMail.Add(item)
        tmrTimer.Stop()
        tmrTimer.Start()
    End If
Catch ex As Exception
    MessageBox("Error NM00: " & ex.ToString)
End Try
End Sub
    Private Sub BackgroundThread()
        Do
            Try
            Catch e As Exception
                MessageBox("backgroundthread exception: " & e.ToString)
            End Try
            Threading.Thread.Sleep(500)
        Loop

    End Sub
    ''' <summary>
    ''' Stopping the timer first keeps a second tick from starting another batch while this one is
    ''' being filtered.
    ''' </summary>
    Public Sub HandleTimer(ByVal sender As Object, ByVal e As EventArgs) Handles tmrTimer.Tick
        tmrTimer.Stop()
        Dim myThread As Threading.Thread
        Dim messages As ArrayList
        Dim md5 As String
debug("tick handler")
        If (FreshMail.Count > 0) Then
            ' A copy is taken and the queue cleared before filtering, so mail arriving during the
            ' run goes into the next batch instead of being changed under FilterArray.
            messages = FreshMail.Clone
            FreshMail.Clear()
            total = messages.Count
            pBar1.Maximum = total
            pBar1.Step = 1
            currentMessage = 0
            threadStop = False
            progressHidden = False
            ' The progress thread is started before the service call and filtering, so the form
            ' can show while they run on this thread.
            myThread = New Threading.Thread(AddressOf progress)
            progressThread = myThread
            myThread.Start()
            ' The value from RegisterWithService is passed straight to FilterArray as its first
            ' argument.
            md5 = RegisterWithService()
            FilterArray(md5, messages)
            EndProgress()
form1.Hide()
            WriteMessageData()
        End If
    End Sub
    Private Sub NewMailOld()
debug("newmail")

        ' Counts arrivals so a later check can tell whether new mail came in.
        newmails += 1

        ' it's possible that we get a badly-timed timer tick before we've figured it's a spurious newmail event.
        ' if there's a sync in progress, we can't run the filter anyway, so ignore.  if there's not, just go ahead
        ' and run.
        If syncInProgress = False Then
' Filtering runs only when the message count differs from the total stored by the previous run.
' For example, 12 before and 12 now logs and skips the filter.
Dim previousTotal As Integer = total
Try
total = CountMessages(Nothing)
Catch e As Exception
MessageBox("Error 102n " & e.ToString & vbCrLf & e.StackTrace)
End Try
If total <> previousTotal Then
RunFilter()
Else
debug("newmail, but not filtering -- " & total & " == " & previousTotal)
End If

            newmails = 0
        End If

    End Sub
''' <summary>
''' Does not filter directly. Restarting mailTimer on each event means a run of events gives a
''' single RunFilter call when the timer next ticks. During a synchronization, the events are only
''' counted in newmails, which SyncEnd reads.
''' </summary>
Private Sub NewMail() Handles MyOutlook.NewMail
debug("newmail")

newmails += 1

        ' it's possible that we get a badly-timed timer tick before we've figured it's a spurious newmail event.
        ' if there's a sync in progress, we can't run the filter anyway, so ignore.  if there's not, just go ahead
        ' and run.

        If syncInProgress = False Then
    debug("sync not in progress, resetting timer")
    mailTimer.Stop()
mailTimer.Start()
        End If
End Sub
Private Sub mailTimerHandler(sender As Object, e As EventArgs) Handles mailTimer.Tick
debug("handling timer tick, stopping timer & running filter")
mailTimer.Stop()
' newmails is cleared because this run covers every arrival counted so far.
newmails = 0
RunFilter()
End Sub
Private Sub SyncStart() Handles MySync1.SyncStart, MySync2.SyncStart, MySync3.SyncStart, MySync4.SyncStart, MySync5.SyncStart, MySync6.SyncStart, MySync7.SyncStart, MySync8.SyncStart, MySync9.SyncStart, MySync10.SyncStart
syncInProgress = True
' The count at sync start is the baseline that SyncEnd compares against.
syncCount = CountMessages(Nothing)
debug("syncstart, count = " & syncCount)
End Sub
Private Sub SyncEnd() Handles MySync1.SyncEnd, MySync2.SyncEnd, MySync3.SyncEnd, MySync4.SyncEnd, MySync5.SyncEnd, MySync6.SyncEnd, MySync7.SyncEnd, MySync8.SyncEnd, MySync9.SyncEnd, MySync10.SyncEnd
Dim x As Integer = CountMessages(Nothing)
debug("syncend, count = " & x)
' A positive difference means the sync brought in messages. For example, 40 at start and 43 at end
' gives 3, so the filter runs.
Dim diff As Integer = x - syncCount
syncCount = 0
syncInProgress = False
' The filter is skipped only when no new-mail events came during the sync, Outlook is still
' referenced and the count did not change. A missing MyOutlook always falls through to RunFilter.
If newmails = 0 And Not MyOutlook Is Nothing And diff = 0 Then
Exit Sub
End If
If MyOutlook Is Nothing Then
debug("myoutlook is nothing")
End If
debug("syncend about to run filter -- newmails = " & newmails & ", syncdiff = " & diff)
newmails = 0
' Stopping mailTimer keeps a pending tick from running the filter a second time right after this
' call.
mailTimer.Stop()
RunFilter()
End Sub
Private Sub SyncError(ByVal Code As Integer, ByVal Description As String) Handles MySync1.OnError, MySync2.OnError, MySync3.OnError, MySync4.OnError, MySync5.OnError, MySync6.OnError, MySync7.OnError, MySync8.OnError, MySync9.OnError, MySync10.OnError
debug("SyncError " & Description & ", errorcode: " & Code)
End Sub
Private Sub SyncProgress(ByVal State As Outlook.OlSyncState, ByVal Description As String, ByVal Value As Integer, ByVal Max As Integer) Handles MySync1.Progress, MySync2.Progress, MySync3.Progress, MySync4.Progress, MySync5.Progress, MySync6.Progress, MySync7.Progress, MySync8.Progress, MySync9.Progress, MySync10.Progress

end sub
Private Sub RunFilter()
debug("runfilter")

Try
    ' When halt is set, every call shows the disabled message instead of filtering.
    If halt = False Then
        ' A run needs username to be set; otherwise the call does nothing and shows no message.
        If Not username Is Nothing Then
            Dim myThread As Threading.Thread
            Try
                ' total is a shared field, so this count becomes the total seen by the progress
                ' display and later compared by the count check in NewMailOld.
                total = CountMessages(Nothing)

            Catch e2 As Exception
                MessageBox("Error 102 " & e2.ToString & vbCrLf & e2.StackTrace)
                total = 0
            End Try
            ' The progress thread is started only when there are messages. A count of zero,
            ' which a failed count also leaves, starts nothing.
            If total > 0 Then
                threadStop = False
                progressHidden = False
                myThread = New Threading.Thread(AddressOf progress)
                progressThread = myThread
                myThread.Start()
                ' Called with Nothing, as CountMessages is, so it works on the same starting point
                ' that was just counted.
                CheckMessages(Nothing)
            End If
        End If
    Else
        MessageBox("Sorry, but Aldalix is currently disabled.  Try closing Outlook, waiting a few minutes, then opening Outlook back up.  If this problem continues, you should see a pop-up box (a box just like this one) that tells you what the specific problem is.")
    End If
Catch e As Exception
    MessageBox("error 761: " & vbCrLf & e.ToString & vbCrLf & e.StackTrace)

End Try

End Sub
End Class
