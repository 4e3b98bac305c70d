' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook), working over a mailbox
' folder on disk: <mailbox>/<store>/<folder>/.../*.eml. The first store's Inbox is the default
' inbox. A message's header block (up to the first blank line) is its transport headers, the rest
' its body; a "Status:" header holding R marks it read. EntryID is the path; Move and Delete move
' the file. A host builds an Application over a mailbox, sets the explorer's Selection, delivers
' mail (Deliver, or a SyncObject's Start for Send/Receive) and clicks command bar buttons.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>A collection read by 1-based position, as Office's collections are.</summary>
    Public Class OneBasedList(Of T)
        Friend ReadOnly list As New List(Of T)

        Public ReadOnly Property Count() As Integer
            Get
                Return list.Count
            End Get
        End Property

        ''' <summary>
        ''' An index outside 1 to Count throws ArgumentOutOfRangeException from List here, where
        ''' Office's collections raise a COM error.
        ''' </summary>
        Default Public Overridable ReadOnly Property Item(ByVal index As Object) As T
            Get
                Return list(CInt(index) - 1)
            End Get
        End Property
    End Class

    Public Enum OlDefaultFolders
        olFolderInbox = 6
    End Enum

    Public Enum OlSyncState
        olSyncStopped = 0
        olSyncStarted = 1
    End Enum

    Public Delegate Sub ApplicationEvents_11_NewMailEventHandler()

    Public Class Application
        ''' <summary>The running host's profile, which Redemption's objects read.</summary>
        Friend Shared Current As Application
        Friend Shared Event Delivered(ByVal item As MailItem)
        Friend ReadOnly UserAddress As String
        Friend ReadOnly UserType As String
        Private ReadOnly explorer As New Explorer
        Private newMailHandlers As ApplicationEvents_11_NewMailEventHandler

        Public ReadOnly Property Session() As [NameSpace]
        ''' <summary>When set, hooking NewMail fails as it does when Outlook refuses an add-in its events.</summary>
        Public Property RefuseEvents() As Boolean

        Public Sub New(ByVal mailbox As String, ByVal address As String, Optional ByVal type As String = "SMTP")
            Session = New [NameSpace](Me, Path.GetFullPath(mailbox))
            UserAddress = address
            UserType = type
            Current = Me
        End Sub

        Public Function ActiveExplorer() As Explorer
            Return explorer
        End Function

        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            ' Any type string returns the session here, where Outlook accepts only "MAPI".
            Return Session
        End Function

        Public Custom Event NewMail As ApplicationEvents_11_NewMailEventHandler
            AddHandler(ByVal value As ApplicationEvents_11_NewMailEventHandler)
                If RefuseEvents Then
                    Throw New COMException("Cannot connect to the event source.", &H80040200)
                End If
                newMailHandlers = CType([Delegate].Combine(newMailHandlers, value), ApplicationEvents_11_NewMailEventHandler)
            End AddHandler
            RemoveHandler(ByVal value As ApplicationEvents_11_NewMailEventHandler)
                newMailHandlers = CType([Delegate].Remove(newMailHandlers, value), ApplicationEvents_11_NewMailEventHandler)
            End RemoveHandler
            RaiseEvent()
                If newMailHandlers IsNot Nothing Then newMailHandlers.Invoke()
            End RaiseEvent
        End Event

        ''' <summary>Copies an .eml file into the default inbox and raises NewMail.</summary>
        Public Function Deliver(ByVal file As String) As MailItem
            Dim item As MailItem = Receive(file)
            RaiseEvent NewMail()
            RaiseEvent Delivered(item)
            Return item
        End Function

        Friend Function Receive(ByVal file As String) As MailItem
            Dim inbox As MAPIFolder = Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
            Dim target As String = MailItem.FreePath(inbox.EntryID, Path.GetFileName(file))
            IO.File.Copy(file, target)
            Return New MailItem(target, inbox)
        End Function
    End Class

    Public Class [NameSpace]
        Private ReadOnly app As Application
        Private ReadOnly root As String

        Public ReadOnly Property SyncObjects() As SyncObjects

        Friend Sub New(ByVal app As Application, ByVal root As String)
            Me.app = app
            Me.root = root
            SyncObjects = New SyncObjects(New SyncObject(app))
        End Sub

        ''' <summary>The stores: one folder each below the mailbox folder.</summary>
        Public ReadOnly Property Folders() As Folders
            Get
                Return New Folders(Me, root)
            End Get
        End Property

        Public ReadOnly Property CurrentUser() As Recipient
            Get
                Return New Recipient(New AddressEntry(app.UserAddress))
            End Get
        End Property

        Public Function GetDefaultFolder(ByVal folderType As OlDefaultFolders) As MAPIFolder
            ' folderType is ignored, unlike Outlook, which returns the default folder of the kind
            ' asked for: this always looks for a folder named Inbox in the first store in ordinal
            ' name order, and throws when there is none.
            Return Folders.Item(1).Folders.Item("Inbox")
        End Function
    End Class

    Public Class Recipient
        Public ReadOnly Property AddressEntry() As AddressEntry

        Friend Sub New(ByVal entry As AddressEntry)
            AddressEntry = entry
        End Sub
    End Class

    Public Class AddressEntry
        Public ReadOnly Property Address() As String

        Friend Sub New(ByVal address As String)
            Me.Address = address
        End Sub
    End Class

    Public Class Folders
        Private ReadOnly parent As Object
        Private ReadOnly dir As String

        Friend Sub New(ByVal parent As Object, ByVal dir As String)
            Me.parent = parent
            Me.dir = dir
        End Sub

        Private Function Names() As String()
            Dim list() As String = Directory.GetDirectories(dir)
            Array.Sort(list, StringComparer.Ordinal)
            Return list
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return Names().Length
            End Get
        End Property

        ''' <summary>By 1-based position or by name.</summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As MAPIFolder
            Get
                If TypeOf index Is String Then
                    If Not Directory.Exists(Path.Combine(dir, CStr(index))) Then
                        Throw New COMException("The folder " & CStr(index) & " does not exist.")
                    End If
                    Return New MAPIFolder(parent, Path.Combine(dir, CStr(index)))
                End If
                Return New MAPIFolder(parent, Names()(CInt(index) - 1))
            End Get
        End Property

        Public Function Add(ByVal name As String, Optional ByVal type As Object = Nothing) As MAPIFolder
            ' A folder that already exists is returned as it is, where Outlook raises an error for
            ' a name in use; Delete relies on this to reuse Deleted Items.
            Directory.CreateDirectory(Path.Combine(dir, name))
            Return Item(name)
        End Function
    End Class

    Public Class MAPIFolder
        ''' <summary>The containing folder, or the NameSpace for a store's top folder.</summary>
        Public ReadOnly Property Parent() As Object
        Public ReadOnly Property EntryID() As String

        Friend Sub New(ByVal parent As Object, ByVal dir As String)
            Me.Parent = parent
            EntryID = dir
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return Path.GetFileName(EntryID)
            End Get
        End Property

        Public ReadOnly Property Folders() As Folders
            Get
                Return New Folders(Me, EntryID)
            End Get
        End Property

        Public ReadOnly Property Items() As Items
            Get
                Return New Items(Me)
            End Get
        End Property

        Public ReadOnly Property UnReadItemCount() As Integer
            Get
                Dim count As Integer = 0
                For Each item As Object In Items.list
                    If TypeOf item Is MailItem AndAlso CType(item, MailItem).UnRead Then count += 1
                Next
                Return count
            End Get
        End Property
    End Class

    ''' <summary>A folder's items as they were when it was read: .eml files are mail, .txt files notes.</summary>
    Public Class Items
        Inherits OneBasedList(Of Object)

        Friend Sub New(ByVal folder As MAPIFolder)
            Dim files() As String = Directory.GetFiles(folder.EntryID)
            Array.Sort(files, StringComparer.Ordinal)
            For Each file As String In files
                If file.EndsWith(".eml") Then
                    list.Add(New MailItem(file, folder))
                ElseIf file.EndsWith(".txt") Then
                    list.Add(New NoteItemClass(file))
                End If
            Next
        End Sub
    End Class

    Public Class MailItem
        Public Property Parent() As MAPIFolder
        Public Property EntryID() As String
        ''' <summary>The header block with CRLF line ends, or Nothing when the file starts with a blank line.</summary>
        Friend ReadOnly Headers As String
        ''' <summary>
        ''' Subject, Body, HTMLBody and UnRead can only be read here, filled once from the file,
        ''' where Outlook lets code set them.
        ''' </summary>
        Public ReadOnly Property Subject() As String = ""
        Public ReadOnly Property Body() As String = ""
        Public ReadOnly Property HTMLBody() As String = ""
        Public ReadOnly Property UnRead() As Boolean = True

        Friend Sub New(ByVal file As String, ByVal folder As MAPIFolder)
            EntryID = file
            Parent = folder
            Dim lines() As String = IO.File.ReadAllText(file).Replace(vbCrLf, vbLf).Split(CChar(vbLf))
            Dim blank As Integer = Array.IndexOf(lines, "")
            If blank = -1 Then blank = lines.Length
            Dim rest As String = String.Join(vbCrLf, lines, Math.Min(blank + 1, lines.Length), lines.Length - Math.Min(blank + 1, lines.Length))
            Dim html As Boolean = False
            For i As Integer = 0 To blank - 1
                Dim line As String = lines(i).ToLower
                If line.StartsWith("subject:") Then Subject = lines(i).Substring(8).Trim
                If line.StartsWith("content-type:") AndAlso line.Contains("text/html") Then html = True
                If line.StartsWith("status:") AndAlso line.Substring(7).Contains("r") Then UnRead = False
            Next
            If blank > 0 Then Headers = String.Join(vbCrLf, lines, 0, blank) & vbCrLf
            If html Then HTMLBody = rest Else Body = rest
        End Sub

        ''' <summary>A path for name in dir that no file holds yet.</summary>
        Friend Shared Function FreePath(ByVal dir As String, ByVal name As String) As String
            Dim target As String = Path.Combine(dir, name)
            Dim n As Integer = 1
            While IO.File.Exists(target)
                n += 1
                target = Path.Combine(dir, Path.GetFileNameWithoutExtension(name) & "-" & n & Path.GetExtension(name))
            End While
            Return target
        End Function

        Public Function Move(ByVal DestFldr As MAPIFolder) As Object
            Dim target As String = FreePath(DestFldr.EntryID, Path.GetFileName(EntryID))
            IO.File.Move(EntryID, target)
            EntryID = target
            Parent = DestFldr
            Return Me
        End Function

        ''' <summary>Moves the message to its store's Deleted Items, or removes it when it is there already.</summary>
        Public Sub Delete()
            Dim store As MAPIFolder = Parent
            While TypeOf store.Parent Is MAPIFolder
                store = CType(store.Parent, MAPIFolder)
            End While
            If Parent.Name = "Deleted Items" AndAlso Path.GetDirectoryName(Parent.EntryID) = store.EntryID Then
                IO.File.Delete(EntryID)
            Else
                Move(store.Folders.Add("Deleted Items"))
            End If
        End Sub
    End Class

    Public Interface AppointmentItem : End Interface
    Public Interface ContactItem : End Interface
    Public Interface DistListItem : End Interface
    Public Interface DocumentItem : End Interface
    Public Interface JournalItem : End Interface
    Public Interface MeetingItem : End Interface
    Public Interface NoteItem : End Interface
    Public Interface PostItem : End Interface
    Public Interface RemoteItem : End Interface
    Public Interface ReportItem : End Interface
    Public Interface TaskItem : End Interface
    Public Interface TaskRequestAcceptItem : End Interface
    Public Interface TaskRequestDeclineItem : End Interface
    Public Interface TaskRequestItem : End Interface
    Public Interface TaskRequestUpdateItem : End Interface

    ''' <summary>A note: a .txt file in a folder.</summary>
    Public Class NoteItemClass
        Implements NoteItem
        Public ReadOnly Property EntryID() As String

        Friend Sub New(ByVal file As String)
            EntryID = file
        End Sub
    End Class

    Public Class Selection
        Inherits OneBasedList(Of Object)

        Public Sub New(ByVal ParamArray items() As Object)
            list.AddRange(items)
        End Sub
    End Class

    Public Class Explorer
        ''' <summary>
        ''' Settable so a host can choose what is selected; Outlook's Explorer.Selection is
        ''' read-only.
        ''' </summary>
        Public Property Selection() As New Selection
        Public ReadOnly Property CommandBars() As New Microsoft.Office.Core.CommandBars("Menu Bar", "Standard")
    End Class

    Public Class SyncObjects
        Inherits OneBasedList(Of SyncObject)

        Friend Sub New(ByVal ParamArray items() As SyncObject)
            list.AddRange(items)
        End Sub
    End Class

    Public Delegate Sub SyncObjectEvents_SyncStartEventHandler()
    Public Delegate Sub SyncObjectEvents_SyncEndEventHandler()
    Public Delegate Sub SyncObjectEvents_OnErrorEventHandler(ByVal Code As Integer, ByVal Description As String)
    Public Delegate Sub SyncObjectEvents_ProgressEventHandler(ByVal State As OlSyncState, ByVal Description As String, ByVal Value As Integer, ByVal Max As Integer)

    ''' <summary>Send/Receive: Start receives the files waiting in Incoming into the default inbox.</summary>
    Public Class SyncObject
        Private ReadOnly app As Application
        Public ReadOnly Property Incoming() As New List(Of String)

        Public Event SyncStart As SyncObjectEvents_SyncStartEventHandler
        Public Event Progress As SyncObjectEvents_ProgressEventHandler
        Public Event OnError As SyncObjectEvents_OnErrorEventHandler
        Public Event SyncEnd As SyncObjectEvents_SyncEndEventHandler

        Friend Sub New(ByVal app As Application)
            Me.app = app
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return "All Accounts"
            End Get
        End Property

        Public Sub Start()
            ' Runs the whole Send/Receive before returning, raising SyncStart through SyncEnd on
            ' the calling thread, where Outlook's Start returns at once and raises the events
            ' later.
            RaiseEvent SyncStart()
            Dim count As Integer = Incoming.Count
            Try
                For Each file As String In Incoming
                    app.Receive(file)
                Next
                RaiseEvent Progress(OlSyncState.olSyncStarted, "Received " & count & " message(s)", count, count)
            Catch e As IOException
                RaiseEvent OnError(1, e.Message)
            End Try
            Incoming.Clear()
            RaiseEvent SyncEnd()
        End Sub
    End Class

End Namespace
