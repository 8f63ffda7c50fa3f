''' <summary>
''' Holds one pay request. Each field can be reached through a get/set method pair and also through
''' a property. Both go to the same private field, so a value set one way reads back the other way.
''' The class is Serializable, and default serialization is keyed on private field names, so
''' renaming a backing field breaks reading data that was serialized before. Nothing here checks
''' lengths, required fields or formats.
''' </summary>
<Serializable()> _
Public Class UFSPayTxReq

    ''' <summary>
    ''' Leaves strings as Nothing, Doubles as 0 and Dates as Date.MinValue until they are set.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The identifier obtained in the retrieve step. It is not compared with anything here.
    ''' </summary>
    Private _txId_s As String
    Public Function getTxIdentifier() As String
        Return _txId_s
    End Function
    ''' <summary>The eldavel transaction identifier to be cashed in. The server is responsible for generating this identifier during the Retrieve Transaction Information. This identifier is also passed to the cashier that identifies the beneficiary before any data is retrieved. It is required for the most cashing options. Beware that Pay Points in some countries do not accept it.</summary>
    Public Sub setTxIdentifier(ByVal _id As String)
        _txId_s = _id
    End Sub
    Public Property txIdentifier() As String
        Get
            Return _txId_s
        End Get
        Set(ByVal value As String)
            _txId_s = value
        End Set
    End Property


    ''' <summary>
    ''' Stored exactly as set, with no rounding. For example, setPaymentAmount(12.345) reads back
    ''' 12.345, and any cut to two decimals happens on the server. As a Double, amounts such as 0.1
    ''' are held only approximately.
    ''' </summary>
    Private _payAmt_d As Double
    Public Function getPaymentAmount() As Double
        Return _payAmt_d
    End Function
    ''' <summary>
    ''' The amount to pay. The system will work with a maximum of two decimal scale. The system will round-up the amount if a bigger scale is sent. If the payment currency has a max scale the system would check this as well.
    ''' </summary>
    Public Sub setPaymentAmount(ByVal _amt As Double)
        _payAmt_d = _amt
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
    ''' <summary>The Currency we are paying in. Currency has to be previously agreed on in the Operating Locations combination.</summary>
    Public Sub setPaymentCurrency(ByVal _currency As String)
        _payCurrency_s = _currency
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
    ''' Kept as a string so that codes like 01 keep their leading zero. No check against the listed
    ''' values is done.
    ''' </summary>
    Private _beneIdType_s As String
    Public Function getBeneficiaryIdType() As String
        Return _beneIdType_s
    End Function
    ''' <summary>Identification type of the beneficiary. Values: 01, 02, 03, 04, 06, 99</summary>
    Public Sub setBeneficiaryIdType(ByVal _type As String)
        _beneIdType_s = _type
    End Sub
    Public Property beneficiaryIdType() As String
        Get
            Return _beneIdType_s
        End Get
        Set(ByVal value As String)
            _beneIdType_s = value
        End Set
    End Property


    Private _beneIdNumber_s As String
    Public Function getBeneficiaryIdNumber() As String
        Return _beneIdNumber_s
    End Function
    ''' <summary>Identification number of the beneficiary. I may contain also the letter that identifies the identification type.</summary>
    Public Sub setBeneficiaryIdNumber(ByVal _id As String)
        _beneIdNumber_s = _id
    End Sub
    Public Property beneficiaryIdNumber() As String
        Get
            Return _beneIdNumber_s
        End Get
        Set(ByVal value As String)
            _beneIdNumber_s = value
        End Set
    End Property


    Private _payRefNumber_s As String
    Public Function getPaymentReferenceNumber() As String
        Return _payRefNumber_s
    End Function
    ''' <summary>Operator entered Reference number for the Transaction</summary>
    Public Sub setPaymentReferenceNumber(ByVal _num As String)
        _payRefNumber_s = _num
    End Sub
    Public Property paymentReferenceNumber() As String
        Get
            Return _payRefNumber_s
        End Get
        Set(ByVal value As String)
            _payRefNumber_s = value
        End Set
    End Property

    ''' <summary>
    ''' Date is a value type, so an unset value reads as Date.MinValue rather than Nothing. The time
    ''' is kept as passed, with no time zone conversion.
    ''' </summary>
    Private _payLocalTime_j As Date
    Public Function getPaymentLocalTime() As Date
        Return _payLocalTime_j
    End Function
    ''' <summary>Date and Time the transaction was paid</summary>
    Public Sub setPaymentLocalTime(ByVal _tm As Date)
        _payLocalTime_j = _tm
    End Sub
    Public Property paymentLocalTime() As Date
        Get
            Return _payLocalTime_j
        End Get
        Set(ByVal value As Date)
            _payLocalTime_j = value
        End Set
    End Property


    Private _comments_s As String
    Public Function getComments() As String
        Return _comments_s
    End Function
    ''' <summary>Operator entered Notes for the transaction</summary>
    Public Sub setComments(ByVal _cmts As String)
        _comments_s = _cmts
    End Sub
    Public Property comments() As String
        Get
            Return _comments_s
        End Get
        Set(ByVal value As String)
            _comments_s = value
        End Set
    End Property


    Private _modePayment_s As String
    Public Function getModeOfPayment() As String
        Return _modePayment_s
    End Function
    ''' <summary>Mode of payment (Where the payment funds is coming from into the cashier, Cash, Check/Draft, Money Order)</summary>
    Public Sub setModeOfPayment(ByVal _md As String)
        _modePayment_s = _md
    End Sub
    Public Property modeOfPayment() As String
        Get
            Return _modePayment_s
        End Get
        Set(ByVal value As String)
            _modePayment_s = value
        End Set
    End Property


    Private _payNumber_s As String
    Public Function getPaymentNumber() As String
        Return _payNumber_s
    End Function
    ''' <summary>Check or money order number</summary>
    Public Sub setPaymentNumber(ByVal _num As String)
        _payNumber_s = _num
    End Sub
    Public Property paymentNumber() As String
        Get
            Return _payNumber_s
        End Get
        Set(ByVal value As String)
            _payNumber_s = value
        End Set
    End Property


    ''' <summary>
    ''' Although it is described as compulsory, Nothing or an empty string is accepted here.
    ''' </summary>
    Private _payIPAdd_s As String
    Public Function getPaymentIPAddress() As String
        Return _payIPAdd_s
    End Function
    ''' <summary>Compulsory: Ip address where the transaction is being entered from the originating location, used for fraud prevention</summary>
    Public Sub setPaymentIPAddress(ByVal _ip As String)
        _payIPAdd_s = _ip
    End Sub
    Public Property paymentIPAddress() As String
        Get
            Return _payIPAdd_s
        End Get
        Set(ByVal value As String)
            _payIPAdd_s = value
        End Set
    End Property


    Private _companyId_s As String
    Public Function getCompanyId() As String
        Return _companyId_s
    End Function
    ''' <summary>company Id or code</summary>
    Public Sub setCompanyId(ByVal _id As String)
        _companyId_s = _id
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
    Public Sub setBranchId(ByVal _id As String)
        _branchId_s = _id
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
    Public Sub setOperator(ByVal _opr As String)
        _operator_s = _opr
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
    ''' Copied unchanged from the retrieve answer. This class neither decrypts nor checks it.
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


    ''' <summary>
    ''' Left unset, this reads as 0, and a Double cannot tell an unset value from zero.
    ''' </summary>
    Private _informativeRate_d As Double
    Public Function getInformativeRate() As Double
        Return _informativeRate_d
    End Function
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
End Class
