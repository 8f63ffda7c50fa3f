Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace payment

    ''' <summary>
    ''' A SOAP client proxy for the payment service, with three operations, each available as a
    ''' blocking call and as a Begin/End pair built on the SoapHttpClientProtocol plumbing; the
    ''' messengers create one per run and set its Url before calling.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Payment_V_1_2SoapBinding", [Namespace]:="http://203.0.113.10:48700/axis/services/Payment_V_1_2")>  _
    Public Class PaymentV12LocalService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New
            ' This built-in endpoint applies only until a caller assigns Url, as RetrieveMessenger
            ' and ReversePaymentMessenger do with the result of buildURL.
            Me.Url = "http://203.0.113.10:48700/axis/services/Payment_V_1_2"
        End Sub

        ''' <summary>
        ''' RPC-style retrieve operation whose result is read from the retResponse element;
        ''' RetrieveMessenger calls this blocking form.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://203.0.113.10:48700/axis/services/Payment_V_1_2", ResponseNamespace:="http://203.0.113.10:48700/axis/services/Payment_V_1_2")>  _
        Public Function ElreTraGetTxForPayment(ByVal retRequest As RetrieveRequest) As <System.Xml.Serialization.SoapElementAttribute("retResponse")> RetrieveResponse
            ' Invoke sends retRequest synchronously and returns the decoded return values; element
            ' 0 is the RetrieveResponse, and server faults surface as SoapException.
            Dim results() As Object = Me.Invoke("ElreTraGetTxForPayment", New Object() {retRequest})
            Return CType(results(0), RetrieveResponse)
        End Function

        ''' <summary>
        ''' This starts the retrieve call without blocking; the IAsyncResult it returns, also passed
        ''' to callback, must later be passed to EndElreTraGetTxForPayment.
        ''' </summary>
        Public Function BeginElreTraGetTxForPayment(ByVal retRequest As RetrieveRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ElreTraGetTxForPayment", New Object() {retRequest}, callback, asyncState)
        End Function

        Public Function EndElreTraGetTxForPayment(ByVal asyncResult As System.IAsyncResult) As RetrieveResponse
            ' EndInvoke blocks until the call completes and rethrows any error from it before the
            ' cast.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), RetrieveResponse)
        End Function

        ''' <summary>
        ''' The payment operation; its result comes back in the payResponse element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://203.0.113.10:48700/axis/services/Payment_V_1_2", ResponseNamespace:="http://203.0.113.10:48700/axis/services/Payment_V_1_2")>  _
        Public Function ElreTraPayTx(ByVal payRequest As PaymentRequest) As <System.Xml.Serialization.SoapElementAttribute("payResponse")> PaymentResponse
            Dim results() As Object = Me.Invoke("ElreTraPayTx", New Object() {payRequest})
            Return CType(results(0), PaymentResponse)
        End Function

        ''' <summary>
        ''' This is the non-blocking start of ElreTraPayTx and is paired with EndElreTraPayTx.
        ''' </summary>
        Public Function BeginElreTraPayTx(ByVal payRequest As PaymentRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ElreTraPayTx", New Object() {payRequest}, callback, asyncState)
        End Function

        Public Function EndElreTraPayTx(ByVal asyncResult As System.IAsyncResult) As PaymentResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), PaymentResponse)
        End Function

        ''' <summary>
        ''' The reversal operation that ReversePaymentMessenger calls; the reply element is named
        ''' reversePayResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://203.0.113.10:48700/axis/services/Payment_V_1_2", ResponseNamespace:="http://203.0.113.10:48700/axis/services/Payment_V_1_2")>  _
        Public Function ElreTraReversePayment(ByVal reversePayRequest As ReversePaymentRequest) As <System.Xml.Serialization.SoapElementAttribute("reversePayResponse")> ReversePaymentResponse
            Dim results() As Object = Me.Invoke("ElreTraReversePayment", New Object() {reversePayRequest})
            Return CType(results(0), ReversePaymentResponse)
        End Function

        Public Function BeginElreTraReversePayment(ByVal reversePayRequest As ReversePaymentRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' This starts the reversal asynchronously; finish it with EndElreTraReversePayment
            ' using the returned IAsyncResult.
            Return Me.BeginInvoke("ElreTraReversePayment", New Object() {reversePayRequest}, callback, asyncState)
        End Function

        Public Function EndElreTraReversePayment(ByVal asyncResult As System.IAsyncResult) As ReversePaymentResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), ReversePaymentResponse)
        End Function
    End Class

    ''' <summary>
    ''' This is the input to ElreTraGetTxForPayment; every field is a String and is serialized as
    ''' one element under the urn:ZALMEZO.PaymentV12 namespace named here.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("RetrieveRequest", [Namespace]:="urn:ZALMEZO.PaymentV12")>  _
    Public Class RetrieveRequest
        Public branchId As String

        Public companyId As String

        Public machineId As String

        Public machinePassword As String

        ''' <summary>
        ''' The name is in brackets because Operator is a Visual Basic keyword.
        ''' </summary>
        Public [operator] As String

        Public organizationId As String

        Public paymentCurrency As String

        Public reserved1 As String

        Public reserved2 As String

        Public reserved3 As String

        Public securityPassword As String

        Public txCompanyCode As String

        ''' <summary>
        ''' This identifies the transaction to fetch; the same name appears in RetrieveResponse,
        ''' PaymentRequest and the reversal types.
        ''' </summary>
        Public txIdentifier As String
    End Class

    ''' <summary>
    ''' This is what ElreTraReversePayment returns; its Double and Date members are value types, so
    ''' an element missing from the reply leaves them at 0 or the default Date rather than Nothing.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("ReversePaymentResponse", [Namespace]:="urn:ZALMEZO.PaymentV12")>  _
    Public Class ReversePaymentResponse
        Public paymentAmount As Double

        Public paymentCurrency As String

        Public reserved1 As String

        Public reserved2 As String

        Public reserved3 As String

        Public responseCode As String

        ''' <summary>
        ''' This is the receipt issued for the reversal, separate from the original
        ''' paymentReceiptNumber.
        ''' </summary>
        Public reversalReceiptNumber As String

        Public serverReversalTime As Date

        Public settlementAmount As Double

        Public settlementCurrency As String

        Public settlementDateEST As Date

        Public txIdentifier As String
    End Class

    ''' <summary>
    ''' This is the input to ElreTraReversePayment; it identifies the earlier payment by
    ''' txIdentifier and paymentReceiptNumber, the latter being a field that PaymentResponse
    ''' returns.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("ReversePaymentRequest", [Namespace]:="urn:ZALMEZO.PaymentV12")>  _
    Public Class ReversePaymentRequest
        Public branchId As String

        Public comments As String

        Public companyId As String

        Public machineId As String

        Public machinePassword As String

        Public [operator] As String

        Public organizationId As String

        ''' <summary>
        ''' As a Double this cannot be Nothing, so an unset amount is sent as 0.
        ''' </summary>
        Public paymentAmount As Double

        Public paymentCurrency As String

        Public paymentReceiptNumber As String

        Public reasonForReversal As String

        Public reserved1 As String

        Public reserved2 As String

        Public reserved3 As String

        ''' <summary>
        ''' Date is a value type, so this is always serialized; if it is left unset it holds the
        ''' default Date value.
        ''' </summary>
        Public reversalLocalTime As Date

        Public reversalReferenceNumber As String

        Public txCompanyCode As String

        Public txIdentifier As String
    End Class

    ''' <summary>
    ''' This is the result of ElreTraPayTx; paymentReceiptNumber is the value a later
    ''' ReversePaymentRequest refers back to.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("PaymentResponse", [Namespace]:="urn:ZALMEZO.PaymentV12")>  _
    Public Class PaymentResponse
        Public informativeRate As Double

        Public paymentAmount As Double

        Public paymentCurrency As String

        Public paymentReceiptNumber As String

        ''' <summary>
        ''' This is a separate field from txIdentifier, which this response does not include.
        ''' </summary>
        Public paymentTxIdentifier As String

        Public reserved1 As String

        Public reserved2 As String

        Public reserved3 As String

        Public responseCode As String

        Public serverPaymentTime As Date

        Public settlementAmount As Double

        Public settlementCurrency As String

        Public settlementDateEST As Date
    End Class

    ''' <summary>
    ''' This is the input to ElreTraPayTx and carries the txIdentifier and txCompanyCode of a
    ''' transaction, the same fields RetrieveRequest sends when fetching it.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("PaymentRequest", [Namespace]:="urn:ZALMEZO.PaymentV12")>  _
    Public Class PaymentRequest
        Public beneficiaryIdNumber As String

        Public beneficiaryIdType As String

        Public branchId As String

        Public comments As String

        Public companyId As String

        ''' <summary>
        ''' A Double that is sent as 0 when not set; PaymentResponse returns a field of the same
        ''' name.
        ''' </summary>
        Public informativeRate As Double

        Public machineId As String

        Public machinePassword As String

        Public modeOfPayment As String

        Public [operator] As String

        Public organizationId As String

        Public paymentAmount As Double

        Public paymentCurrency As String

        Public paymentIPAddress As String

        ''' <summary>
        ''' Date is a value type, so this element is always present in the request; unset, it
        ''' carries the default Date.
        ''' </summary>
        Public paymentLocalTime As Date

        Public paymentNumber As String

        Public paymentReferenceNumber As String

        Public reserved1 As String

        Public reserved2 As String

        Public reserved3 As String

        Public txCompanyCode As String

        Public txIdentifier As String
    End Class

    ''' <summary>
    ''' This is the result of ElreTraGetTxForPayment; its sender, beneficiary and amount fields are
    ''' what a caller has available before building a PaymentRequest.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("RetrieveResponse", [Namespace]:="urn:ZALMEZO.PaymentV12")>  _
    Public Class RetrieveResponse
        Public beneficiaryAddress1 As String

        Public beneficiaryAddress2 As String

        ''' <summary>
        ''' A Date, so it reads as the default Date rather than Nothing when the reply omits it.
        ''' </summary>
        Public beneficiaryBirthDate As Date

        Public beneficiaryCity As String

        Public beneficiaryColonia As String

        Public beneficiaryCountry As String

        Public beneficiaryFirstName As String

        Public beneficiaryLastName As String

        Public beneficiaryMidName As String

        Public beneficiaryMunicipio As String

        Public beneficiaryName As String

        Public beneficiaryPhone As String

        Public beneficiaryPostalCode As String

        Public beneficiarySecondLastName As String

        Public beneficiaryState As String

        Public messageForReceiver As String

        Public originalPaymentCountry As String

        Public originalPaymentCurrency As String

        Public paymentAmount As Double

        Public paymentCurrency As String

        Public reserved1 As String

        Public reserved2 As String

        Public reserved3 As String

        ''' <summary>
        ''' This comes back alongside the data fields; none of the shown code reads it.
        ''' </summary>
        Public responseCode As String

        Public securityAnswer As String

        Public securityQuestion As String

        Public senderFirstName As String

        Public senderLastName As String

        Public senderMidName As String

        Public senderName As String

        Public senderSecondLastName As String

        ''' <summary>
        ''' A Date value type like the other date fields; it stays at its default if the element is
        ''' absent from the reply.
        ''' </summary>
        Public txCreationDateEST As Date

        Public txIdentifier As String
    End Class

End Namespace
