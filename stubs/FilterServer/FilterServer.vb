' Stand-in for the SOAP spam-filter server the add-in's proxy (AldalixService) calls. It listens on
' 127.0.0.1 and answers the SOAP RPC operations the add-in uses, with the add-in's status codes
' (8 success, 9 duplicate, 5 stale hash, 10 unknown user, 13 unknown message, 17 bad input;
' verdicts 1 spam, 2 good, 3 questionable, 4 unlisted). Users, their good and spam senders and the
' decisions it made are kept in memory. Its spam words (spamwords.txt) and its settings (server.ini:
' version, update texts, message of the day and its display mode) are plain files beside it.
'   FilterServer.exe <port> [data folder]
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

''' <summary>
''' Answers each HTTP request on one background thread: Listen parses the SOAP envelope, Answer
''' takes the body's first element as the operation and resolves its arguments through Value
''' (following href links to sibling elements of the body), Invoke runs it while the users table is
''' locked, and Encode wraps the result in a typed response; any exception there becomes a 500 fault
''' instead. A user must be created and then call getTime before any checked call, because Check
''' compares the hash with the stored password hash plus that latest time and gives 5 until a time
''' is set. The batch calls report a failed check or a length mismatch only in the first slot of
''' their result array. Feedback moves a decided message's sender between the user's good and spam
''' sets, and later decisions consult those sets before the word list.
''' </summary>
Public Class FilterServer
    Private Const SoapEnv As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const ResponseNamespace As String = "http://soap.filter.example:8080/axis/services/FilterService"

    Private Class User
        Public PassHash As String
        Public Time As Long?
        Public ReadOnly Good As New HashSet(Of String)
        Public ReadOnly Spam As New HashSet(Of String)
        ''' <summary>Per message id: its sender, verdict and the reason for it.</summary>
        Public ReadOnly Decisions As New Dictionary(Of String, String())
    End Class

    Private ReadOnly users As New Dictionary(Of String, User)
    Private ReadOnly settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly spamWords As New List(Of String)
    Private ReadOnly listener As New HttpListener

    Public Sub New(ByVal dataDir As String)
        For Each line As String In File.ReadAllLines(Path.Combine(dataDir, "server.ini"))
            Dim eq As Integer = line.IndexOf("="c)
            If eq > 0 Then settings(line.Substring(0, eq).Trim) = line.Substring(eq + 1).Trim
        Next
        For Each word As String In File.ReadAllLines(Path.Combine(dataDir, "spamwords.txt"))
            If word.Trim <> "" Then spamWords.Add(word.Trim.ToLower)
        Next
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Dim dataDir As String = If(args.Length > 1, args(1), AppDomain.CurrentDomain.BaseDirectory)
        Dim server As New FilterServer(dataDir)
        server.Start(CInt(args(0)))
        Console.WriteLine("filter server listening on http://127.0.0.1:" & args(0) & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start(ByVal port As Integer)
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim worker As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Listen()
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch e As Exception
                Exit While
            End Try
            Dim status As Integer = 200
            Dim reply As String
            Try
                Dim request As New XmlDocument
                request.Load(context.Request.InputStream)
                SyncLock users
                    reply = Answer(request)
                End SyncLock
            Catch e As Exception
                status = 500
                reply = Envelope("<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" & Escape(e.Message) & "</faultstring></soap:Fault>")
            End Try
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(reply)
            context.Response.StatusCode = status
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    ''' <summary>Reads the RPC call (arrays are href references to soapenc:Array elements) and answers it.</summary>
    Private Function Answer(ByVal request As XmlDocument) As String
        Dim body As XmlElement = Nothing
        For Each node As XmlNode In request.DocumentElement.ChildNodes
            If node.LocalName = "Body" Then body = CType(node, XmlElement)
        Next
        Dim call_ As XmlElement = Nothing
        For Each node As XmlNode In body.ChildNodes
            If call_ Is Nothing AndAlso TypeOf node Is XmlElement Then call_ = CType(node, XmlElement)
        Next
        Dim args As New List(Of Object)
        For Each node As XmlNode In call_.ChildNodes
            If TypeOf node Is XmlElement Then args.Add(Value(CType(node, XmlElement), body))
        Next
        Dim op As String = call_.LocalName
        Dim result As Object = Invoke(op, args)
        Return Envelope("<ns1:" & op & "Response xmlns:ns1=""" & ResponseNamespace & """>" & Encode(op & "Return", result) & "</ns1:" & op & "Response>")
    End Function

    Private Function Value(ByVal element As XmlElement, ByVal body As XmlElement) As Object
        If element.HasAttribute("href") Then
            Dim id As String = element.GetAttribute("href").TrimStart("#"c)
            For Each node As XmlNode In body.ChildNodes
                If TypeOf node Is XmlElement AndAlso CType(node, XmlElement).GetAttribute("id") = id Then
                    Return Value(CType(node, XmlElement), body)
                End If
            Next
            Return Nothing
        End If
        If element.LocalName = "Array" OrElse element.GetAttribute("arrayType", "http://schemas.xmlsoap.org/soap/encoding/") <> "" Then
            Dim items As New List(Of String)
            For Each node As XmlNode In element.ChildNodes
                If TypeOf node Is XmlElement Then items.Add(CStr(Value(CType(node, XmlElement), body)))
            Next
            Return items.ToArray()
        End If
        If element.GetAttribute("nil", "http://www.w3.org/2001/XMLSchema-instance") = "true" Then Return Nothing
        Return element.InnerText
    End Function

    Private Function Invoke(ByVal op As String, ByVal a As List(Of Object)) As Object
        Select Case op
            Case "createUserHashed"
                If users.ContainsKey(a(0)) Then Return 9
                users(a(0)) = New User With {.PassHash = a(1)}
                Return 8
            Case "getTime"
                Dim now As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
                If users.ContainsKey(a(0)) Then users(a(0)).Time = now
                Return now
            Case "checkSpamOutlook"
                Dim status As Integer = Check(a(0), a(1))
                If status <> 8 Then Return status
                Return Decide(users(a(0)), a(2), a(3), a(4), a(5))
            Case "checkSpamOutlookMulti"
                Dim heads() As String = a(2), bodies() As String = a(3), htmls() As String = a(4), ids() As String = a(5)
                Dim results(Math.Max(ids.Length, 1) - 1) As Integer
                results(0) = Check(a(0), a(1))
                If results(0) = 8 AndAlso (heads.Length <> ids.Length Or bodies.Length <> ids.Length Or htmls.Length <> ids.Length) Then results(0) = 17
                If results(0) = 8 Then
                    For i As Integer = 0 To ids.Length - 1
                        results(i) = Decide(users(a(0)), heads(i), bodies(i), htmls(i), ids(i))
                    Next
                End If
                Return results
            Case "getDecision"
                Dim status As Integer = Check(a(0), a(1))
                If status <> 8 Then Return New Object() {status, ""}
                If Not users(a(0)).Decisions.ContainsKey(a(2)) Then Return New Object() {13, ""}
                Return New Object() {8, users(a(0)).Decisions(a(2))(2)}
            Case "giveMultipleFeedbackUidl"
                Dim ids() As String = a(2), verdicts() As String = a(3)
                Dim results(Math.Max(ids.Length, 1) - 1) As Integer
                results(0) = Check(a(0), a(1))
                If results(0) = 8 AndAlso ids.Length <> verdicts.Length Then results(0) = 17
                If results(0) = 8 Then
                    For i As Integer = 0 To ids.Length - 1
                        results(i) = Feedback(users(a(0)), ids(i), CInt(verdicts(i)))
                    Next
                End If
                Return results
            Case "getDetailedClientVersion"
                Return Array.ConvertAll(settings("version").Split("."c), Function(part) CInt(part))
            Case "getUpdateString"
                Return settings(a(0))
            Case "getMotd"
                Return settings("motd")
            Case "getDisplayMotd"
                Return settings("displaymotd")
        End Select
        Throw New NotSupportedException("no operation " & op)
    End Function

    ''' <summary>8 when md5 is the hash of the user's password and the time last given to the user.</summary>
    Private Function Check(ByVal name As String, ByVal md5 As String) As Integer
        If name Is Nothing OrElse Not users.ContainsKey(name) Then Return 10
        Dim user As User = users(name)
        If Not user.Time.HasValue OrElse md5 <> Hash(user.PassHash & user.Time.Value) Then Return 5
        Return 8
    End Function

    ''' <summary>Lower-case hex MD5 of the ASCII bytes, as the add-in makes it.</summary>
    Public Shared Function Hash(ByVal text As String) As String
        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Return BitConverter.ToString(md5.ComputeHash(Encoding.ASCII.GetBytes(text))).Replace("-", "").ToLower
    End Function

    Private Function Decide(ByVal user As User, ByVal headers As String, ByVal body As String, ByVal html As String, ByVal id As String) As Integer
        Dim sender As String = Header(headers, "from")
        Dim address As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(sender, "[^\s<>""]+@[^\s<>""]+")
        If address.Success Then sender = address.Value
        sender = sender.ToLower
        Dim verdict As Integer = 4
        Dim reason As String = "Nothing in this message looks like spam."
        If user.Good.Contains(sender) Then
            verdict = 2
            reason = "The sender " & sender & " is on your list of good senders."
        ElseIf user.Spam.Contains(sender) Then
            verdict = 1
            reason = "The sender " & sender & " is on your list of spam senders."
        Else
            Dim words() As String = Text.RegularExpressions.Regex.Split((Header(headers, "subject") & " " & body & " " & html).ToLower, "[^a-z0-9]+")
            For Each word As String In spamWords
                If Array.IndexOf(words, word) >= 0 Then
                    verdict = 3
                    reason = "This message holds the word '" & word & "', which is common in spam."
                    Exit For
                End If
            Next
        End If
        user.Decisions(id) = New String() {sender, CStr(verdict), reason}
        Return verdict
    End Function

    Private Function Feedback(ByVal user As User, ByVal id As String, ByVal verdict As Integer) As Integer
        If id Is Nothing OrElse Not user.Decisions.ContainsKey(id) Then Return 13
        Dim sender As String = user.Decisions(id)(0)
        If verdict = 1 Then
            user.Good.Remove(sender)
            user.Spam.Add(sender)
            user.Decisions(id) = New String() {sender, "1", "You marked this message as spam."}
        Else
            user.Spam.Remove(sender)
            user.Good.Add(sender)
            user.Decisions(id) = New String() {sender, "2", "You marked this message as good."}
        End If
        Return 8
    End Function

    Private Shared Function Header(ByVal headers As String, ByVal name As String) As String
        For Each line As String In If(headers, "").Split(New Char() {ControlChars.Cr, ControlChars.Lf})
            If line.ToLower.StartsWith(name & ":") Then Return line.Substring(name.Length + 1).Trim
        Next
        Return ""
    End Function

    Private Shared Function Encode(ByVal name As String, ByVal value As Object) As String
        If TypeOf value Is Array Then
            Dim items As New StringBuilder
            For Each item As Object In CType(value, Array)
                items.Append(Encode("item", item))
            Next
            Dim type As String = If(TypeOf value Is Integer(), "xsd:int", "xsd:anyType")
            Return "<" & name & " xsi:type=""soapenc:Array"" soapenc:arrayType=""" & type & "[" & CType(value, Array).Length & "]"">" & items.ToString & "</" & name & ">"
        End If
        Dim xsdType As String = If(TypeOf value Is Long, "xsd:long", If(TypeOf value Is Integer, "xsd:int", "xsd:string"))
        Return "<" & name & " xsi:type=""" & xsdType & """>" & Escape(CStr(value)) & "</" & name & ">"
    End Function

    Private Shared Function Escape(ByVal text As String) As String
        Return System.Security.SecurityElement.Escape(text)
    End Function

    Private Shared Function Envelope(ByVal content As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & SoapEnv & """ xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soapenc=""http://schemas.xmlsoap.org/soap/encoding/""><soap:Body soap:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">" & content & "</soap:Body></soap:Envelope>"
    End Function
End Class
