''' <summary>
''' Holds the transfer details from the retrieve call. Beneficiary and sender names are held both as
''' one full name and as separate parts. The class keeps them independent, so whoever sets one form
''' must also set the other.
''' </summary>
<Serializable()> _
Public Class UFSRetrieveTxResp

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Held as text, so a numeric comparison needs parsing first.
    ''' </summary>
    Private _responseCode_s As String
    Public Function getResponseCode() As String
        Return _responseCode_s
    End Function
    ''' <summary>Possible Response Codes for the transaction Response Code. An API error may be returned (ApiException). Possible errors are:  getErrorCode()-33:pay_tx_not_found // Transaction not found  getErrorCode()-30:pay_tx_already_paid //transaction Already Paid  getErrorCode()-31: pay_tx_reversed //transaction already reversed</summary>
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


    ''' <summary>
    ''' The identifier to send back in the pay request's txIdentifier.
    ''' </summary>
    Private _txId_s As String
    Public Function getTxIdentifier() As String
        Return _txId_s
    End Function
    ''' <summary>The eldavel transaction identifier to be retrieved. The server is responsible for generating this identifier during this Retrieve Transaction Information. This identifier is an alphanumeric of up to 18 characters it will not have any spaces.</summary>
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
    ''' Stored as a Double without rounding. If copied into UFSPayTxReq.setPaymentAmount, it
    ''' goes through unchanged; for example, 250.75 stays 250.75.
    ''' </summary>
    Private _payAmt_d As Double
    Public Function getPaymentAmount() As Double
        Return _payAmt_d
    End Function
    ''' <summary>Amount to pay (in the payment currency). It can have a maximum precision of two decimal digits. It’s whatever is stated in the retrieveTxInfo for REVERSAL, expiration date and rejection date in agency payment types (bank deposit). The function should retrieve the amount also taking into account the special rates or agreed commissions into the combination TXP PLACE IN SRV LG configuration and the agreement OL FUNDING WITHDRAW PLACE IN SRV LG configuration.</summary>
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


    ''' <summary>
    ''' Described as not null, but nothing here enforces that.
    ''' </summary>
    Private _payCurrency_s As String
    Public Function getPaymentCurrency() As String
        Return _payCurrency_s
    End Function
    ''' <summary>The Currency we wish to pay in. Currency has to be previously agreed on in the Operating Locations combination. It cannot be null.</summary>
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
    ''' A full name held separately from the split fields below. Neither is built from the other.
    ''' </summary>
    Private _beneName_s As String
    Public Function getBeneficiaryName() As String
        Return _beneName_s
    End Function
    ''' <summary>Beneficiary Name (sender is let in originalPayTxData). The full name of the beneficiary.</summary>
    Public Sub setBeneficiaryName(ByVal _nm As String)
        _beneName_s = _nm
    End Sub
    Public Property beneficiaryName() As String
        Get
            Return _beneName_s
        End Get
        Set(ByVal value As String)
            _beneName_s = value
        End Set
    End Property

    ''' <summary>
    ''' The 25-character limit and the not-null rule belong to the service. This setter accepts
    ''' longer strings and Nothing.
    ''' </summary>
    Private _beneFirstName_s As String
    Public Function getBeneficiaryFirstName() As String
        Return _beneFirstName_s
    End Function
    ''' <summary>First Name of the Beneficiary (sender is let in originalPayTxData). A string of maximum 25 characters. It cannot be null..</summary>
    Public Sub setBeneficiaryFirstName(ByVal _nm As String)
        _beneFirstName_s = _nm
    End Sub
    Public Property beneficiaryFirstName() As String
        Get
            Return _beneFirstName_s
        End Get
        Set(ByVal value As String)
            _beneFirstName_s = value
        End Set
    End Property

    Private _beneMidName_s As String
    Public Function getBeneficiaryMidName() As String
        Return _beneMidName_s
    End Function
    ''' <summary>Middle Name of the Beneficiary (sender is let in originalPayTxData). A string of maximum 25 characters. It cannot be null.</summary>
    Public Sub setBeneficiaryMidName(ByVal _nm As String)
        _beneMidName_s = _nm
    End Sub
    Public Property beneficiaryMidName() As String
        Get
            Return _beneMidName_s
        End Get
        Set(ByVal value As String)
            _beneMidName_s = value
        End Set
    End Property

    ''' <summary>
    ''' Described as not blank, but an empty string is accepted here.
    ''' </summary>
    Private _beneLastName_s As String
    Public Function getBeneficiaryLastName() As String
        Return _beneLastName_s
    End Function
    ''' <summary>Last Name of the Beneficiary (sender is let in originalPayTxData). A string of maximum 25 characters. It cannot be blank or null.</summary>
    Public Sub setBeneficiaryLastName(ByVal _nm As String)
        _beneLastName_s = _nm
    End Sub
    Public Property beneficiaryLastName() As String
        Get
            Return _beneLastName_s
        End Get
        Set(ByVal value As String)
            _beneLastName_s = value
        End Set
    End Property

    Private _beneSecLastName_s As String
    Public Function getBeneficiarySecondLastName() As String
        Return _beneSecLastName_s
    End Function
    ''' <summary>Second Last Name of the Beneficiary (sender is let in originalPayTxData). A string of maximum 25 characters. It cannot be blank or null.</summary>
    Public Sub setBeneficiarySecondLastName(ByVal _nm As String)
        _beneSecLastName_s = _nm
    End Sub
    Public Property beneficiarySecondLastName() As String
        Get
            Return _beneSecLastName_s
        End Get
        Set(ByVal value As String)
            _beneSecLastName_s = value
        End Set
    End Property

    ''' <summary>
    ''' No 50-character check is made. The limit may also differ by payment channel.
    ''' </summary>
    Private _beneAddr1_s As String
    Public Function getBeneficiaryAddress1() As String
        Return _beneAddr1_s
    End Function
    ''' <summary>Address Line 1 of the Beneficiary (alphanumeric string of max 50 characters, it may change according to the payment channel)</summary>
    Public Sub setBeneficiaryAddress1(ByVal _adr As String)
        _beneAddr1_s = _adr
    End Sub
    Public Property beneficiaryAddress1() As String
        Get
            Return _beneAddr1_s
        End Get
        Set(ByVal value As String)
            _beneAddr1_s = value
        End Set
    End Property

    Private _beneAddr2_s As String
    Public Function getBeneficiaryAddress2() As String
        Return _beneAddr2_s
    End Function
    ''' <summary>Address Line 2 of the Beneficiary (alphanumeric string of max 50 characters, it may change according to the payment channel)</summary>
    Public Sub setBeneficiaryAddress2(ByVal _adr As String)
        _beneAddr2_s = _adr
    End Sub
    Public Property beneficiaryAddress2() As String
        Get
            Return _beneAddr2_s
        End Get
        Set(ByVal value As String)
            _beneAddr2_s = value
        End Set
    End Property

    ''' <summary>
    ''' Like the address lines, this has no length check and may be Nothing.
    ''' </summary>
    Private _beneColony_s As String
    Public Function getBeneficiaryColonia() As String
        Return _beneColony_s
    End Function
    ''' <summary>Colonia of the Beneficiary (alphanumeric string of max 50 characters, it may change according to the payment channel)</summary>
    Public Sub setBeneficiaryColonia(ByVal _col As String)
        _beneColony_s = _col
    End Sub
    Public Property beneficiaryColonia() As String
        Get
            Return _beneColony_s
        End Get
        Set(ByVal value As String)
            _beneColony_s = value
        End Set
    End Property


    Private _beneMunicipal_s As String
    Public Function getBeneficiaryMunicipio() As String
        Return _beneMunicipal_s
    End Function
    ''' <summary>Municipio of the Beneficiary (alphanumeric string of max 50 characters, it may change according to the payment channel)</summary>
    Public Sub setBeneficiaryMunicipio(ByVal _mun As String)
        _beneMunicipal_s = _mun
    End Sub
    Public Property beneficiaryMunicipio() As String
        Get
            Return _beneMunicipal_s
        End Get
        Set(ByVal value As String)
            _beneMunicipal_s = value
        End Set
    End Property


    Private _beneCity_s As String
    Public Function getBeneficiaryCity() As String
        Return _beneCity_s
    End Function
    ''' <summary>City of the Beneficiary (alphanumeric string of max 50 characters, it may change according to the payment channel)</summary>
    Public Sub setBeneficiaryCity(ByVal _city As String)
        _beneCity_s = _city
    End Sub
    Public Property beneficiaryCity() As String
        Get
            Return _beneCity_s
        End Get
        Set(ByVal value As String)
            _beneCity_s = value
        End Set
    End Property


    Private _beneState_s As String
    Public Function getBeneficiaryState() As String
        Return _beneState_s
    End Function
    ''' <summary>State of the beneficiary (alphanumeric string of max 50 characters, it may change according to the payment channel)</summary>
    Public Sub setBeneficiaryState(ByVal _st As String)
        _beneState_s = _st
    End Sub
    Public Property beneficiaryState() As String
        Get
            Return _beneState_s
        End Get
        Set(ByVal value As String)
            _beneState_s = value
        End Set
    End Property


    Private _benePostCode_s As String
    Public Function getBeneficiaryPostalCode() As String
        Return _benePostCode_s
    End Function
    ''' <summary>Postal Code of the Beneficiary (alphanumeric string of max 50 characters, it may change according to the payment channel)</summary>
    Public Sub setBeneficiaryPostalCode(ByVal _code As String)
        _benePostCode_s = _code
    End Sub
    Public Property beneficiaryPostalCode() As String
        Get
            Return _benePostCode_s
        End Get
        Set(ByVal value As String)
            _benePostCode_s = value
        End Set
    End Property


    ''' <summary>
    ''' A two-letter country code is expected. Any string is accepted, and case is not normalised.
    ''' </summary>
    Private _beneCountry_s As String
    Public Function getBeneficiaryCountry() As String
        Return _beneCountry_s
    End Function
    ''' <summary>Country of the beneficiary (country code 2 characters:ISO 3166-1 alph-2). It cannot be blank or null.</summary>
    Public Sub setBeneficiaryCountry(ByVal _country As String)
        _beneCountry_s = _country
    End Sub
    Public Property beneficiaryCountry() As String
        Get
            Return _beneCountry_s
        End Get
        Set(ByVal value As String)
            _beneCountry_s = value
        End Set
    End Property


    Private _benePhone_s As String
    Public Function getBeneficiaryPhone() As String
        Return _benePhone_s
    End Function
    ''' <summary>Phone number of the Beneficiary with the format and restrictions of the beneficiary data Payment Place point.</summary>
    Public Sub setBeneficiaryPhone(ByVal _phone As String)
        _benePhone_s = _phone
    End Sub
    Public Property beneficiaryPhone() As String
        Get
            Return _benePhone_s
        End Get
        Set(ByVal value As String)
            _benePhone_s = value
        End Set
    End Property

    ''' <summary>
    ''' Date cannot be Nothing, so a missing birth date reads as Date.MinValue.
    ''' </summary>
    Private _beneBirthDate_j As Date
    Public Function getBeneficiaryBirthDate() As Date
        Return _beneBirthDate_j
    End Function
    ''' <summary>Beneficiary Birth Date</summary>
    Public Sub setBeneficiaryBirthDate(ByVal _dt As Date)
        _beneBirthDate_j = _dt
    End Sub
    Public Property beneficiaryBirthDate() As Date
        Get
            Return _beneBirthDate_j
        End Get
        Set(ByVal value As Date)
            _beneBirthDate_j = value
        End Set
    End Property

    ''' <summary>
    ''' A full name, kept separate from the split sender fields below.
    ''' </summary>
    Private _senderName_s As String
    Public Function getSenderName() As String
        Return _senderName_s
    End Function
    ''' <summary>Sender Name. The sender of the money, full name of the sender.</summary>
    Public Sub setSenderName(ByVal _nm As String)
        _senderName_s = _nm
    End Sub
    Public Property senderName() As String
        Get
            Return _senderName_s
        End Get
        Set(ByVal value As String)
            _senderName_s = value
        End Set
    End Property

    Private _senderFirstName_s As String
    Public Function getSenderFirstName() As String
        Return _senderFirstName_s
    End Function
    ''' <summary>First Name of the Sender.A String of maximum 25 characters. It cannot be null.</summary>
    Public Sub setSenderFirstName(ByVal _nm As String)
        _senderFirstName_s = _nm
    End Sub
    Public Property senderFirstName() As String
        Get
            Return _senderFirstName_s
        End Get
        Set(ByVal value As String)
            _senderFirstName_s = value
        End Set
    End Property

    Private _senderMidName_s As String
    Public Function getSenderMidName() As String
        Return _senderMidName_s
    End Function
    ''' <summary>Middle Name of the Sender.A String of maximum 25 characters. It cannot be null.</summary>
    Public Sub setSenderMidName(ByVal _name As String)
        _senderMidName_s = _name
    End Sub
    Public Property senderMidName() As String
        Get
            Return _senderMidName_s
        End Get
        Set(ByVal value As String)
            _senderMidName_s = value
        End Set
    End Property

    ''' <summary>
    ''' Described as not blank, but an empty string is accepted here.
    ''' </summary>
    Private _senderLastName_s As String
    Public Function getSenderLastName() As String
        Return _senderLastName_s
    End Function
    ''' <summary>Last Name of the Sender.A String of maximum 25 characters. It cannot be blank or null.</summary>
    Public Sub setSenderLastName(ByVal _name As String)
        _senderLastName_s = _name
    End Sub
    Public Property senderLastName() As String
        Get
            Return _senderLastName_s
        End Get
        Set(ByVal value As String)
            _senderLastName_s = value
        End Set
    End Property

    Private _senderSecondLastName_s As String
    Public Function getSenderSecondLastName() As String
        Return _senderSecondLastName_s
    End Function
    ''' <summary>Second Last Name of the Sender.A String of maximum 25 characters. It cannot be null.</summary>
    Public Sub setSenderSecondLastName(ByVal _name As String)
        _senderSecondLastName_s = _name
    End Sub
    Public Property senderSecondLastName() As String
        Get
            Return _senderSecondLastName_s
        End Get
        Set(ByVal value As String)
            _senderSecondLastName_s = value
        End Set
    End Property

    ''' <summary>
    ''' Separate from paymentCurrency. No conversion between the two happens in this class.
    ''' </summary>
    Private _originalPaymentCurrency_s As String
    Public Function getOriginalPaymentCurrency() As String
        Return _originalPaymentCurrency_s
    End Function
    ''' <summary> The original payment currency when the transaction was done.</summary>
    Public Sub setOriginalPaymentCurrency(ByVal _currency As String)
        _originalPaymentCurrency_s = _currency
    End Sub
    Public Property originalPaymentCurrency() As String
        Get
            Return _originalPaymentCurrency_s
        End Get
        Set(ByVal value As String)
            _originalPaymentCurrency_s = value
        End Set
    End Property


    Private _originalPaymentCountry_s As String
    Public Function getOriginalPaymentCountry() As String
        Return _originalPaymentCountry_s
    End Function
    ''' <summary>The original payment country when the transaction was done.</summary>
    Public Sub setOriginalPaymentCountry(ByVal _country As String)
        _originalPaymentCountry_s = _country
    End Sub
    Public Property originalPaymentCountry() As String
        Get
            Return _originalPaymentCountry_s
        End Get
        Set(ByVal value As String)
            _originalPaymentCountry_s = value
        End Set
    End Property


    ''' <summary>
    ''' Free text with no length rule, and it may be Nothing.
    ''' </summary>
    Private _messageForReceiver_s As String
    Public Function getMessageForReceiver() As String
        Return _messageForReceiver_s
    End Function
    ''' <summary>The original message left by the sender in the transaction (an offline payment).</summary>
    Public Sub setMessageForReceiver(ByVal _msg As String)
        _messageForReceiver_s = _msg
    End Sub
    Public Property messageForReceiver() As String
        Get
            Return _messageForReceiver_s
        End Get
        Set(ByVal value As String)
            _messageForReceiver_s = value
        End Set
    End Property


    ''' <summary>
    ''' For bank deposits the doc gives an empty string, but an unset field is Nothing. Test for
    ''' both before prompting.
    ''' </summary>
    Private _securityQuestion_s As String
    Public Function getSecurityQuestion() As String
        Return _securityQuestion_s
    End Function
    ''' <summary>The Security Question to be asked on the receiver side. In agency payment types (Bank deposits) empty string is returned</summary>
    Public Sub setSecurityQuestion(ByVal _ques As String)
        _securityQuestion_s = _ques
    End Sub
    Public Property securityQuestion() As String
        Get
            Return _securityQuestion_s
        End Get
        Set(ByVal value As String)
            _securityQuestion_s = value
        End Set
    End Property


    ''' <summary>
    ''' The same empty-or-Nothing rule applies. The class does no comparison against the answer a
    ''' cashier types in.
    ''' </summary>
    Private _securityAnswer_s As String
    Public Function getSecurityAnswer() As String
        Return _securityAnswer_s
    End Function
    ''' <summary>The required upon prompt answer. In agency payment types (Bank deposits) empty string is returned</summary>
    Public Sub setSecurityAnswer(ByVal _ans As String)
        _securityAnswer_s = _ans
    End Sub
    Public Property securityAnswer() As String
        Get
            Return _securityAnswer_s
        End Get
        Set(ByVal value As String)
            _securityAnswer_s = value
        End Set
    End Property


    ''' <summary>
    ''' Server time in EST, stored without conversion. It reads as Date.MinValue when it is missing.
    ''' </summary>
    Private _txCreationDateEST_j As Date
    Public Function getTxCreationDateEST() As Date
        Return _txCreationDateEST_j
    End Function
    ''' <summary>Date and time in EST timezone.The transaction sending time (Server time)</summary>
    Public Sub setTxCreationDateEST(ByVal _CreationDate As Date)
        _txCreationDateEST_j = _CreationDate
    End Sub
    Public Property txCreationDateEST() As Date
        Get
            Return _txCreationDateEST_j
        End Get
        Set(ByVal value As Date)
            _txCreationDateEST_j = value
        End Set
    End Property

End Class
