' Acts as a SOAP client for a service with one operation, XMLIn, which sends an XML string and
' returns a string. The endpoint comes from an application setting when that key exists; otherwise
' a fixed address is used. The call can block through Invoke, or run as a BeginXMLIn/EndXMLIn
' pair, where End takes the IAsyncResult that Begin returned.
Option Strict Off
Option Explicit On


Namespace wsESBCaja

    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.Web.Services.WebServiceBindingAttribute(Name:="BusServiciosSoap", [Namespace]:="http://tempuri.org/"), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class BusServicios
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsESBCaja.BusServicios")
            ' Only a missing key (Nothing) triggers the fallback; an empty value is used as the
            ' URL.
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://172.16.4.55/wsBusServicios/wsBusServicios.asmx"
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/XMLIn", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function XMLIn(ByVal XML As String) As String
            ' Element 0 of the results holds the return value. SOAP faults surface as exceptions
            ' here.
            Dim results() As Object = Me.Invoke("XMLIn", New Object() {XML})
            Return CType(results(0), String)
        End Function

        Public Function BeginXMLIn(ByVal XML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("XMLIn", New Object() {XML}, callback, asyncState)
        End Function

        Public Function EndXMLIn(ByVal asyncResult As System.IAsyncResult) As String
            ' Blocks until the BeginXMLIn call completes, then yields its string result or throws
            ' its fault.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function
    End Class

End Namespace
