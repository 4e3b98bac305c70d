' Plays Outlook's part for one test: a mailbox in a temporary folder, the add-in's application-data
' and install folders there too, the filter server stand-in on a free loopback port, and a watcher
' that closes the add-in's message boxes and keeps their texts.
Imports System.IO
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A test calls Start before it touches App, AddIn, Button or Click, and disposes the host to stop
''' the server and delete Root. Shutdown is needed only where a test restarts the add-in or reads
''' what it writes at shutdown.
''' </summary>
Public Class TestHost
    Implements IDisposable

    ''' <summary>
    ''' A new GUID per host gives every test its own folder tree under the temporary path.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "aldalix-test-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Mailbox As String = Path.Combine(Root, "mailbox")
    ''' <summary>
    ''' This path matches XDG_DATA_HOME, which New sets to Root/data.
    ''' </summary>
    Public ReadOnly AppData As String = Path.Combine(Root, "data", "aldalix")
    ''' <summary>
    ''' The watcher thread adds to this list under a lock on the list itself.
    ''' </summary>
    Public ReadOnly Boxes As New List(Of String)
    Public Server As FilterServer
    Public Port As Integer
    Public App As Outlook.Application
    Public AddIn As Extensibility.IDTExtensibility2
    ''' <summary>
    ''' Dispose clears this flag to end the CloseBoxes loop.
    ''' </summary>
    Private watching As Boolean = True
    ''' <summary>
    ''' An empty array is passed as the custom argument to every IDTExtensibility2 call.
    ''' </summary>
    Private custom As Array = New Object() {}

    ''' <summary>The server's settings unless a test gives its own: the add-in's version, no message of the day.</summary>
    Public Const ServerIni As String = "version=1.1.16" & vbLf & "major=Major release." & vbLf & "minor=Minor release." & vbLf & "bugfix=Bugfix release." & vbLf & "motd=" & vbLf & "displaymotd=always"

    ''' <summary>Stores and folders to make, as "store/folder/...", and the settings of the server.</summary>
    Public Sub New(Optional ByVal serverIni As String = Nothing, Optional ByVal folders() As String = Nothing)
        For Each folder As String In If(folders, {"Personal Folders/Inbox", "Personal Folders/Junk E-Mail", "Work Mail/Inbox"})
            Directory.CreateDirectory(Path.Combine(Mailbox, folder))
        Next
        Dim serverDir As String = Path.Combine(Root, "server")
        Directory.CreateDirectory(serverDir)
        File.WriteAllText(Path.Combine(serverDir, "server.ini"), If(serverIni, TestHost.ServerIni))
        ' spamwords.txt is copied from the test output folder into the server's folder.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "spamwords.txt"), Path.Combine(serverDir, "spamwords.txt"))
        Server = New FilterServer(serverDir)
        Port = FreePort()
        Server.Start(Port)
        Dim install As String = Path.Combine(Root, "programs", "Aldalix", "Aldalix Outlook Plugin")
        Directory.CreateDirectory(install)
        Dim shippedIni As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Aldalix", "Aldalix Outlook Plugin", "gogo.ini"))
        ' The shipped gogo.ini has ":8080/" replaced with this host's port, so the add-in's
        ' default url reaches this test's server.
        File.WriteAllText(Path.Combine(install, "gogo.ini"), shippedIni.Replace(":8080/", ":" & Port & "/"))
        ' These variables apply to the whole process, so the add-in finds its install and data
        ' folders under Root. That is why test parallelization is disabled for the assembly.
        Environment.SetEnvironmentVariable("programfiles", Path.Combine(Root, "programs"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "data"))
        Dim watcher As New Threading.Thread(AddressOf CloseBoxes) With {.IsBackground = True}
        watcher.Start()
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system choose a free loopback port. The listener is stopped once the
        ' port has been read, so the server can bind it.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    Private Sub CloseBoxes()
        While watching
            Dim forms As New List(Of Form)
            Try
                ' OpenForms may change while this thread reads it. An InvalidOperationException
                ' skips the pass, and the list is read again 30 ms later.
                forms.AddRange(Application.OpenForms.Cast(Of Form))
            Catch e As InvalidOperationException
            End Try
            For Each form As Form In forms
                ' Only forms with a non-public msgbox_text field count as message boxes.
                Dim text As Reflection.FieldInfo = form.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                If text IsNot Nothing AndAlso form.Visible AndAlso form.Tag Is Nothing Then
                    ' The Tag marks a box already handled, so its text is recorded and its Close
                    ' queued only once across passes.
                    form.Tag = "closing"
                    SyncLock Boxes
                        Boxes.Add(CStr(text.GetValue(form)))
                    End SyncLock
                    ' Close is queued with BeginInvoke so it runs on the form's own thread.
                    form.BeginInvoke(New MethodInvoker(AddressOf form.Close))
                End If
            Next
            Threading.Thread.Sleep(30)
        End While
    End Sub

    ''' <summary>Writes a message into store/folder under name, its Message-ID made from name.</summary>
    Public Function Mail(ByVal folder As String, ByVal name As String, ByVal from As String, ByVal subject As String, ByVal body As String) As String
        Dim file As String = Path.Combine(Mailbox, folder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, "From: " & from & vbCrLf & "Subject: " & subject & vbCrLf & "Message-ID: <" & name & "@test.example>" & vbCrLf & vbCrLf & body & vbCrLf)
        Return file
    End Function

    ''' <summary>The add-in's gogo.ini in the application-data folder: url= this test's server, then lines.</summary>
    Public Sub WriteIni(ByVal ParamArray lines() As String)
        Directory.CreateDirectory(AppData)
        ' The url line always comes first, followed by the test's own lines.
        File.WriteAllLines(Path.Combine(AppData, "gogo.ini"), {"url=http://127.0.0.1:" & Port & "/axis/services/FilterService"}.Concat(lines))
    End Sub

    Public Sub AddUserInfo(ByVal ParamArray lines() As String)
        ' The application-data folder must already exist, since only WriteUserInfo creates it.
        File.AppendAllLines(Path.Combine(AppData, "userinfo.txt"), lines)
    End Sub

    Public Sub WriteUserInfo(ByVal ParamArray lines() As String)
        Directory.CreateDirectory(AppData)
        File.WriteAllLines(Path.Combine(AppData, "userinfo.txt"), lines)
    End Sub

    Public Sub Start(Optional ByVal address As String = "user@example.com", Optional ByVal refuseEvents As Boolean = False, Optional ByVal type As String = "SMTP")
        App = New Outlook.Application(Mailbox, address, type)
        App.RefuseEvents = refuseEvents
        ' The add-in is created by ProgID, then connected and told that startup is complete, in
        ' the order a host calls them at startup.
        AddIn = CreateObject("MyAddin1.Connect")
        AddIn.OnConnection(App, Extensibility.ext_ConnectMode.ext_cm_Startup, AddIn, custom)
        AddIn.OnStartupComplete(custom)
    End Sub

    Public Sub Shutdown()
        ' OnBeginShutdown runs before OnDisconnection, in host-shutdown order.
        AddIn.OnBeginShutdown(custom)
        AddIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
    End Sub

    Public Function Button(ByVal caption As String) As Microsoft.Office.Core.CommandBarButton
        Dim bar As Microsoft.Office.Core.CommandBar = App.ActiveExplorer.CommandBars("Standard")
        ' The command bar's Controls collection is 1-based.
        For i As Integer = 1 To bar.Controls.Count
            If bar.Controls(i).Caption = caption Then Return bar.Controls(i)
        Next
        Return Nothing
    End Function

    Public Sub Click(ByVal caption As String)
        Button(caption).Execute()
        ' After Execute, the message loop runs briefly so timers and closing message boxes get
        ' processed.
        Pump(0.3)
    End Sub

    ''' <summary>Selects the items at these paths (store/folder/.../file) below the mailbox.</summary>
    Public Sub SelectItems(ByVal ParamArray paths() As String)
        Dim items As New List(Of Object)
        For Each relative As String In paths
            ' The first part names the store, the middle parts name subfolders, and the last part
            ' is matched against the file name of each item's EntryID. For example, "Personal
            ' Folders/Inbox/b.eml" yields the store, Inbox, then b.eml.
            Dim parts() As String = relative.Split("/"c)
            Dim folder As Outlook.MAPIFolder = App.Session.Folders(parts(0))
            For i As Integer = 1 To parts.Length - 2
                folder = folder.Folders(parts(i))
            Next
            For i As Integer = 1 To folder.Items.Count
                If Path.GetFileName(folder.Items(i).EntryID) = parts.Last Then items.Add(folder.Items(i))
            Next
        Next
        App.ActiveExplorer.Selection = New Outlook.Selection(items.ToArray())
    End Sub

    ''' <summary>Runs the message loop (the add-in's timers) for this long, or until done says so.</summary>
    Public Sub Pump(ByVal seconds As Double, Optional ByVal done As Func(Of Boolean) = Nothing)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        ' done is checked before every pass, so the loop can end well before the time runs out.
        While Date.Now < until AndAlso (done Is Nothing OrElse Not done())
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Whether a window (the progress dialog, a message box) is still up, after waiting a while for it to close.</summary>
    Public Function WindowsLeft() As Boolean
        ' The loop waits up to ten seconds for every visible form to close, then checks once more.
        Pump(10, Function() Not Application.OpenForms.Cast(Of Form).Any(Function(f) f.Visible))
        Return Application.OpenForms.Cast(Of Form).Any(Function(f) f.Visible)
    End Function

    Public Function Files(ByVal folder As String) As String()
        Dim dir As String = Path.Combine(Mailbox, folder)
        If Not Directory.Exists(dir) Then Return New String() {}
        ' A missing folder yields an empty array; names are sorted so assertions can compare
        ' ordered arrays.
        Return Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    Public Function BoxTexts() As String
        SyncLock Boxes
            ' Texts are separated by a line containing only "---".
            Return String.Join(vbLf & "---" & vbLf, Boxes)
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A short pump comes before the watcher stops, so late message boxes are still closed and
        ' recorded.
        Pump(0.2)
        watching = False
        Server.Stop()
        ' The current directory moves out of Root before deleting it. An IOException simply leaves
        ' the folder behind.
        Environment.CurrentDirectory = Path.GetTempPath()
        Try
            Directory.Delete(Root, True)
        Catch e As IOException
        End Try
    End Sub
End Class
