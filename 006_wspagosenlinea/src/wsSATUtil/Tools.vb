' Calls a remote SOAP tools service through one client class that offers a blocking method and a
' BeginX/EndX pair for each of its two operations, with the endpoint read from configuration at
' construction. Each call sends its arguments positionally and returns the first result element as
' a string.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace wsSATUtil
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ToolsSoap", [Namespace]:="http://www.tools-provider.example/")>  _
    Public Class Tools
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' When the setting is missing the built-in address is used; a present value is used
            ' exactly as configured.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsSATUtil.Tools")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://websrv.example/wsSATUtil/Tools.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' This operation takes no arguments, so the request body is just the empty wrapper
        ''' element; the returned number arrives as a string and is not parsed here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.tools-provider.example/siguienteNumero", RequestNamespace:="http://www.tools-provider.example/", ResponseNamespace:="http://www.tools-provider.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function siguienteNumero() As String
            Dim results() As Object = Me.Invoke("siguienteNumero", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginsiguienteNumero(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' New Object(-1) {} is a zero-length array, which matches the empty parameter list of
            ' siguienteNumero; passing any element would not line up with that signature.
            Return Me.BeginInvoke("siguienteNumero", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndsiguienteNumero(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' codigo is sent as xsd:int text, so 5 travels as 5. The reply is a single string with no
        ''' structured fields.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.tools-provider.example/mensajeSAT", RequestNamespace:="http://www.tools-provider.example/", ResponseNamespace:="http://www.tools-provider.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function mensajeSAT(ByVal operacion As String, ByVal codigo As Integer) As String
            Dim results() As Object = Me.Invoke("mensajeSAT", New Object() {operacion, codigo})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginmensajeSAT(ByVal operacion As String, ByVal codigo As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The arguments must stay in the order operacion, codigo, because this call is
            ' serialized against mensajeSAT's parameter list.
            Return Me.BeginInvoke("mensajeSAT", New Object() {operacion, codigo}, callback, asyncState)
        End Function
        
        Public Function EndmensajeSAT(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
