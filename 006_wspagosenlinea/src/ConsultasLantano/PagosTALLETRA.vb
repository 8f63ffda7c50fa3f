' Client proxy for a SOAP service with one operation, ProcesarTransaccion, that takes a string and
' returns a string, either synchronously or as a Begin/End pair. The endpoint is read from an
' application setting and falls back to a local-machine address when that setting is absent. The
' payload means nothing to this class: the caller builds the request text and interprets the
' reply.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ConsultasLantano
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="PagosTALLETRASoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class PagosTALLETRA
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.ConsultasLantano.PagosTALLETRA")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = (urlSetting & "")
            Else
                ' This fallback targets the local host, so without the setting the call only
                ' reaches a service running on the same machine.
                Me.Url = "http://localhost/wsPagosTALLETRA/PagosTALLETRA.asmx"
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ProcesarTransaccion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ProcesarTransaccion(ByVal xmlData As String) As String
            ' Sends xmlData as escaped text inside a ProcesarTransaccion wrapper element; Invoke
            ' blocks until the reply arrives and throws a SOAP fault as an exception.
            Dim results() As Object = Me.Invoke("ProcesarTransaccion", New Object() {xmlData})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginProcesarTransaccion(ByVal xmlData As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ProcesarTransaccion", New Object() {xmlData}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' The IAsyncResult must come from BeginProcesarTransaccion; element 0 of the results is
        ''' the service's return string.
        ''' </summary>
        Public Function EndProcesarTransaccion(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
