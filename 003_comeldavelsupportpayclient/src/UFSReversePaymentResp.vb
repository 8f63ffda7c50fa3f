''' <summary>
''' Holds the reversal answer. It mirrors the pay answer but carries a reversal receipt number and
''' time in place of the payment ones.
''' </summary>
<Serializable()> _
Public Class UFSReversePaymentResp

    Public Sub New()

    End Sub
    
    ''' <summary>
    ''' Held as text, so a numeric comparison needs parsing first.
    ''' </summary>
    Private _responseCode_s As String
    Public Function getResponseCode() As String
        Return _responseCode_s
    End Function
    ''' <summary>Possible Response Codes for the transaction Response Code. An API error may be returned (ApiException). The ErrorCode attribute contains a numeric value identifying the specific error. Possible errors are:  getErrorCode()-100:exception_reverse_tx //not possible to pay the transaction</summary>
    Public Sub setResponseCode(ByVal _responseCode As String)
        _responseCode_s = _responseCode
    End Sub
    Public Property responseCode() As String
        Get
            Return _responseCode_s
        End Get
        Set(ByVal value As String)
            _responseCode_s = value
        End Set
    End Property


    ''' <summary>
    ''' Kept as received, with no rounding applied in this class.
    ''' </summary>
    Private _paymentAmount_d As Double
    Public Function getPaymentAmount() As Double
        Return _paymentAmount_d
    End Function
    ''' <summary>The amount to pay. The system will work with a maximum of two decimal scale. The system will round-up the amount if a bigger scale is sent.</summary>
    Public Sub setPaymentAmount(ByVal _amount As Double)
        _paymentAmount_d = _amount
    End Sub
    Public Property paymentAmount() As Double
        Get
            Return _paymentAmount_d
        End Get
        Set(ByVal value As Double)
            _paymentAmount_d = value
        End Set
    End Property


    Private _paymentCurrency_s As String
    Public Function getPaymentCurrency() As String
        Return _paymentCurrency_s
    End Function
    ''' <summary>The Currency we are paying in. Currency has to be previously agreed on in the Operating Locations combination.</summary>
    Public Sub setPaymentCurrency(ByVal _currency As String)
        _paymentCurrency_s = _currency
    End Sub
    Public Property paymentCurrency() As String
        Get
            Return _paymentCurrency_s
        End Get
        Set(ByVal value As String)
            _paymentCurrency_s = value
        End Set
    End Property


    ''' <summary>
    ''' Stored apart from the payment receipt number sent in the request. The class does not link
    ''' the two.
    ''' </summary>
    Private _reversalReceiptNumber_s As String
    Public Function getReversalReceiptNumber() As String
        Return _reversalReceiptNumber_s
    End Function
    ''' <summary>An internal System Tracking Identifier to be used with Pay Transactions.</summary>
    Public Sub setReversalReceiptNumber(ByVal _receiptNum As String)
        _reversalReceiptNumber_s = _receiptNum
    End Sub
    Public Property reversalReceiptNumber() As String
        Get
            Return _reversalReceiptNumber_s
        End Get
        Set(ByVal value As String)
            _reversalReceiptNumber_s = value
        End Set
    End Property


    Private _txIdentifier_s As String
    Public Function getTxIdentifier() As String
        Return _txIdentifier_s
    End Function
    ''' <summary>The system generated transaction identifier which was passed in the pay transaction API.</summary>
    Public Sub setTxIdentifier(ByVal _tid As String)
        _txIdentifier_s = _tid
    End Sub
    Public Property txIdentifier() As String
        Get
            Return _txIdentifier_s
        End Get
        Set(ByVal value As String)
            _txIdentifier_s = value
        End Set
    End Property


    ''' <summary>
    ''' Server time in EST, stored as given. It reads as Date.MinValue when it is not set.
    ''' </summary>
    Private _serverReversalTime_s As Date
    Public Function getServerReversalTime() As Date
        Return _serverReversalTime_s
    End Function
    ''' <summary>The System Payment Time in EST timezone. (Server time)</summary>
    Public Sub setServerReversalTime(ByVal _reversalTime As Date)
        _serverReversalTime_s = _reversalTime
    End Sub
    Public Property serverReversalTime() As Date
        Get
            Return _serverReversalTime_s
        End Get
        Set(ByVal value As Date)
            _serverReversalTime_s = value
        End Set
    End Property


    ''' <summary>
    ''' As in the pay answer, a missing settlement amount reads as 0 because a Double cannot be
    ''' null.
    ''' </summary>
    Private _settlementAmount_d As Double
    Public Function getSettlementAmount() As Double
        Return _settlementAmount_d
    End Function
    ''' <summary>A null value is passed if the settlement isn't done yet (the funding and the bank account were not selected). If it's filled (not NULL), it will be the actual settlement amount.</summary>
    Public Sub setSettlementAmount(ByVal _amount As Double)
        _settlementAmount_d = _amount
    End Sub
    Public Property settlementAmount() As Double
        Get
            Return _settlementAmount_d
        End Get
        Set(ByVal value As Double)
            _settlementAmount_d = value
        End Set
    End Property


    ''' <summary>
    ''' Nothing here is the reliable sign that no settlement has been made yet.
    ''' </summary>
    Private _settlementCurrency_s As String
    Public Function getSettlementCurrency() As String
        Return _settlementCurrency_s
    End Function
    ''' <summary>A null value is passed if the settlement isn't done yet (the funding and the bank account were not selected). If it's filled (not NULL), it will be the actual settlement currency.</summary>
    Public Sub setSettlementCurrency(ByVal _currency As String)
        _settlementCurrency_s = _currency
    End Sub
    Public Property settlementCurrency() As String
        Get
            Return _settlementCurrency_s
        End Get
        Set(ByVal value As String)
            _settlementCurrency_s = value
        End Set
    End Property


    ''' <summary>
    ''' Reads as Date.MinValue when no settlement has been made.
    ''' </summary>
    Private _settlementDateEST_s As Date
    Public Function getSettlementDateEST() As Date
        Return _settlementDateEST_s
    End Function
    ''' <summary>A null value is passed if the settlement isn't done yet (the funding and the bank account were not selected). If it's filled (not NULL), it will be the actual settlement Date in EST Timezone (Server Time)</summary>
    Public Sub setSettlementDateEST(ByVal _settlementDate As Date)
        _settlementDateEST_s = _settlementDate
    End Sub
    Public Property settlementDateEST() As Date
        Get
            Return _settlementDateEST_s
        End Get
        Set(ByVal value As Date)
            _settlementDateEST_s = value
        End Set
    End Property

End Class
