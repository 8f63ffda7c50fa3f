''' <summary>
''' Holds the pay answer. It uses the same paired method and property access over one private field
''' as the request classes.
''' </summary>
<Serializable()> _
Public Class UFSPayTxResp

    Public Sub New()

    End Sub
    
    Private _informativeRate_d As Double
    Public Function getInformativeRate() As Double
        Return _informativeRate_d
    End Function
    ''' <summary>The estimated settlement rate. Only informative</summary>
    Public Sub setInformativeRate(ByVal d As Double)
        _informativeRate_d = d
    End Sub
    Public Property informativeRate() As Double
        Get
            Return _informativeRate_d
        End Get
        Set(ByVal value As Double)
            _informativeRate_d = value
        End Set
    End Property


    ''' <summary>
    ''' Kept as received, with no rounding applied in this class.
    ''' </summary>
    Private _payAmt_d As Double
    Public Function getPaymentAmount() As Double
        Return _payAmt_d
    End Function
    ''' <summary>The amount to pay. The system will work with a maximum of two decimal scale. The system will round-up the amount if a bigger scale is sent.</summary>
    Public Sub setPaymentAmount(ByVal d As Double)
        _payAmt_d = d
    End Sub
    Public Property paymentAmount() As Double
        Get
            Return _payAmt_d
        End Get
        Set(ByVal value As Double)
            _payAmt_d = value
        End Set
    End Property


    Private _payCurrency_s As String
    Public Function getPaymentCurrency() As String
        Return _payCurrency_s
    End Function
    ''' <summary>The payment currency</summary>
    Public Sub setPaymentCurrency(ByVal _paymentCurrency As String)
        _payCurrency_s = _paymentCurrency
    End Sub
    Public Property paymentCurrency() As String
        Get
            Return _payCurrency_s
        End Get
        Set(ByVal value As String)
            _payCurrency_s = value
        End Set
    End Property


    ''' <summary>
    ''' Held as text, so a numeric comparison needs parsing first.
    ''' </summary>
    Private _responseCode_s As String
    Public Function getResponseCode() As String
        Return _responseCode_s
    End Function
    ''' <summary>Possible Response Codes for the transaction Response Code. An API error may be returned (ApiException). The ErrorCode attribute contains a numeric value identifying the specific error. Possible errors are:  getErrorCode()-99:exception_pay_tx//not possible to pay the transaction  getErrorCode()-23:account_suspended // the OL gateway is not available  getErrorCode()-30:Transaction not found Or Transaction already reversed or Already Paid</summary>
    Public Sub setResponseCode(ByVal _code As String)
        _responseCode_s = _code
    End Sub
    Public Property responseCode() As String
        Get
            Return _responseCode_s
        End Get
        Set(ByVal value As String)
            _responseCode_s = value
        End Set
    End Property


    Private _payTxId_s As String
    Public Function getPaymentTxIdentifier() As String
        Return _payTxId_s
    End Function
    ''' <summary>The System Transaction Identifier returned by the Eldavel System</summary>
    Public Sub setPaymentTxIdentifier(ByVal _id As String)
        _payTxId_s = _id
    End Sub
    Public Property paymentTxIdentifier() As String
        Get
            Return _payTxId_s
        End Get
        Set(ByVal value As String)
            _payTxId_s = value
        End Set
    End Property


    Private _payRctNum_s As String
    Public Function getPaymentReceiptNumber() As String
        Return _payRctNum_s
    End Function
    ''' <summary>An internal System Tracking Identifier to be used with Pay Transactions.</summary>
    Public Sub setPaymentReceiptNumber(ByVal _num As String)
        _payRctNum_s = _num
    End Sub
    Public Property paymentReceiptNumber() As String
        Get
            Return _payRctNum_s
        End Get
        Set(ByVal value As String)
            _payRctNum_s = value
        End Set
    End Property


    ''' <summary>
    ''' Server time in EST, stored without conversion. Convert it before comparing with a cashier's
    ''' local time.
    ''' </summary>
    Private _serverPaymentTime_j As Date
    Public Function getServerPaymentTime() As Date
        Return _serverPaymentTime_j
    End Function
    ''' <summary>The System Payment Time in EST timezone. (Server time)</summary>
    Public Sub setServerPaymentTime(ByVal _ServerPaymentTime As Date)
        _serverPaymentTime_j = _ServerPaymentTime
    End Sub
    Public Property serverPaymentTime() As Date
        Get
            Return _serverPaymentTime_j
        End Get
        Set(ByVal value As Date)
            _serverPaymentTime_j = value
        End Set
    End Property


    ''' <summary>
    ''' A Double cannot hold null, so a missing settlement amount reads as 0. To tell 0 apart from
    ''' "not settled yet", check settlementCurrency as well.
    ''' </summary>
    Private _settlementAmount_d As Double
    Public Function getSettlementAmount() As Double
        Return _settlementAmount_d
    End Function
    ''' <summary>A null value is passed if the settlement isn't done yet (the funding and the bank account were not selected). If it's filled (not NULL), it will be the actual settlement amount.</summary>
    Public Sub setSettlementAmount(ByVal d As Double)
        _settlementAmount_d = d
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
    ''' As a string this can stay Nothing, which makes it the field to test for "not settled yet".
    ''' </summary>
    Private _settlementCurrency_s As String
    Public Function getSettlementCurrency() As String
        Return _settlementCurrency_s
    End Function
    ''' <summary>A null value is passed if the settlement isn't done yet (the funding and the bank account were not selected). If it's filled (not NULL), it will be the actual settlement currency.</summary>
    Public Sub setSettlementCurrency(ByVal _SettlementCurrency As String)
        _settlementCurrency_s = _SettlementCurrency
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
    ''' Date cannot hold null either, so an unsettled answer reads as Date.MinValue.
    ''' </summary>
    Private _settlementDateEST_j As Date
    Public Function getSettlementDateEST() As Date
        Return _settlementDateEST_j
    End Function
    ''' <summary>A null value is passed if the settlement isn't done yet (the funding and the bank account were not selected). If it's filled (not NULL), it will be the actual settlement Date in EST Timezone (Server Time)</summary>
    Public Sub setSettlementDateEST(ByVal _SettlementDateEST As Date)
        _settlementDateEST_j = _SettlementDateEST
    End Sub
    Public Property settlementDateEST() As Date
        Get
            Return _settlementDateEST_j
        End Get
        Set(ByVal value As Date)
            _settlementDateEST_j = value
        End Set
    End Property

End Class
