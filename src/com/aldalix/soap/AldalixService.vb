' Wraps a SOAP web service in a client proxy built on SoapHttpClientProtocol, sending RPC-style
' calls to one endpoint. Each remote operation has three members: a synchronous method that calls
' Invoke, and a Begin/End pair that calls BeginInvoke and EndInvoke under the same operation name.
' Arguments go out positionally in an Object array. The first element of the reply array is cast
' to the declared return type. The endpoint is chosen in the constructor from application
' settings, falling back to a built-in address, and every member of an instance uses the Url
' property set there.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace com.aldalix.soap
    
    ''' <summary>
    ''' The binding name and namespace tie the proxy to a binding of the service description.
    ''' DebuggerStepThrough makes the debugger step over these members, and DesignerCategory("code")
    ''' makes the IDE open the class in code view rather than a designer.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="AldalixSoapBinding", [Namespace]:="http://soap.filter.example:8080/axis/services/FilterService"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AldalixService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' AppSettings returns Nothing when the configuration file has no entry for this key,
            ' and that selects the built-in address below.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("Aldalix.com.aldalix.soap.AldalixService")
            If (Not (urlSetting) Is Nothing) Then
                ' A setting that is present overrides the built-in address for every call made
                ' through this instance.
                Me.Url = (urlSetting & "")
            Else
                Me.Url = "http://soap.filter.example:8080/axis/services/FilterService"
            End If
        End Sub
        
        ''' <summary>
        ''' The empty first argument is the SOAPAction value. The request and response namespaces
        ''' are set separately, so changing one does not change the other, and the same pair is
        ''' repeated on each operation below.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function getTime(ByVal in0 As String) As <System.Xml.Serialization.SoapElementAttribute("getTimeReturn")> Long
            ' Invoke finds this method by the name string through reflection and reads its
            ' SoapRpcMethod attribute, so the string must stay equal to the method name. It blocks
            ' until the reply arrives and throws SoapException when the server returns a fault.
            Dim results() As Object = Me.Invoke("getTime", New Object() {in0})
            ' The reply array holds the return value at index 0. Casting it to Long throws
            ' InvalidCastException if the deserialized value has another type.
            Return CType(results(0),Long)
        End Function
        
        ''' <summary>
        ''' The Begin form has no SOAP attribute of its own; the name "getTime" points BeginInvoke
        ''' at the synchronous method's attributes. The callback runs on completion, and asyncState
        ''' comes back as the result's AsyncState.
        ''' </summary>
        Public Function BegingetTime(ByVal in0 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getTime", New Object() {in0}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Pass only the IAsyncResult returned by BegingetTime. EndInvoke waits for completion if
        ''' needed and rethrows any failure from the call.
        ''' </summary>
        Public Function EndgetTime(ByVal asyncResult As System.IAsyncResult) As Long
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Long)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function createUser(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String, ByVal in3 As Boolean) As <System.Xml.Serialization.SoapElementAttribute("createUserReturn")> Integer
            ' The array order is the wire order of in0 to in3, so swapping entries sends values
            ' under the wrong parameter names. The Boolean fourth argument is boxed along with the
            ' strings.
            Dim results() As Object = Me.Invoke("createUser", New Object() {in0, in1, in2, in3})
            ' The reply value is read from the element named by the SoapElementAttribute on the
            ' return type, createUserReturn, and unboxed to Integer here.
            Return CType(results(0),Integer)
        End Function
        
        Public Function BegincreateUser(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String, ByVal in3 As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The same four values in the same order as createUser are sent, but without blocking
            ' the calling thread.
            Return Me.BeginInvoke("createUser", New Object() {in0, in1, in2, in3}, callback, asyncState)
        End Function
        
        Public Function EndcreateUser(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' An IAsyncResult from a different Begin method would not match this operation's
            ' reply.
            Return CType(results(0),Integer)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function setVersion(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String) As <System.Xml.Serialization.SoapElementAttribute("setVersionReturn")> Integer
            ' Three strings are passed unchanged in parameter order. The Integer reply is the only
            ' result surfaced to callers.
            Dim results() As Object = Me.Invoke("setVersion", New Object() {in0, in1, in2})
            Return CType(results(0),Integer)
        End Function
        
        Public Function BeginsetVersion(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The "setVersion" name must match the synchronous method so that its attributes apply
            ' to this asynchronous call.
            Return Me.BeginInvoke("setVersion", New Object() {in0, in1, in2}, callback, asyncState)
        End Function
        
        Public Function EndsetVersion(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The cast follows the same rule as setVersion: a non-Integer reply throws here rather
            ' than at BeginsetVersion.
            Return CType(results(0),Integer)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function echoString(ByVal in0 As String) As <System.Xml.Serialization.SoapElementAttribute("echoStringReturn")> String
            ' A reply that deserializes as Nothing passes through CType as Nothing, so callers
            ' should allow for a missing string.
            Dim results() As Object = Me.Invoke("echoString", New Object() {in0})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginechoString(ByVal in0 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The single string argument is wrapped in a one-element array, just as in the
            ' synchronous call.
            Return Me.BeginInvoke("echoString", New Object() {in0}, callback, asyncState)
        End Function
        
        Public Function EndechoString(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' EndInvoke rethrows a SOAP fault here, at the End call, not at the Begin call.
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function getMotd() As <System.Xml.Serialization.SoapElementAttribute("getMotdReturn")> String
            ' New Object(-1) {} is an empty array (upper bound -1), because getMotd takes no
            ' parameters. Passing Nothing instead of an empty array would not describe a
            ' zero-argument call.
            Dim results() As Object = Me.Invoke("getMotd", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Function BegingetMotd(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' An empty argument array is also sent in the asynchronous form.
            Return Me.BeginInvoke("getMotd", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndgetMotd(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The String result is taken from index 0 of the reply array.
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function getUpdateString(ByVal in0 As String) As <System.Xml.Serialization.SoapElementAttribute("getUpdateStringReturn")> String
            ' The one string argument is sent as in0, and the String reply is returned as
            ' deserialized, with no trimming or parsing.
            Dim results() As Object = Me.Invoke("getUpdateString", New Object() {in0})
            Return CType(results(0),String)
        End Function
        
        Public Function BegingetUpdateString(ByVal in0 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The call starts without blocking; the reply is collected through EndgetUpdateString.
            Return Me.BeginInvoke("getUpdateString", New Object() {in0}, callback, asyncState)
        End Function
        
        Public Function EndgetUpdateString(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Waits for completion and casts the reply to String.
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function getDisplayMotd() As <System.Xml.Serialization.SoapElementAttribute("getDisplayMotdReturn")> String
            ' A parameterless operation like getMotd, so the argument array is empty too. It is
            ' invoked under its own operation name and reply element, getDisplayMotdReturn.
            Dim results() As Object = Me.Invoke("getDisplayMotd", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Function BegingetDisplayMotd(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The empty argument array matches the synchronous form.
            Return Me.BeginInvoke("getDisplayMotd", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndgetDisplayMotd(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' EndInvoke blocks until the reply is available if the call has not yet finished.
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function createUserHashed(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String) As <System.Xml.Serialization.SoapElementAttribute("createUserHashedReturn")> Integer
            ' Three strings are sent in order. The operation differs from createUser in name and
            ' in having no Boolean fourth argument.
            Dim results() As Object = Me.Invoke("createUserHashed", New Object() {in0, in1, in2})
            Return CType(results(0),Integer)
        End Function
        
        Public Function BegincreateUserHashed(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Any change to the argument order must be made here and in createUserHashed together.
            Return Me.BeginInvoke("createUserHashed", New Object() {in0, in1, in2}, callback, asyncState)
        End Function
        
        Public Function EndcreateUserHashed(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The Integer reply is unboxed in the same way as in createUserHashed.
            Return CType(results(0),Integer)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function getDetailedClientVersion(ByVal in0 As String) As <System.Xml.Serialization.SoapElementAttribute("getDetailedClientVersionReturn")> Integer()
            ' The reply is an array, so CType casts the array reference to Integer(). An element
            ' type other than Integer throws InvalidCastException.
            Dim results() As Object = Me.Invoke("getDetailedClientVersion", New Object() {in0})
            Return CType(results(0),Integer())
        End Function
        
        Public Function BegingetDetailedClientVersion(ByVal in0 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The reply array is collected later by EndgetDetailedClientVersion.
            Return Me.BeginInvoke("getDetailedClientVersion", New Object() {in0}, callback, asyncState)
        End Function
        
        Public Function EndgetDetailedClientVersion(ByVal asyncResult As System.IAsyncResult) As Integer()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' May yield Nothing if the server's reply carries no array.
            Return CType(results(0),Integer())
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function getReasonForDecision(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String) As <System.Xml.Serialization.SoapElementAttribute("getReasonForDecisionReturn")> Object()
            ' The Object() result keeps whatever element types the deserializer produced, so
            ' callers must test or cast each element before using it.
            Dim results() As Object = Me.Invoke("getReasonForDecision", New Object() {in0, in1, in2})
            Return CType(results(0),Object())
        End Function
        
        Public Function BegingetReasonForDecision(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Takes the same three strings as getReasonForDecision and does not block.
            Return Me.BeginInvoke("getReasonForDecision", New Object() {in0, in1, in2}, callback, asyncState)
        End Function
        
        Public Function EndgetReasonForDecision(ByVal asyncResult As System.IAsyncResult) As Object()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The elements of the returned Object array stay untyped, as in the synchronous form.
            Return CType(results(0),Object())
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function getDecision(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String) As <System.Xml.Serialization.SoapElementAttribute("getDecisionReturn")> Object()
            ' Same parameter and return shapes as getReasonForDecision, but sent under a separate
            ' operation name and reply element.
            Dim results() As Object = Me.Invoke("getDecision", New Object() {in0, in1, in2})
            Return CType(results(0),Object())
        End Function
        
        Public Function BegingetDecision(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The operation name passed to BeginInvoke selects getDecision's attributes.
            Return Me.BeginInvoke("getDecision", New Object() {in0, in1, in2}, callback, asyncState)
        End Function
        
        Public Function EndgetDecision(ByVal asyncResult As System.IAsyncResult) As Object()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The caller interprets each element of the Object array.
            Return CType(results(0),Object())
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function giveMultipleFeedbackUidl(ByVal in0 As String, ByVal in1 As String, ByVal in2() As String, ByVal in3() As Integer) As <System.Xml.Serialization.SoapElementAttribute("giveMultipleFeedbackUidlReturn")> Integer()
            ' Each array is one element of the argument array, not spread out, so in2 and in3 each
            ' travel as a single SOAP array parameter.
            Dim results() As Object = Me.Invoke("giveMultipleFeedbackUidl", New Object() {in0, in1, in2, in3})
            Return CType(results(0),Integer())
        End Function
        
        Public Function BegingiveMultipleFeedbackUidl(ByVal in0 As String, ByVal in1 As String, ByVal in2() As String, ByVal in3() As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The array arguments are captured by reference when the call starts. Changing their
            ' contents before the request is serialized may change what is sent.
            Return Me.BeginInvoke("giveMultipleFeedbackUidl", New Object() {in0, in1, in2, in3}, callback, asyncState)
        End Function
        
        Public Function EndgiveMultipleFeedbackUidl(ByVal asyncResult As System.IAsyncResult) As Integer()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The Integer() reply is returned as a whole array, not element by element.
            Return CType(results(0),Integer())
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function giveFeedbackUidl(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String, ByVal in3 As Integer) As <System.Xml.Serialization.SoapElementAttribute("giveFeedbackUidlReturn")> Integer
            ' The single-item form of giveMultipleFeedbackUidl: a String and an Integer replace
            ' the two arrays, and the reply is one Integer.
            Dim results() As Object = Me.Invoke("giveFeedbackUidl", New Object() {in0, in1, in2, in3})
            Return CType(results(0),Integer)
        End Function
        
        Public Function BegingiveFeedbackUidl(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String, ByVal in3 As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Argument order matches giveFeedbackUidl exactly.
            Return Me.BeginInvoke("giveFeedbackUidl", New Object() {in0, in1, in2, in3}, callback, asyncState)
        End Function
        
        Public Function EndgiveFeedbackUidl(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The cast to Integer throws if the reply is missing or holds another type.
            Return CType(results(0),Integer)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function giveMultipleFeedbackId(ByVal in0 As String, ByVal in1 As String, ByVal in2() As Integer, ByVal in3() As Integer) As <System.Xml.Serialization.SoapElementAttribute("giveMultipleFeedbackIdReturn")> Integer()
            ' Like giveMultipleFeedbackUidl, but in2 is an Integer array rather than a String
            ' array. Both arrays are sent as single parameters.
            Dim results() As Object = Me.Invoke("giveMultipleFeedbackId", New Object() {in0, in1, in2, in3})
            Return CType(results(0),Integer())
        End Function
        
        Public Function BegingiveMultipleFeedbackId(ByVal in0 As String, ByVal in1 As String, ByVal in2() As Integer, ByVal in3() As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The arrays are passed by reference into the argument array, as in the synchronous
            ' form.
            Return Me.BeginInvoke("giveMultipleFeedbackId", New Object() {in0, in1, in2, in3}, callback, asyncState)
        End Function
        
        Public Function EndgiveMultipleFeedbackId(ByVal asyncResult As System.IAsyncResult) As Integer()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The Integer() result of the asynchronous call.
            Return CType(results(0),Integer())
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function giveFeedbackId(ByVal in0 As String, ByVal in1 As String, ByVal in2 As Integer, ByVal in3 As Integer) As <System.Xml.Serialization.SoapElementAttribute("giveFeedbackIdReturn")> Integer
            ' The scalar form of giveMultipleFeedbackId, with two Integers in place of the two
            ' arrays.
            Dim results() As Object = Me.Invoke("giveFeedbackId", New Object() {in0, in1, in2, in3})
            Return CType(results(0),Integer)
        End Function
        
        Public Function BegingiveFeedbackId(ByVal in0 As String, ByVal in1 As String, ByVal in2 As Integer, ByVal in3 As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Started without blocking; finish it with EndgiveFeedbackId.
            Return Me.BeginInvoke("giveFeedbackId", New Object() {in0, in1, in2, in3}, callback, asyncState)
        End Function
        
        Public Function EndgiveFeedbackId(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The Integer reply is unboxed from index 0.
            Return CType(results(0),Integer)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function checkSpamOutlookMulti(ByVal in0 As String, ByVal in1 As String, ByVal in2() As String, ByVal in3() As String, ByVal in4() As String, ByVal in5() As String) As <System.Xml.Serialization.SoapElementAttribute("checkSpamOutlookMultiReturn")> Integer()
            ' There are six positional arguments: two strings followed by four String arrays. The
            ' array parameters are not checked for length here, and the server receives them as
            ' given.
            Dim results() As Object = Me.Invoke("checkSpamOutlookMulti", New Object() {in0, in1, in2, in3, in4, in5})
            Return CType(results(0),Integer())
        End Function
        
        Public Function BegincheckSpamOutlookMulti(ByVal in0 As String, ByVal in1 As String, ByVal in2() As String, ByVal in3() As String, ByVal in4() As String, ByVal in5() As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Carries the same six arguments in order, plus the callback and state.
            Return Me.BeginInvoke("checkSpamOutlookMulti", New Object() {in0, in1, in2, in3, in4, in5}, callback, asyncState)
        End Function
        
        Public Function EndcheckSpamOutlookMulti(ByVal asyncResult As System.IAsyncResult) As Integer()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The Integer() reply from the multi-item call.
            Return CType(results(0),Integer())
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function checkSpamOutlook(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String, ByVal in3 As String, ByVal in4 As String, ByVal in5 As String) As <System.Xml.Serialization.SoapElementAttribute("checkSpamOutlookReturn")> Integer
            ' The single-item form of checkSpamOutlookMulti: all six parameters are plain strings,
            ' and the reply is one Integer.
            Dim results() As Object = Me.Invoke("checkSpamOutlook", New Object() {in0, in1, in2, in3, in4, in5})
            Return CType(results(0),Integer)
        End Function
        
        Public Function BegincheckSpamOutlook(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String, ByVal in3 As String, ByVal in4 As String, ByVal in5 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The argument order must match checkSpamOutlook's parameters.
            Return Me.BeginInvoke("checkSpamOutlook", New Object() {in0, in1, in2, in3, in4, in5}, callback, asyncState)
        End Function
        
        Public Function EndcheckSpamOutlook(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Unboxes the Integer reply, throwing on a type mismatch.
            Return CType(results(0),Integer)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function checkSpam(ByVal in0 As String, ByVal in1 As String, ByVal in2() As String, ByVal in3 As String) As <System.Xml.Serialization.SoapElementAttribute("checkSpamReturn")> Object()
            ' Mixes scalar and array arguments: in2 is a String array, and the others are single
            ' strings. The Object() reply is left untyped for the caller.
            Dim results() As Object = Me.Invoke("checkSpam", New Object() {in0, in1, in2, in3})
            Return CType(results(0),Object())
        End Function
        
        Public Function BegincheckSpam(ByVal in0 As String, ByVal in1 As String, ByVal in2() As String, ByVal in3 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the call without blocking.
            Return Me.BeginInvoke("checkSpam", New Object() {in0, in1, in2, in3}, callback, asyncState)
        End Function
        
        Public Function EndcheckSpam(ByVal asyncResult As System.IAsyncResult) As Object()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The Object() result; each element needs its own cast.
            Return CType(results(0),Object())
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function checkSpamFor(ByVal in0 As String, ByVal in1 As String, ByVal in2() As String, ByVal in3 As String, ByVal in4 As String) As <System.Xml.Serialization.SoapElementAttribute("checkSpamForReturn")> Object()
            ' Takes checkSpam's four arguments plus a fifth string, and is sent under its own
            ' operation name.
            Dim results() As Object = Me.Invoke("checkSpamFor", New Object() {in0, in1, in2, in3, in4})
            Return CType(results(0),Object())
        End Function
        
        Public Function BegincheckSpamFor(ByVal in0 As String, ByVal in1 As String, ByVal in2() As String, ByVal in3 As String, ByVal in4 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Carries five positional arguments, in the same order as checkSpamFor.
            Return Me.BeginInvoke("checkSpamFor", New Object() {in0, in1, in2, in3, in4}, callback, asyncState)
        End Function
        
        Public Function EndcheckSpamFor(ByVal asyncResult As System.IAsyncResult) As Object()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Returns the untyped Object array from the reply.
            Return CType(results(0),Object())
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function spamCheckMulti(ByVal in0 As String, ByVal in1 As String, ByVal in2() As String, ByVal in3() As String) As <System.Xml.Serialization.SoapElementAttribute("spamCheckMultiReturn")> Object()
            ' Two strings are followed by two String arrays, with each array sent as one SOAP
            ' array parameter.
            Dim results() As Object = Me.Invoke("spamCheckMulti", New Object() {in0, in1, in2, in3})
            Return CType(results(0),Object())
        End Function
        
        Public Function BeginspamCheckMulti(ByVal in0 As String, ByVal in1 As String, ByVal in2() As String, ByVal in3() As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The asynchronous form keeps the argument order of spamCheckMulti.
            Return Me.BeginInvoke("spamCheckMulti", New Object() {in0, in1, in2, in3}, callback, asyncState)
        End Function
        
        Public Function EndspamCheckMulti(ByVal asyncResult As System.IAsyncResult) As Object()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The Object() reply elements keep their deserialized types.
            Return CType(results(0),Object())
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://spam", ResponseNamespace:="http://soap.filter.example:8080/axis/services/FilterService")>  _
        Public Function spamCheck(ByVal in0 As String, ByVal in1 As String, ByVal in2() As String, ByVal in3 As String) As <System.Xml.Serialization.SoapElementAttribute("spamCheckReturn")> Object()
            ' Has the same parameter and return types as checkSpam, but sends a different
            ' operation name and reads the spamCheckReturn element, so renaming either method
            ' would change which remote operation runs.
            Dim results() As Object = Me.Invoke("spamCheck", New Object() {in0, in1, in2, in3})
            Return CType(results(0),Object())
        End Function
        
        Public Function BeginspamCheck(ByVal in0 As String, ByVal in1 As String, ByVal in2() As String, ByVal in3 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The name "spamCheck" ties this call to the synchronous method's SOAP attributes.
            Return Me.BeginInvoke("spamCheck", New Object() {in0, in1, in2, in3}, callback, asyncState)
        End Function
        
        Public Function EndspamCheck(ByVal asyncResult As System.IAsyncResult) As Object()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Returns the untyped reply array after waiting for the call to complete.
            Return CType(results(0),Object())
        End Function
    End Class
    
End Namespace
