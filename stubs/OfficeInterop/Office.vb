' Stand-in for Office's command bars (Microsoft.Office.Core): an explorer's bars and their buttons.
' A host clicks a button with Execute, which raises its Click event.
Imports Microsoft.Office.Interop.Outlook

Namespace Microsoft.Office.Core

    Public Enum MsoButtonStyle
        msoButtonAutomatic = 0
        msoButtonIcon = 1
        msoButtonCaption = 2
        msoButtonIconAndCaption = 3
    End Enum

    Public Class CommandBars
        Inherits OneBasedList(Of CommandBar)

        Public Sub New(ByVal ParamArray names() As String)
            For Each name As String In names
                list.Add(New CommandBar(name))
            Next
        End Sub

        ''' <summary>By 1-based position or by name.</summary>
        Default Public Overrides ReadOnly Property Item(ByVal index As Object) As CommandBar
            Get
                If TypeOf index Is String Then
                    ' A name that no bar has gives Nothing here, where Office raises an error.
                    Return list.Find(Function(b) b.Name = CStr(index))
                End If
                Return MyBase.Item(index)
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public ReadOnly Property Name() As String
        Public ReadOnly Property Controls() As New CommandBarControls

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class CommandBarControls
        Inherits OneBasedList(Of CommandBarControl)

        ''' <summary>Adds a button (type 1) at the end, or before the 1-based position Before.</summary>
        Public Function Add(Optional ByVal Type As Object = 1, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarControl
            ' Always adds a button whatever Type asks for, and ignores Id, Parameter and
            ' Temporary.
            Dim button As New CommandBarButton(Me)
            If Before Is Nothing Then
                list.Add(button)
            Else
                list.Insert(CInt(Before) - 1, button)
            End If
            Return button
        End Function
    End Class

    Public Class CommandBarControl
        Private ReadOnly owner As CommandBarControls
        Public Property Caption() As String = ""
        Public Property Tag() As String = ""
        Public Property TooltipText() As String = ""
        Public Property OnAction() As String = ""
        Public Property Visible() As Boolean
        Public Property BeginGroup() As Boolean

        Friend Sub New(ByVal owner As CommandBarControls)
            Me.owner = owner
        End Sub

        Public Sub Delete(Optional ByVal Temporary As Object = Nothing)
            owner.list.Remove(Me)
        End Sub
    End Class

    Public Delegate Sub _CommandBarButtonEvents_ClickEventHandler(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

    Public Class CommandBarButton
        Inherits CommandBarControl

        Public Property Style() As MsoButtonStyle
        Public Property FaceId() As Integer
        ''' <summary>The picture PasteFace took from the clipboard.</summary>
        Public Property Picture() As System.Drawing.Image

        Public Event Click As _CommandBarButtonEvents_ClickEventHandler

        Friend Sub New(ByVal owner As CommandBarControls)
            MyBase.New(owner)
        End Sub

        ''' <summary>Puts the clipboard's picture on the button; fails when the clipboard holds none.</summary>
        Public Sub PasteFace()
            Dim image As System.Drawing.Image = System.Windows.Forms.Clipboard.GetImage()
            If image Is Nothing Then
                Throw New System.Runtime.InteropServices.COMException("The clipboard holds no picture.")
            End If
            Picture = image
        End Sub

        ''' <summary>What a user's click does: raises Click.</summary>
        Public Sub Execute()
            ' Raises Click and nothing more, unlike Office, which also performs the control's
            ' action: OnAction is never run, and whatever a handler sets CancelDefault to is
            ' ignored.
            Dim cancelDefault As Boolean = False
            RaiseEvent Click(Me, cancelDefault)
        End Sub
    End Class

End Namespace
