''' <summary>
''' Holds the lookup for a transfer before it is paid.
''' </summary>
<Serializable()> _
Public Class UFSRetrieveTxReq

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Described as at most 18 characters with no spaces. It is neither trimmed nor checked here,
    ''' so stray spaces are sent as they are.
    ''' </summary>
    Private _txIdentifier_s As String
    Public Function getTxIdentifier() As String
        Return _txIdentifier_s
    End Function
    ''' <summary> The eldavel transaction identifier to be retrieved. The server is responsible for generating this identifier during this Retrieve Transaction Information. This identifier is an alphanumeric of up to 18 characters it will not have any spaces.</summary>
    Public Sub setTxIdentifier(ByVal _id As String)
        _txIdentifier_s = _id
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
    ''' Described as required, but Nothing is accepted. The same holds for companyId, branchId and
    ''' operator below.
    ''' </summary>
    Private _paymentCurrency_s As String
    Public Function getPaymentCurrency() As String
        Return _paymentCurrency_s
    End Function
    ''' <summary>The Currency we wish to pay in. Currency has to be previously agreed on in the Operating Locations combination. It cannot be null.</summary>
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

    Private _companyId_s As String
    Public Function getCompanyId() As String
        Return _companyId_s
    End Function
    ''' <summary>The Company requesting the retrieve transaction. This field cannot be null.</summary>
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
    ''' <summary>The Branch requesting the retrieve transaction. This field cannot be blank or null.</summary>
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
    ''' <summary>The operator or user retrieving the transaction. This field cannot be null.</summary>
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


    Private _txCompanyCode_s As String
    Public Function getTxCompanyCode() As String
        Return _txCompanyCode_s
    End Function
    ''' <summary>The encrypted company code.</summary>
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
    ''' Used when the security answers are not included in the request. Nothing here requires either
    ''' this or the answers to be present.
    ''' </summary>
    Private _securityPassword_s As String
    Public Function getSecurityPassword() As String
        Return _securityPassword_s
    End Function
    ''' <summary> The password of the opposite Payment Point in the case that the Professional or Personal Data answers are not to be included in the request. The cashier prompts the beneficiary for this passwords.</summary>
    Public Sub setSecurityPassword(ByVal _pwd As String)
        _securityPassword_s = _pwd
    End Sub
    Public Property securityPassword() As String
        Get
            Return _securityPassword_s
        End Get
        Set(ByVal value As String)
            _securityPassword_s = value
        End Set
    End Property


End Class
