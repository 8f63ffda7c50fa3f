''' <summary>
''' Holds one reversal request. The receipt number and the transaction identifier point at the
''' payment to undo. Amount and currency are described as not needed for a reversal.
''' </summary>
<Serializable()> _
Public Class UFSReversePaymentReq

    Public Sub New()

    End Sub
    
    ''' <summary>
    ''' Taken from getPaymentReceiptNumber of the pay answer. The 25-character limit is not enforced
    ''' by this setter.
    ''' </summary>
    Private _paymentReceiptNumber_s As String
    Public Function getPaymentReceiptNumber() As String
        Return _paymentReceiptNumber_s
    End Function
    ''' <summary>The system generated receipt number from the paytx response. A String of maximumu 25 characters.(null in case of rev tx)</summary>
    Public Sub setPaymentReceiptNumber(ByVal _receiptNum As String)
        _paymentReceiptNumber_s = _receiptNum
    End Sub
    Public Property paymentReceiptNumber() As String
        Get
            Return _paymentReceiptNumber_s
        End Get
        Set(ByVal value As String)
            _paymentReceiptNumber_s = value
        End Set
    End Property


    ''' <summary>
    ''' The 25-character limit is not enforced here either, and spaces are not trimmed.
    ''' </summary>
    Private _txIdentifier_s As String
    Public Function getTxIdentifier() As String
        Return _txIdentifier_s
    End Function
    ''' <summary>The System transaction Identifier returned in the retrieveTxInfo  a string of a maximum 25 characters.</summary>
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
    ''' Expected to be a code from the reversedReasons lookup list. Nothing here checks it against
    ''' that list.
    ''' </summary>
    Private _reasonForReversal_s As String
    Public Function getReasonForReversal() As String
        Return _reasonForReversal_s
    End Function
    ''' <summary>Operator entered Reason For Reversal for the transaction. Data Set of Lookup List: reversedReasons. The code is the id attribute, the value is the tex element of the data element in: /cashiers/cashingOptions/data[@code='reversedReasons']/lst/set[@code='reversedReasons]/dat . For lack of the corresponding row in the table of fraud, when trx with the specified id is not reversed before, as well as a state of Trx. Statuses permitting cancelation on both sides – paid and non – paid (pay/not pay): /transactions/transaction/status/code[@value_type='canceled'])</summary>
    Public Sub setReasonForReversal(ByVal _reason As String)
        _reasonForReversal_s = _reason
    End Sub
    Public Property reasonForReversal() As String
        Get
            Return _reasonForReversal_s
        End Get
        Set(ByVal value As String)
            _reasonForReversal_s = value
        End Set
    End Property


    ''' <summary>
    ''' If it is left unset, this goes out as 0 rather than absent, because a Double cannot be
    ''' Nothing.
    ''' </summary>
    Private _paymentAmount_d As Double
    Public Function getPaymentAmount() As Double
        Return _paymentAmount_d
    End Function
    ''' <summary>The amount to pay. The system will work with a maximum of two decimal scale. The system will round-up the amount if a bigger scale is sent. If the payment currency has a max scale the system would check this as well. In case of reversal transaction this is not necessary.</summary>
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


    ''' <summary>
    ''' May stay Nothing when it is not needed for the reversal.
    ''' </summary>
    Private _paymentCurrency_s As String
    Public Function getPaymentCurrency() As String
        Return _paymentCurrency_s
    End Function
    ''' <summary>The Currency we are paying in. Currency has to be previously agreed on in the Operating Locations combination. In case of reversal transaction this is not necessary.</summary>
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


    Private _reversalReferenceNumber_s As String
    Public Function getReversalReferenceNumber() As String
        Return _reversalReferenceNumber_s
    End Function
    ''' <summary>Operator entered Reference number for the Reversal</summary>
    Public Sub setReversalReferenceNumber(ByVal _num As String)
        _reversalReferenceNumber_s = _num
    End Sub
    Public Property reversalReferenceNumber() As String
        Get
            Return _reversalReferenceNumber_s
        End Get
        Set(ByVal value As String)
            _reversalReferenceNumber_s = value
        End Set
    End Property


    ''' <summary>
    ''' Date.MinValue until set. The time is stored as passed, without conversion.
    ''' </summary>
    Private _reversalLocalTime_s As Date
    Public Function getReversalLocalTime() As Date
        Return _reversalLocalTime_s
    End Function
    ''' <summary>Date and Time the payment transaction was reversed.</summary>
    Public Sub setReversalLocalTime(ByVal _localTime As Date)
        _reversalLocalTime_s = _localTime
    End Sub
    Public Property reversalLocalTime() As Date
        Get
            Return _reversalLocalTime_s
        End Get
        Set(ByVal value As Date)
            _reversalLocalTime_s = value
        End Set
    End Property


    Private _comments_s As String
    Public Function getComments() As String
        Return _comments_s
    End Function
    ''' <summary>Operator entered Notes for the reversal transaction</summary>
    Public Sub setComments(ByVal _comments As String)
        _comments_s = _comments
    End Sub
    Public Property comments() As String
        Get
            Return _comments_s
        End Get
        Set(ByVal value As String)
            _comments_s = value
        End Set
    End Property


    ''' <summary>
    ''' Of the requests here, only this one carries an organization id. The pay request has only
    ''' companyId and branchId.
    ''' </summary>
    Private _organizationId_s As String
    Public Function getOrganizationId() As String
        Return _organizationId_s
    End Function
    ''' <summary>organization Id or code</summary>
    Public Sub setOrganizationId(ByVal _oid As String)
        _organizationId_s = _oid
    End Sub
    Public Property organizationId() As String
        Get
            Return _organizationId_s
        End Get
        Set(ByVal value As String)
            _organizationId_s = value
        End Set
    End Property


    Private _companyId_s As String
    Public Function getCompanyId() As String
        Return _companyId_s
    End Function
    ''' <summary>company Id or code</summary>
    Public Sub setCompanyId(ByVal _cid As String)
        _companyId_s = _cid
    End Sub
    Public Property companyId() As String
        Get
            Return _companyId_s
        End Get
        Set(ByVal value As String)
            _companyId_s = value
        End Set
    End Property


    Private _branchId_s As String
    Public Function getBranchId() As String
        Return _branchId_s
    End Function
    ''' <summary>branch Id or code</summary>
    Public Sub setBranchId(ByVal _bid As String)
        _branchId_s = _bid
    End Sub
    Public Property branchId() As String
        Get
            Return _branchId_s
        End Get
        Set(ByVal value As String)
            _branchId_s = value
        End Set
    End Property


    Private _operator_s As String
    Public Function getOperator() As String
        Return _operator_s
    End Function
    ''' <summary>Users identifier been an operator or customer</summary>
    Public Sub setOperator(ByVal _operator As String)
        _operator_s = _operator
    End Sub
    ''' <summary>
    ''' Bracketed because Operator is a reserved word in Visual Basic.
    ''' </summary>
    Public Property [operator]() As String
        Get
            Return _operator_s
        End Get
        Set(ByVal value As String)
            _operator_s = value
        End Set
    End Property


    ''' <summary>
    ''' The same value sent in the pay request, passed through untouched.
    ''' </summary>
    Private _txCompanyCode_s As String
    Public Function getTxCompanyCode() As String
        Return _txCompanyCode_s
    End Function
    ''' <summary>Pass the value that retrieved in txCompanyCode in the response of RetrieveTXInfo API. This is an encrypted string.</summary>
    Public Sub setTxCompanyCode(ByVal _code As String)
        _txCompanyCode_s = _code
    End Sub
    Public Property txCompanyCode() As String
        Get
            Return _txCompanyCode_s
        End Get
        Set(ByVal value As String)
            _txCompanyCode_s = value
        End Set
    End Property

End Class
