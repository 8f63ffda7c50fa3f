' Proxy for a remote SOAP service: it sends one XML string to the "Realizar_Reacarga" operation
' and returns the service's string reply. The call can be made synchronously, or split into a
' Begin/End pair where End takes the IAsyncResult from Begin. The endpoint URL is set once in the
' constructor, from application settings or a built-in default.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Tigo_prepago
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Tigo_RecargasSoap", [Namespace]:="recargas")>  _
    Public Class Tigo_Recargas
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.Tigo_prepago.Tigo_Recargas")
            ' A missing settings key gives Nothing and selects the default URL, but a setting that
            ' is present and empty is still used as the URL.
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://172.16.4.20/TIGO/Tigo_Recargas.asmx"
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("recargas/Realizar_Reacarga", RequestNamespace:="recargas", ResponseNamespace:="recargas", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Realizar_Reacarga(ByVal xml As String) As String
            ' The xml argument is sent as the only wrapped parameter, and the reply's return value
            ' comes back as results(0).
            Dim results() As Object = Me.Invoke("Realizar_Reacarga", New Object() {xml})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginRealizar_Reacarga(ByVal xml As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Realizar_Reacarga", New Object() {xml}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Pass the IAsyncResult returned by BeginRealizar_Reacarga on this same proxy.
        ''' </summary>
        Public Function EndRealizar_Reacarga(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
