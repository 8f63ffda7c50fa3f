' Exposes seven remote SOAP operations as methods of one client class, each callable either
' blocking or through a Begin/End pair. The constructor fixes the endpoint once, from
' configuration or a built-in default, and every later call on the instance goes to whatever Url
' then holds. Each synchronous method carries the SOAP binding metadata. Its Begin and End
' siblings reuse that metadata because they pass the same operation name to the base class. Every
' operation returns one string, taken from the first slot of the response array.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace TALLETRA_ESB
    
    ''' <summary>
    ''' Client for the DrameRixSoap binding. DebuggerStepThrough makes the debugger step over its
    ''' members, and the DesignerCategory value keeps design tools from treating the class as a
    ''' visual component.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="DrameRixSoap", [Namespace]:="http://www.bankservices.example/")>  _
    Public Class DrameRix
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Resolves the endpoint at construction. The app setting keyed by project, namespace and
        ''' class name wins, and the built-in address applies only when that key is absent. Url can
        ''' still be reassigned later, and each call uses whatever it holds at that moment.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.TALLETRA_ESB.DrameRix")
            If (Not (urlSetting) Is Nothing) Then
                ' Concatenating with an empty string yields the same text, so the configured value
                ' is used verbatim, including any path or query it carries.
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://esbserver.example/wsesb/esbservice.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' Supplies the SOAPAction and namespaces for this operation. Literal use with Wrapped
        ''' style means the request body is one element named after the operation, with each
        ''' argument as a child element, and the reply is unwrapped the same way.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bankservices.example/LimpiarMemoria", RequestNamespace:="http://www.bankservices.example/", ResponseNamespace:="http://www.bankservices.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LimpiarMemoria() As String
            ' New Object(-1) {} is a zero-length array, because VB takes the upper bound, so no
            ' arguments are sent. Invoke blocks until the reply arrives and throws when the server
            ' returns a SOAP fault or the transport fails.
            Dim results() As Object = Me.Invoke("LimpiarMemoria", New Object(-1) {})
            ' Slot 0 holds the return value. A reply without one leaves Nothing there, and the
            ' cast passes Nothing through to the caller.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts the same call without blocking. The callback fires when the reply is in, and
        ''' asyncState comes back on the IAsyncResult. The operation name must match the attributed
        ''' synchronous method, because the binding metadata is looked up under that name.
        ''' </summary>
        Public Function BeginLimpiarMemoria(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("LimpiarMemoria", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndLimpiarMemoria(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke waits if the call is still running and rethrows any failure from it, so
            ' errors surface here and not in the Begin call. Pass only the IAsyncResult that the
            ' matching Begin method returned.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bankservices.example/BancaSATPublicoClave", RequestNamespace:="http://www.bankservices.example/", ResponseNamespace:="http://www.bankservices.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function BancaSATPublicoClave(ByVal ClaveSinEncriptar As String) As String
            ' The single argument fills the array slot that matches its position in the signature,
            ' and that position is how it gets its request element name.
            Dim results() As Object = Me.Invoke("BancaSATPublicoClave", New Object() {ClaveSinEncriptar})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginBancaSATPublicoClave(ByVal ClaveSinEncriptar As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("BancaSATPublicoClave", New Object() {ClaveSinEncriptar}, callback, asyncState)
        End Function
        
        Public Function EndBancaSATPublicoClave(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bankservices.example/BVCheckLogin", RequestNamespace:="http://www.bankservices.example/", ResponseNamespace:="http://www.bankservices.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function BVCheckLogin(ByVal usuario As String, ByVal clave As String) As String
            ' Both arguments go in signature order. Swapping them in the array would send each
            ' value under the other's element name.
            Dim results() As Object = Me.Invoke("BVCheckLogin", New Object() {usuario, clave})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginBVCheckLogin(ByVal usuario As String, ByVal clave As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("BVCheckLogin", New Object() {usuario, clave}, callback, asyncState)
        End Function
        
        Public Function EndBVCheckLogin(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bankservices.example/Cifrar", RequestNamespace:="http://www.bankservices.example/", ResponseNamespace:="http://www.bankservices.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Cifrar(ByVal istrClave As String) As String
            Dim results() As Object = Me.Invoke("Cifrar", New Object() {istrClave})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginCifrar(ByVal istrClave As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' This argument array must stay identical to the one in Cifrar, since both build the
            ' same request for the same operation.
            Return Me.BeginInvoke("Cifrar", New Object() {istrClave}, callback, asyncState)
        End Function
        
        Public Function EndCifrar(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bankservices.example/CifrarRaspable", RequestNamespace:="http://www.bankservices.example/", ResponseNamespace:="http://www.bankservices.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CifrarRaspable(ByVal istrUsuario As String, ByVal istrClave As String) As String
            Dim results() As Object = Me.Invoke("CifrarRaspable", New Object() {istrUsuario, istrClave})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginCifrarRaspable(ByVal istrUsuario As String, ByVal istrClave As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("CifrarRaspable", New Object() {istrUsuario, istrClave}, callback, asyncState)
        End Function
        
        Public Function EndCifrarRaspable(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bankservices.example/XMLTransformMobilCash", RequestNamespace:="http://www.bankservices.example/", ResponseNamespace:="http://www.bankservices.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function XMLTransformMobilCash(ByVal istrXMLINorOUT As String, ByVal istrTranCode As String, ByVal istrModoINorOUT As String) As String
            ' The three strings are sent in signature order as text content, so XML inside
            ' istrXMLINorOUT is escaped within the envelope rather than inserted as markup.
            Dim results() As Object = Me.Invoke("XMLTransformMobilCash", New Object() {istrXMLINorOUT, istrTranCode, istrModoINorOUT})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginXMLTransformMobilCash(ByVal istrXMLINorOUT As String, ByVal istrTranCode As String, ByVal istrModoINorOUT As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("XMLTransformMobilCash", New Object() {istrXMLINorOUT, istrTranCode, istrModoINorOUT}, callback, asyncState)
        End Function
        
        Public Function EndXMLTransformMobilCash(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bankservices.example/XMLIn", RequestNamespace:="http://www.bankservices.example/", ResponseNamespace:="http://www.bankservices.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function XMLIn(ByVal istrXMLIn As String) As String
            Dim results() As Object = Me.Invoke("XMLIn", New Object() {istrXMLIn})
            ' The reply comes back as a plain string, and any XML it contains is left for the
            ' caller to parse.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginXMLIn(ByVal istrXMLIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("XMLIn", New Object() {istrXMLIn}, callback, asyncState)
        End Function
        
        Public Function EndXMLIn(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
