' Stand-in for the remittance network's services that the payment client of parts 003/008/009
' reaches (SOAP 1.1 RPC/encoded, as its proxies in 008 send them): Payment_V_1_2 retrieves, pays and
' reverses the network's remittances; Login changes a machine's password. A machine whose password
' is not the one the network holds, or that must change it, is answered 10105001 (schema remesas_red).
Imports System.Xml.Serialization

Namespace Eldavel

    <SoapRpcService(RoutingStyle:=SoapServiceRoutingStyle.RequestElement)>
    <WebService(Namespace:=Payment_V_1_2.NS)>
    Public Class Payment_V_1_2
        Inherits WebService
        Public Const NS As String = "http://203.0.113.10:48700/axis/services/Payment_V_1_2"

        ' Whether the network takes the machine's password.
        Private Shared Function Accepted(ByVal machineId As String, ByVal password As String) As Boolean
            Return Db.Row("select 1 from remesas_red.maquina where machine_id = @p0 and password = @p1 and not cambiar", machineId, password) IsNot Nothing
        End Function

        ' A remittance by its number; the bank puts its code (1301) before it when it asks for one.
        Private Shared Function Remittance(ByVal identifier As String) As Dictionary(Of String, Object)
            Return Db.Row("select * from remesas_red.remesa where tx_identifier = @p0 or '1301' || tx_identifier = @p0", If(identifier, "").Trim())
        End Function

        <WebMethod(), SoapRpcMethod("", RequestNamespace:=NS, ResponseNamespace:=NS)>
        Public Function ElreTraGetTxForPayment(ByVal retRequest As RetrieveRequest) As <SoapElement("retResponse")> RetrieveResponse
            If Not Accepted(retRequest.machineId, retRequest.machinePassword) Then Return New RetrieveResponse With {.responseCode = "10105001"}
            Dim r = Remittance(retRequest.txIdentifier)
            If r Is Nothing Then Return New RetrieveResponse With {.responseCode = "10204001"}
            If CStr(r("status")) = "P" Then Return New RetrieveResponse With {.responseCode = "10204002"}
            Return New RetrieveResponse With {.responseCode = "00000000", .txIdentifier = CStr(r("tx_identifier")), .senderName = CStr(r("sender_name")),
                .beneficiaryName = CStr(r("beneficiary_name")), .beneficiaryAddress1 = CStr(r("address")), .beneficiaryPhone = CStr(r("phone")),
                .beneficiaryCity = CStr(r("city")), .beneficiaryMunicipio = CStr(r("municipio")), .beneficiaryState = CStr(r("state")),
                .beneficiaryCountry = CStr(r("country")), .paymentAmount = CDbl(r("amount")), .paymentCurrency = CStr(r("currency"))}
        End Function

        ' Pays a remittance in its currency (dollars may be named USD) and amount to an identified beneficiary.
        <WebMethod(), SoapRpcMethod("", RequestNamespace:=NS, ResponseNamespace:=NS)>
        Public Function ElreTraPayTx(ByVal payRequest As PaymentRequest) As <SoapElement("payResponse")> PaymentResponse
            If Not Accepted(payRequest.machineId, payRequest.machinePassword) Then Return New PaymentResponse With {.responseCode = "10105001"}
            Dim r = Remittance(payRequest.txIdentifier)
            Dim code As String = "00000000"
            If r Is Nothing Then
                code = "10204001"
            ElseIf CStr(r("status")) = "P" Then
                code = "10204016"
            ElseIf CStr(r("currency")) <> If(payRequest.paymentCurrency = "USD", "DLS", payRequest.paymentCurrency) Then
                code = "10204021"
            ElseIf String.IsNullOrWhiteSpace(payRequest.beneficiaryIdNumber) Then
                code = "10204013"
            ElseIf CDec(payRequest.paymentAmount) <> CDec(r("amount")) Then
                code = "10204017"
            End If
            If code <> "00000000" Then Return New PaymentResponse With {.responseCode = code}
            Dim paid = Db.Row("update remesas_red.remesa set status = 'P', receipt = 'R' || nextval('remesas_red.recibo'), reference = @p1, beneficiary_id = @p2, paid = localtimestamp " &
                              "where tx_identifier = @p0 returning receipt", r("tx_identifier"), payRequest.paymentReferenceNumber, payRequest.beneficiaryIdNumber)
            Return New PaymentResponse With {.responseCode = code, .paymentReceiptNumber = CStr(paid("receipt")), .paymentTxIdentifier = CStr(r("tx_identifier")),
                .paymentAmount = payRequest.paymentAmount, .paymentCurrency = payRequest.paymentCurrency, .serverPaymentTime = Date.Now}
        End Function

        ' Undoes the payment of a remittance (found by its number).
        <WebMethod(), SoapRpcMethod("", RequestNamespace:=NS, ResponseNamespace:=NS)>
        Public Function ElreTraReversePayment(ByVal reversePayRequest As ReversePaymentRequest) As <SoapElement("reversePayResponse")> ReversePaymentResponse
            If Not Accepted(reversePayRequest.machineId, reversePayRequest.machinePassword) Then Return New ReversePaymentResponse With {.responseCode = "10105001"}
            Dim r = Db.Row("update remesas_red.remesa set status = 'D', receipt = null, reference = null, beneficiary_id = null, paid = null " &
                           "where tx_identifier = @p0 and status = 'P' returning tx_identifier", If(reversePayRequest.txIdentifier, "").Trim())
            If r Is Nothing Then Return New ReversePaymentResponse With {.responseCode = "10204001"}
            Return New ReversePaymentResponse With {.responseCode = "00000000", .reversalReceiptNumber = "V" & Db.Row("select nextval('remesas_red.recibo') as n")("n").ToString(),
                .txIdentifier = CStr(r("tx_identifier")), .paymentAmount = reversePayRequest.paymentAmount, .paymentCurrency = reversePayRequest.paymentCurrency}
        End Function
    End Class

    <SoapRpcService(RoutingStyle:=SoapServiceRoutingStyle.RequestElement)>
    <WebService(Namespace:=Login.NS)>
    Public Class Login
        Inherits WebService
        Public Const NS As String = "http://203.0.113.10:48700/axis/services/Login"

        ' Takes the new password of a machine that gives its current one.
        <WebMethod(), SoapRpcMethod("", RequestNamespace:=NS, ResponseNamespace:=NS)>
        Public Function ElreTraChangePassword(ByVal req As ChangePasswordRequest) As <SoapElement("resp")> Response
            Dim changed = Db.Row("update remesas_red.maquina set password = @p2, cambiar = false where machine_id = @p0 and password = @p1 returning machine_id",
                                 req.machineId, req.oldPassword, req.newPassword)
            Return New Response With {.responseCode = If(changed Is Nothing, "10105002", "00000000")}
        End Function
    End Class

    <SoapType("RetrieveRequest", [Namespace]:="urn:ZALMEZO.PaymentV12")>
    Public Class RetrieveRequest
        Public machineId As String, machinePassword As String, txIdentifier As String
    End Class

    <SoapType("RetrieveResponse", [Namespace]:="urn:ZALMEZO.PaymentV12")>
    Public Class RetrieveResponse
        Public beneficiaryAddress1 As String, beneficiaryCity As String, beneficiaryCountry As String, beneficiaryMunicipio As String, beneficiaryName As String
        Public beneficiaryPhone As String, beneficiaryState As String, paymentAmount As Double, paymentCurrency As String, responseCode As String
        Public senderName As String, txIdentifier As String
    End Class

    <SoapType("PaymentRequest", [Namespace]:="urn:ZALMEZO.PaymentV12")>
    Public Class PaymentRequest
        Public beneficiaryIdNumber As String, machineId As String, machinePassword As String, paymentAmount As Double, paymentCurrency As String
        Public paymentReferenceNumber As String, txIdentifier As String
    End Class

    <SoapType("PaymentResponse", [Namespace]:="urn:ZALMEZO.PaymentV12")>
    Public Class PaymentResponse
        Public paymentAmount As Double, paymentCurrency As String, paymentReceiptNumber As String, paymentTxIdentifier As String, responseCode As String
        Public serverPaymentTime As Date
    End Class

    <SoapType("ReversePaymentRequest", [Namespace]:="urn:ZALMEZO.PaymentV12")>
    Public Class ReversePaymentRequest
        Public machineId As String, machinePassword As String, paymentAmount As Double, paymentCurrency As String, txIdentifier As String
    End Class

    <SoapType("ReversePaymentResponse", [Namespace]:="urn:ZALMEZO.PaymentV12")>
    Public Class ReversePaymentResponse
        Public paymentAmount As Double, paymentCurrency As String, responseCode As String, reversalReceiptNumber As String, txIdentifier As String
    End Class

    <SoapType("ChangePasswordRequest", [Namespace]:="urn:ZALMEZO.Login")>
    Public Class ChangePasswordRequest
        Public machineId As String, newPassword As String, oldPassword As String
    End Class

    <SoapType("Response", [Namespace]:="urn:ZALMEZO.Login")>
    Public Class Response
        Public responseCode As String
    End Class

End Namespace
