Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace login

    ''' <summary>
    ''' A SOAP client proxy for the login service: it gets HTTP transport, XML serialization and the
    ''' asynchronous call plumbing from SoapHttpClientProtocol, and the binding attribute links it
    ''' to LoginSoapBinding in the service description.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="LoginSoapBinding", [Namespace]:="http://203.0.113.10:48700/axis/services/Login"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LoginLocalService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New
            ' This is the default endpoint; callers can assign Url after construction to direct
            ' calls elsewhere.
            Me.Url = "http://203.0.113.10:48700/axis/services/Login"
        End Sub

        ''' <summary>
        ''' An RPC-style operation: the request is wrapped in an element named after the method in
        ''' the given namespace, and the return value is read from an element named resp.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://203.0.113.10:48700/axis/services/Login", ResponseNamespace:="http://203.0.113.10:48700/axis/services/Login")>  _
        Public Function ElreTraLogin(ByVal req As LoginRequest) As <System.Xml.Serialization.SoapElementAttribute("resp")> LoginResponse
            ' Invoke serializes req, posts it and waits for the reply, returning the deserialized
            ' return values; index 0 holds the method result, and a server fault raises
            ' SoapException instead.
            Dim results() As Object = Me.Invoke("ElreTraLogin", New Object() {req})
            Return CType(results(0), LoginResponse)
        End Function

        ''' <summary>
        ''' This starts the same login call without blocking; the returned IAsyncResult, which is
        ''' also passed to callback, must later be handed to EndElreTraLogin.
        ''' </summary>
        Public Function BeginElreTraLogin(ByVal req As LoginRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ElreTraLogin", New Object() {req}, callback, asyncState)
        End Function

        Public Function EndElreTraLogin(ByVal asyncResult As System.IAsyncResult) As LoginResponse
            ' EndInvoke waits if the call has not finished yet and rethrows any fault or transport
            ' error that the call produced.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), LoginResponse)
        End Function

        ''' <summary>
        ''' Same RPC pattern as login; the reply element is also named resp.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://203.0.113.10:48700/axis/services/Login", ResponseNamespace:="http://203.0.113.10:48700/axis/services/Login")>  _
        Public Function ElreTraLogout(ByVal req As LogoutRequest) As <System.Xml.Serialization.SoapElementAttribute("resp")> LogoutResponse
            Dim results() As Object = Me.Invoke("ElreTraLogout", New Object() {req})
            Return CType(results(0), LogoutResponse)
        End Function

        Public Function BeginElreTraLogout(ByVal req As LogoutRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ElreTraLogout", New Object() {req}, callback, asyncState)
        End Function

        Public Function EndElreTraLogout(ByVal asyncResult As System.IAsyncResult) As LogoutResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), LogoutResponse)
        End Function

        ''' <summary>
        ''' The change-password result is the plain Response type, so only a responseCode comes
        ''' back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://203.0.113.10:48700/axis/services/Login", ResponseNamespace:="http://203.0.113.10:48700/axis/services/Login")>  _
        Public Function ElreTraChangePassword(ByVal req As ChangePasswordRequest) As <System.Xml.Serialization.SoapElementAttribute("resp")> Response
            Dim results() As Object = Me.Invoke("ElreTraChangePassword", New Object() {req})
            Return CType(results(0), Response)
        End Function

        Public Function BeginElreTraChangePassword(ByVal req As ChangePasswordRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ElreTraChangePassword", New Object() {req}, callback, asyncState)
        End Function

        ''' <summary>
        ''' This completes a call started by BeginElreTraChangePassword and must receive the
        ''' IAsyncResult that method returned.
        ''' </summary>
        Public Function EndElreTraChangePassword(ByVal asyncResult As System.IAsyncResult) As Response
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Response)
        End Function
    End Class

    ''' <summary>
    ''' SoapTypeAttribute gives the encoded XML type name and namespace; each public field is
    ''' serialized as one element of that type.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("LoginRequest", [Namespace]:="urn:ZALMEZO.Login")>  _
    Public Class LoginRequest
        Public branchId As String

        Public companyId As String

        Public machineId As String

        ''' <summary>
        ''' The name is in brackets because Operator is a Visual Basic keyword.
        ''' </summary>
        Public [operator] As String

        Public organizationId As String

        Public password As String

        Public userId As String
    End Class

    ''' <summary>
    ''' A bare result that only ElreTraChangePassword returns among the operations above.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("Response", [Namespace]:="urn:ZALMEZO.Login")>  _
    Public Class Response
        Public responseCode As String
    End Class

    <System.Xml.Serialization.SoapTypeAttribute("ChangePasswordRequest", [Namespace]:="urn:ZALMEZO.Login")>  _
    Public Class ChangePasswordRequest
        ''' <summary>
        ''' This carries the same identifying fields as LoginRequest, but with oldPassword and
        ''' newPassword instead of a single password.
        ''' </summary>
        Public branchId As String

        Public companyId As String

        Public machineId As String

        Public newPassword As String

        Public oldPassword As String

        Public organizationId As String

        Public userId As String
    End Class

    <System.Xml.Serialization.SoapTypeAttribute("LogoutResponse", [Namespace]:="urn:ZALMEZO.Login")>  _
    Public Class LogoutResponse
        Public responseCode As String
    End Class

    <System.Xml.Serialization.SoapTypeAttribute("LogoutRequest", [Namespace]:="urn:ZALMEZO.Login")>  _
    Public Class LogoutRequest
        ''' <summary>
        ''' This field matches the sessionId returned in LoginResponse.
        ''' </summary>
        Public sessionId As String
    End Class

    <System.Xml.Serialization.SoapTypeAttribute("LoginResponse", [Namespace]:="urn:ZALMEZO.Login")>  _
    Public Class LoginResponse
        Public responseCode As String

        ''' <summary>
        ''' Alongside responseCode, this is the only other value that login returns.
        ''' </summary>
        Public sessionId As String
    End Class

End Namespace
