' A SOAP client for a remote service with two string-in, string-out operations: Envios takes a
' TALLETRA_ID value and pagos takes an MTCN value. Each has a blocking form via Invoke and a
' Begin/End pair for asynchronous use. The constructor picks the endpoint from application
' settings, or a fixed fallback address when the key is absent.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsWU
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CAJASoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class CAJA
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' If this key is missing from configuration, AppSettings yields Nothing and the
            ' built-in address is used instead.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsWU.CAJA")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://172.16.4.32/wu_h2h/operaciones/CAJA.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' Bare literal style sends TALLETRA_ID as the body element itself. Keep the action URI and
        ''' namespace in step with the service's WSDL.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Envios", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function Envios(ByVal TALLETRA_ID As String) As String
            ' The operation name passed to Invoke must equal this method's name for the SOAP
            ' metadata to be found. Element 0 of the results is the returned string.
            Dim results() As Object = Me.Invoke("Envios", New Object() {TALLETRA_ID})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' The returned IAsyncResult must be handed to EndEnvios to collect the reply or any
        ''' exception.
        ''' </summary>
        Public Function BeginEnvios(ByVal TALLETRA_ID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Envios", New Object() {TALLETRA_ID}, callback, asyncState)
        End Function
        
        Public Function EndEnvios(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/pagos", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function pagos(ByVal MTCN As String) As String
            ' pagos follows the same pattern as Envios. The MTCN value is sent untouched, and a
            ' server fault is thrown here.
            Dim results() As Object = Me.Invoke("pagos", New Object() {MTCN})
            Return CType(results(0),String)
        End Function
        
        Public Function Beginpagos(ByVal MTCN As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the call without waiting. Endpagos must receive this IAsyncResult.
            Return Me.BeginInvoke("pagos", New Object() {MTCN}, callback, asyncState)
        End Function
        
        Public Function Endpagos(ByVal asyncResult As System.IAsyncResult) As String
            ' Blocks until the reply arrives if it has not yet come.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
