' A SOAP client for a card service with two operations, one that verifies a card and one that runs
' a card transaction. It builds on the WSE WebServicesClientProtocol base class. The constructor
' fixes the endpoint URL once, and every later call on the instance uses it. Each operation can be
' called synchronously, or asynchronously through a Begin/End pair. An End call needs the
' IAsyncResult returned by the matching Begin on the same instance.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports Microsoft.Web.Services2

Namespace BrinoTia

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Service_TransactionSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class Service_TransactionWse
        Inherits Microsoft.Web.Services2.WebServicesClientProtocol

        Public Sub New()
            MyBase.New
            ' AppSettings returns Nothing when this key is absent, so a missing setting selects
            ' the built-in default endpoint below.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.BrinoTia.Service_Transaction")
            If (Not (urlSetting) Is Nothing) Then
                ' Concatenating with an empty string leaves the configured text unchanged.
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "https://10.32.140.19/FinancialServiceTC/Service_Transaction.asmx"
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/TC_VerifyCard", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TC_VerifyCard(ByVal CARD_FILE As ReqData) As <System.Xml.Serialization.XmlElementAttribute("CARD_FILE")> RetData
            ' With the wrapped document-literal binding, the argument is sent as a CARD_FILE
            ' element. The single return element comes back as results(0); if it does not convert
            ' to RetData, CType throws.
            Dim results() As Object = Me.Invoke("TC_VerifyCard", New Object() {CARD_FILE})
            Return CType(results(0),RetData)
        End Function

        Public Function BeginTC_VerifyCard(ByVal CARD_FILE As ReqData, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("TC_VerifyCard", New Object() {CARD_FILE}, callback, asyncState)
        End Function

        Public Function EndTC_VerifyCard(ByVal asyncResult As System.IAsyncResult) As RetData
            ' EndInvoke waits for the request begun by BeginTC_VerifyCard to finish. It rethrows
            ' any SOAP fault or transport error from that call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RetData)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/TC_Transaction", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TC_Transaction(ByVal CARD_FILE As TCMessage) As <System.Xml.Serialization.XmlElementAttribute("CARD_FILE")> TCResponse
            ' Same invoke-and-cast pattern as TC_VerifyCard, with a TCMessage request and a
            ' TCResponse result.
            Dim results() As Object = Me.Invoke("TC_Transaction", New Object() {CARD_FILE})
            Return CType(results(0),TCResponse)
        End Function

        Public Function BeginTC_Transaction(ByVal CARD_FILE As TCMessage, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("TC_Transaction", New Object() {CARD_FILE}, callback, asyncState)
        End Function

        Public Function EndTC_Transaction(ByVal asyncResult As System.IAsyncResult) As TCResponse
            ' Results arrive in the same single-element array as the synchronous call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),TCResponse)
        End Function
    End Class

End Namespace
