' Acts as a SOAP client for a service with one operation, XMLIn, which sends an XML string and
' returns a string. The URL comes from an application setting, with a fixed address used when the
' key is missing. Callers use the blocking XMLIn, or the BeginXMLIn/EndXMLIn pair, with End given
' the IAsyncResult that Begin returned.
Option Strict Off
Option Explicit On


Namespace wsQualalia

    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.Web.Services.WebServiceBindingAttribute(Name:="wsQualaliaSoap", [Namespace]:="http://tempuri.org/"), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class wsQualalia
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsQualalia.wsQualalia")
            ' Only Nothing triggers the fallback, so an empty setting becomes an empty URL.
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://172.16.4.213/wsqualalia/wsqualalia.asmx"
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/XMLIn", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function XMLIn(ByVal pXML As String) As String
            ' pXML is sent as the single wrapped parameter. Element 0 of the result is the
            ' service's reply, and faults are thrown here.
            Dim results() As Object = Me.Invoke("XMLIn", New Object() {pXML})
            Return CType(results(0), String)
        End Function

        Public Function BeginXMLIn(ByVal pXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("XMLIn", New Object() {pXML}, callback, asyncState)
        End Function

        Public Function EndXMLIn(ByVal asyncResult As System.IAsyncResult) As String
            ' Waits for the BeginXMLIn request to finish and returns its string, or raises its
            ' fault.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function
    End Class

End Namespace
