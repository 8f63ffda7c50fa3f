' Acts as a SOAP client for a service with three operations: query, payment and reversal. Each
' sends one XML string in the jTellerXml element and returns a string. The constructor sets the
' endpoint once, from an application setting or a fallback address, and every call then uses
' Me.Url. Each operation can run blocking through Invoke, or asynchronously through a Begin/End
' pair in which the IAsyncResult from Begin is the only link to End. Because all three operations
' share the same argument and return shape, only the action name passed to Invoke and set in each
' method's attribute tells them apart.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsSyvodex

    <System.Web.Services.WebServiceBindingAttribute(Name:="SyvodexSoap", [Namespace]:="http://tempuri.org/"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class Syvodex
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsSyvodex.Syvodex")
            ' A present but empty key is used as the URL; the fallback applies only when the key
            ' is missing.
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://172.16.4.55/wsSyvodex/Syvodex.asmx"
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ConsultaSyvodex", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ConsultaSyvodex(ByVal jTellerXml As String) As String
            ' Invoke blocks until the reply arrives and returns the out values, where element 0 is
            ' the reply string. Faults are thrown rather than returned.
            Dim results() As Object = Me.Invoke("ConsultaSyvodex", New Object() {jTellerXml})
            Return CType(results(0), String)
        End Function

        Public Function BeginConsultaSyvodex(ByVal jTellerXml As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Returns at once, and asyncState comes back on the IAsyncResult passed to the
            ' callback.
            Return Me.BeginInvoke("ConsultaSyvodex", New Object() {jTellerXml}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Must receive the IAsyncResult from BeginConsultaSyvodex. Service faults and transport
        ''' errors surface at this call.
        ''' </summary>
        Public Function EndConsultaSyvodex(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/PagoSyvodex", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function PagoSyvodex(ByVal jTellerXml As String) As String
            ' Carries the same jTellerXml shape as ConsultaSyvodex; only the action "PagoSyvodex"
            ' differs, so a wrong name string here would route a payment to another operation.
            Dim results() As Object = Me.Invoke("PagoSyvodex", New Object() {jTellerXml})
            Return CType(results(0), String)
        End Function

        Public Function BeginPagoSyvodex(ByVal jTellerXml As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Pair this with EndPagoSyvodex to collect the reply and any fault.
            Return Me.BeginInvoke("PagoSyvodex", New Object() {jTellerXml}, callback, asyncState)
        End Function

        Public Function EndPagoSyvodex(ByVal asyncResult As System.IAsyncResult) As String
            ' Blocks until the payment request completes, then returns its string reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ReversaSyvodex", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ReversaSyvodex(ByVal jTellerXml As String) As String
            ' Uses the same shape as the other two calls, sent to the ReversaSyvodex action.
            Dim results() As Object = Me.Invoke("ReversaSyvodex", New Object() {jTellerXml})
            Return CType(results(0), String)
        End Function

        Public Function BeginReversaSyvodex(ByVal jTellerXml As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ReversaSyvodex", New Object() {jTellerXml}, callback, asyncState)
        End Function

        Public Function EndReversaSyvodex(ByVal asyncResult As System.IAsyncResult) As String
            ' Any fault from the asynchronous reversal is raised here.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function
    End Class

End Namespace
