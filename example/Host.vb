' Example host: plays Outlook's part for the add-in, over a mailbox folder (see README).
'   ExampleHost.exe <mailbox> <address> [--type=EX] [--noevents] [action ...]
' Actions, in order:
'   select:<store/folder/file.eml>,...   the explorer's selection (empty: nothing selected)
'   click:<caption>                      clicks a button of the Standard command bar
'   deliver:<file.eml>                   new mail into the default inbox (NewMail)
'   sendreceive:<file.eml>,...           Send/Receive bringing these files (none: brings nothing)
'   wait:<seconds>                       lets the add-in's timers run
Imports System.IO
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Connects the add-in to an Outlook.Application built over a mailbox folder, runs the command-line
''' actions against that one object, then shuts the add-in down. The first two arguments are the
''' mailbox and address, and options may appear anywhere after them. The add-in gets OnConnection
''' and then OnStartupComplete before any action, and OnBeginShutdown and then OnDisconnection after
''' the last one. Selections are resolved by FindItem, which walks the session's folders.
''' </summary>
Module Host

    <STAThread>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: ExampleHost.exe <mailbox> <address> [--type=EX] [--noevents] [action ...]")
            ' Exit code 2 means a usage error. Otherwise the result is 0, even when an action is
            ' unknown, because that only logs.
            Return 2
        End If
        Dim here As String = Environment.CurrentDirectory
        Dim userType As String = "SMTP"
        Dim actions As New List(Of String)
        ' Every argument that is not an option becomes an action, kept in order. For example,
        ' "--type=EX" sets userType to "EX".
        For Each arg As String In args.Skip(2)
            If arg.StartsWith("--type=") Then
                userType = arg.Substring(7)
            ElseIf arg <> "--noevents" Then
                actions.Add(arg)
            End If
        Next
        Dim app As New Outlook.Application(Path.Combine(here, args(0)), args(1), userType)
        app.RefuseEvents = args.Contains("--noevents")

        Dim addIn As Extensibility.IDTExtensibility2 = CreateObject("MyAddin1.Connect")
        Dim custom As Array = New Object() {}
        addIn.OnConnection(app, Extensibility.ext_ConnectMode.ext_cm_Startup, addIn, custom)
        addIn.OnStartupComplete(custom)

        For Each action As String In actions
            Dim verb As String = action.Split(":"c)(0)
            ' For example, "select:S/Inbox/a.eml,,b" gives the verb "select" and values
            ' {"S/Inbox/a.eml","b"}. A bare "select" gives no values, so the selection is empty.
            Dim values() As String = action.Substring(verb.Length).TrimStart(":"c).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Console.WriteLine("host: " & action)
            Select Case verb
                Case "select"
                    app.ActiveExplorer.Selection = New Outlook.Selection(values.Select(Function(v) FindItem(app, v)).ToArray())
                Case "click"
                    Dim bar As Microsoft.Office.Core.CommandBar = app.ActiveExplorer.CommandBars("Standard")
                    For i As Integer = 1 To bar.Controls.Count
                        ' Only the first control whose caption matches is executed, and no match
                        ' does nothing.
                        If bar.Controls(i).Caption = values(0) Then
                            CType(bar.Controls(i), Microsoft.Office.Core.CommandBarButton).Execute()
                            Exit For
                        End If
                    Next
                Case "deliver"
                    app.Deliver(Path.Combine(here, values(0)))
                Case "sendreceive"
                    Dim sync As Outlook.SyncObject = app.Session.SyncObjects(1)
                    sync.Incoming.AddRange(values.Select(Function(v) Path.Combine(here, v)))
                    sync.Start()
                Case "wait"
                    Dim until As Date = Date.Now.AddSeconds(CDbl(values(0)))
                    ' DoEvents pumps this STA thread's messages, so the add-in's timers can fire
                    ' while the host waits.
                    While Date.Now < until
                        System.Windows.Forms.Application.DoEvents()
                        Threading.Thread.Sleep(20)
                    End While
                Case Else
                    Console.Error.WriteLine("host: unknown action " & action)
            End Select
        Next

        addIn.OnBeginShutdown(custom)
        addIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
        Return 0
    End Function

    ''' <summary>The item at store/folder/.../file below the mailbox, found through the object model.</summary>
    Private Function FindItem(ByVal app As Outlook.Application, ByVal relative As String) As Object
        Dim parts() As String = relative.Split("/"c)
        Dim folder As Outlook.MAPIFolder = app.Session.Folders(parts(0))
        ' For example, "S/Inbox/Sub/a.eml" has four parts, so the loop descends into Inbox and
        ' then Sub. With only two parts, the search stays in the store folder.
        For i As Integer = 1 To parts.Length - 2
            folder = folder.Folders(parts(i))
        Next
        Dim items As Outlook.Items = folder.Items
        For i As Integer = 1 To items.Count
            ' The first item whose EntryID file name equals the last part wins. If none matches,
            ' FileNotFoundException is thrown.
            If Path.GetFileName(items(i).EntryID) = parts(parts.Length - 1) Then
                Return items(i)
            End If
        Next
        Throw New FileNotFoundException("no item " & relative)
    End Function

End Module
