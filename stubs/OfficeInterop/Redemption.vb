' Stand-in for the Redemption library: safe access to a message's MAPI fields and to the current
' user of the running host's profile (Outlook.Application.Current), and MAPIUtils' NewMail event,
' raised for each message the host delivers.
Imports Microsoft.Office.Interop.Outlook

Namespace Redemption

    Public Interface MessageItem
        ReadOnly Property Fields(ByVal PropTag As Object) As Object
        ReadOnly Property Body() As String
        ReadOnly Property HTMLBody() As String
    End Interface

    Public Class SafeMailItem
        Implements MessageItem

        Private Const PR_TRANSPORT_MESSAGE_HEADERS As Integer = &H7D001E

        ''' <summary>The Outlook message this object reads.</summary>
        Public Property Item() As Object

        ''' <summary>Only the transport headers are held; any other property is missing (Nothing).</summary>
        Public ReadOnly Property Fields(ByVal PropTag As Object) As Object Implements MessageItem.Fields
            Get
                If CInt(PropTag) = PR_TRANSPORT_MESSAGE_HEADERS Then
                    Return CType(Item, MailItem).Headers
                End If
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Body() As String Implements MessageItem.Body
            Get
                Return CType(Item, MailItem).Body
            End Get
        End Property

        Public ReadOnly Property HTMLBody() As String Implements MessageItem.HTMLBody
            Get
                Return CType(Item, MailItem).HTMLBody
            End Get
        End Property
    End Class

    Public Class SafeMailItemClass
        Inherits SafeMailItem
    End Class

    Public Class SafeCurrentUser
        Private Const PR_SMTP_ADDRESS_A As Integer = &H39FE001E
        Private Const PR_SMTP_ADDRESS_W As Integer = &H39FE001F

        Public ReadOnly Property Address() As String
            Get
                Return Application.Current.UserAddress
            End Get
        End Property

        ''' <summary>"SMTP" or "EX", as the host's profile says.</summary>
        Public ReadOnly Property Type() As String
            Get
                Return Application.Current.UserType
            End Get
        End Property

        ''' <summary>The SMTP address tags give the address; any other property is missing.</summary>
        Public ReadOnly Property Fields(ByVal PropTag As Object) As Object
            Get
                If CInt(PropTag) = PR_SMTP_ADDRESS_A Or CInt(PropTag) = PR_SMTP_ADDRESS_W Then
                    Return Address
                End If
                Return Nothing
            End Get
        End Property

        Public Sub Cleanup()
        End Sub
    End Class

    Public Delegate Sub IMAPIUtilsEvents_NewMailEventHandler(ByVal Item As Object)

    Public Class MAPIUtils
        Public Event NewMail As IMAPIUtilsEvents_NewMailEventHandler

        Public Sub New()
            AddHandler Application.Delivered, AddressOf OnDelivered
        End Sub

        Private Sub OnDelivered(ByVal item As MailItem)
            RaiseEvent NewMail(item)
        End Sub
    End Class

End Namespace
