' Acts as a SOAP client for a service with one operation, ProcesaTrama, which sends a single
' string and returns a string. The constructor fixes the endpoint from an application setting, or
' from a hard-coded fallback when the key is absent. Callers either block on ProcesaTrama or pair
' BeginProcesaTrama with EndProcesaTrama, passing the IAsyncResult from Begin into End.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsGestorTramas

    <System.Web.Services.WebServiceBindingAttribute(Name:="wsProcesaTramaSoap", [Namespace]:="http://tempuri.org/"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class wsProcesaTrama
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsGestorTramas.wsProcesaTrama")
            ' Falls back only when the setting is Nothing; a blank setting is kept as the URL.
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://172.16.4.20/wsGestorTramas/wsProcesaTrama.asmx"
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ProcesaTrama", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ProcesaTrama(ByVal sTramaIN As String) As String
            ' The string "ProcesaTrama" must match this method's name, because the base class uses
            ' it to find the SOAP attribute. Element 0 carries the reply.
            Dim results() As Object = Me.Invoke("ProcesaTrama", New Object() {sTramaIN})
            Return CType(results(0), String)
        End Function

        Public Function BeginProcesaTrama(ByVal sTramaIN As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ProcesaTrama", New Object() {sTramaIN}, callback, asyncState)
        End Function

        Public Function EndProcesaTrama(ByVal asyncResult As System.IAsyncResult) As String
            ' Any fault raised by the asynchronous request is thrown here rather than at Begin.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function
    End Class

End Namespace
