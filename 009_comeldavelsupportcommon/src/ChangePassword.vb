' Changes a machine's password with a remote login service through one shared instance.
' getInstance builds that instance once, taking organization, company and machine ids from its
' arguments or from config defaults, and reading the login URL suffix from config. A caller sets
' OldPassword, BranchId and UserId, then calls changePassword. That call checks the stored,
' decrypted machine password against OldPassword and sends a request carrying a newly generated
' password. It stores the new password only when the reply code counts as success or warning, and
' ErrorCode then holds that reply code.
Option Explicit On
Option Strict On

Imports com.eldavel.support.util
Imports com.eldavel.support.communication

Public Class ChangePassword

    ''' <summary>
    ''' Config key whose value becomes the URL suffix of each change-password messenger.
    ''' </summary>
    Public Shared LOGIN_URL_PROP As String = "LOGIN_API_URL_SUFFIX"
    ''' <summary>
    ''' These config keys are read by getProperty only when the matching constructor argument is
    ''' Nothing.
    ''' </summary>
    Public Shared DEFAULT_ORGANIZATION_ID As String = "DEFAULT_ORGANIZATION_ID"
    Public Shared DEFAULT_COMPANY_ID As String = "DEFAULT_COMPANY_ID"
    Public Shared DEFAULT_MACHINE_ID As String = "DEFAULT_MACHINE_ID"
    ''' <summary>
    ''' Reply code for full success, and also the value ErrorCode keeps after a call that sends
    ''' nothing.
    ''' </summary>
    Public Shared SUCCESS_RESPONSE As String = "00000000"

    ''' <summary>
    ''' Compared with characters 3 and 4 of a reply code; although typed as Object, Equals compares
    ''' it with the two-character String by value.
    ''' </summary>
    Public Shared WARNING_INDICATOR As Object = "02"

    ''' <summary>
    ''' Inclusive bounds on a decrypted password's length; a length outside them is treated as
    ''' corrupt.
    ''' </summary>
    Private Shared MIN_PASSWORD_LENGTH As Integer = 8
    Private Shared MAX_PASSWORD_LENGTH As Integer = 16

    ''' <summary>
    ''' Returned in place of a blank or out-of-range stored password, so a caller must set
    ''' OldPassword to this value to replace a corrupt one.
    ''' </summary>
    Public Shared DUMMY_PASS As String = "DUMMY_PASS"
    Public Shared BLANK As String = String.Empty

    Protected Shared _logger_U As UFSClientLogger = Nothing

    Private Shared _theOnlyInstance_U As ChangePassword = Nothing

    ''' <summary>
    ''' Set once the instance exists; later getInstance calls return it and ignore their arguments.
    ''' </summary>
    Private Shared bAlreadyExists As Boolean = False

    Public Shared Function getInstance( _
                            ByVal _securityMgr As IUFSSecurityMgr, _
                            ByVal _configMgr As IUFSConfigMgr, _
                            ByVal _organizationId As String, _
                            ByVal _companyId As String, _
                            ByVal _machineId As String) _
                            As ChangePassword


        If (bAlreadyExists) Then
            Return _theOnlyInstance_U
        Else
            ' The logger is assigned before construction because the constructor logs through it
            ' when it rejects a null manager.
            _logger_U = UFSClientLogger.getLogger("ChangePassword")
            _theOnlyInstance_U = New ChangePassword(_securityMgr _
                                         , _configMgr _
                                         , _organizationId _
                                         , _companyId _
                                         , _machineId)
            bAlreadyExists = True
            Return _theOnlyInstance_U
        End If
    End Function

    Private Sub New()

    End Sub

    Private Sub New( _
                    ByVal _securityMgr As IUFSSecurityMgr, _
                    ByVal _configMgr As IUFSConfigMgr, _
                    ByVal _organizationId As String, _
                    ByVal _companyId As String, _
                    ByVal _machineId As String)

        ' --- Validate the config, security managers are not null
        If (_securityMgr Is Nothing) Then
            _logger_U.[error]("Null security mgr not allowed")
            Throw New UFSGeneralException("Null security mgr not allowed")
        ElseIf (_configMgr Is Nothing) Then
            _logger_U.[error]("Null config mgr not allowed")
            Throw New UFSGeneralException("Null config mgr not allowed")
        End If

        _securityMgr_u = _securityMgr
        _configMgr_u = _configMgr
        _organizationId_s = getProperty(_configMgr _
                                        , _organizationId _
                                        , DEFAULT_ORGANIZATION_ID)
        _companyId_s = getProperty(_configMgr _
                                   , _companyId _
                                   , DEFAULT_COMPANY_ID)
        _machineId_s = getProperty(_configMgr _
                                   , _machineId _
                                   , DEFAULT_MACHINE_ID)

        _loginAPIURLSuffix_s = CommonFunctions.getProperty(_configMgr _
                                                   , LOGIN_URL_PROP _
                                                   , _logger_U)

        _requestDistributor_u = RequestDistributor.getInstance(_configMgr)
    End Sub

    Private _requestDistributor_u As RequestDistributor
    Private _securityMgr_u As IUFSSecurityMgr
    Private _configMgr_u As IUFSConfigMgr

    Private _oldPassword_s As String
    Private _branchId_s As String
    Private _userId_s As String
    Private _organizationId_s As String
    Private _companyId_s As String
    Private _machineId_s As String
    Private _loginAPIURLSuffix_s As String
    Private _errorCode_s As String

    Public Sub changePassword()
        ' Reset first, so a call that returns early leaves ErrorCode at the success code.
        _errorCode_s = SUCCESS_RESPONSE
        Dim _currentPassword As String = Nothing
        Dim _newPassword As String
        Dim _decryptedOldPassword As String = Nothing
        Dim _logString As String = "(organizationId, branchId, machineId, userId)"
        Dim _logString2 As String = "(" + _organizationId_s + "," + _branchId_s + "," + _machineId_s + "," + _userId_s + ")"
        ' The security manager holds the machine's encrypted password; having none at all means
        ' the machine id is unknown.
        _currentPassword = _securityMgr_u.getPassword(_machineId_s)
        If _currentPassword Is Nothing Then
            _logger_U.info("No password for machine id " + _machineId_s)
            Throw New UFSUnknownMachineIdException("No password for machine id " + _machineId_s)
        Else
            _decryptedOldPassword = getPasswordFromEncryptedPassword(_currentPassword)
            ' A mismatch ends the call without contacting the server; for a blank or corrupt
            ' stored password the comparison is against DUMMY_PASS.
            If Not _decryptedOldPassword.Equals(_oldPassword_s) Then
                Exit Sub
            End If
        End If
        _newPassword = _securityMgr_u.generatePassword()
        _logger_U.debug("Sending change password request for " + _logString + "=" + _logString2)
        Dim _changePasswordRequest As New login.ChangePasswordRequest()
        _changePasswordRequest.branchId = _branchId_s
        _changePasswordRequest.companyId = _companyId_s
        _changePasswordRequest.machineId = _machineId_s
        _changePasswordRequest.newPassword = _newPassword
        _changePasswordRequest.oldPassword = _decryptedOldPassword
        _changePasswordRequest.organizationId = _organizationId_s
        _changePasswordRequest.userId = _userId_s
        Dim _messenger As IClientMessenger = New ChangePasswordMessenger()
        _messenger.setIOObject(_changePasswordRequest)
        _messenger.setURLSuffix(_loginAPIURLSuffix_s)
        _requestDistributor_u.sendMessage(_messenger)
        Dim _response As login.Response
        ' The reply is read back from the same messenger after sendMessage and cast to
        ' login.Response.
        _response = CType(_messenger.getIOObject(), login.Response)
        _errorCode_s = _response.responseCode
        ' The new password is encrypted and stored only on success or warning; on failure the
        ' stored password is left unchanged.
        If (isSuccessOrWarning(_errorCode_s)) Then ' Change password succeeded! 
            _currentPassword = _securityMgr_u.encryptPassword(_newPassword)
            _logger_U.debug("Change password succeeded for " + _logString + "=" + _logString2)
            _logger_U.debug("Storing encrypted password")
            _securityMgr_u.changePassword(_machineId_s, _currentPassword)
        Else ' Change password failed :( 
            _logger_U.info("Change password failed for " + _logString + "=" + _logString2)
            _logger_U.debug("Change password failed for " + _logString + "=" + _logString2)
        End If
    End Sub

    Public Function getOldPassword() As String
        Return _oldPassword_s
    End Function

    Public Sub setOldPassword(ByVal _string As String)
        _oldPassword_s = _string
    End Sub

    ''' <summary>
    ''' BranchId and UserId must also be set before changePassword, which copies them into the
    ''' request and the log text.
    ''' </summary>
    Public Property OldPassword() As String
        Get
            Return getOldPassword()
        End Get
        Set(ByVal _string As String)
            setOldPassword(_string)
        End Set
    End Property


    Public Function getBranchId() As String
        Return _branchId_s
    End Function

    Public Sub setBranchId(ByVal _string As String)
        _branchId_s = _string
    End Sub

    Public Property BranchId() As String
        Get
            Return getBranchId()
        End Get
        Set(ByVal _string As String)
            setBranchId(_string)
        End Set
    End Property


    Public Function getUserId() As String
        Return _userId_s
    End Function

    Public Sub setUserId(ByVal _string As String)
        _userId_s = _string
    End Sub

    Public Property UserId() As String
        Get
            Return getUserId()
        End Get
        Set(ByVal _string As String)
            setUserId(_string)
        End Set
    End Property


    Public Function getErrorCode() As String
        Return _errorCode_s
    End Function

    ''' <summary>
    ''' Holds the last reply code, or SUCCESS_RESPONSE when no request was sent.
    ''' </summary>
    Public ReadOnly Property ErrorCode() As String
        Get
            Return getErrorCode()
        End Get
    End Property

    ''' <summary>
    ''' Prefers the explicit value, even an empty string, and falls back to the config property
    ''' named by _defaultPropName only when the value is Nothing; the result is trimmed, so " M01 "
    ''' gives "M01", while Nothing passes through.
    ''' </summary>
    Protected Function getProperty(ByVal _configMgr As IUFSConfigMgr, _
                                   ByVal _propValue As String, _
                                   ByVal _defaultPropName As String) As String
        Dim _value As String = Nothing

        If _propValue Is Nothing Then
            _value = CommonFunctions.getProperty(_configMgr _
                                                 , _defaultPropName _
                                                 , _logger_U)
        Else
            _value = _propValue
        End If

        If (_value IsNot Nothing) Then
            _value = _value.Trim()
        End If
        Return _value

    End Function

    Protected Function getPasswordFromEncryptedPassword( _
                                ByVal _encryptedPassword As String _
                        ) As String
        Dim _passwordFromEncryptedPassword As String = Nothing
        ' An empty or whitespace-only stored value counts as corrupt without decrypting; after
        ' decrypting, a 5- or 20-character password also becomes DUMMY_PASS, while 8 to 16
        ' characters pass.
        If BLANK.Equals(_encryptedPassword.Trim()) Then
            _passwordFromEncryptedPassword = DUMMY_PASS
        Else
            _passwordFromEncryptedPassword = _securityMgr_u.decryptPassword(_encryptedPassword)
            If _passwordFromEncryptedPassword.Length < MIN_PASSWORD_LENGTH Or _
            _passwordFromEncryptedPassword.Length > MAX_PASSWORD_LENGTH Then
                _passwordFromEncryptedPassword = DUMMY_PASS
            End If
        End If
        ' The check looks at the result, so a stored password that decrypts to DUMMY_PASS is also
        ' logged as corrupt.
        If (DUMMY_PASS.Equals(_passwordFromEncryptedPassword)) Then
            _logger_U.info("Password for machine " _
               + _machineId_s _
               + " was corrupt")
        End If
        Return _passwordFromEncryptedPassword
    End Function

    Protected Function isSuccessOrWarning( _
            ByVal _errorCode As String _
           ) As Boolean
        ' Success is an exact match on the success code; warning means characters 3 and 4 are
        ' "02", so for "00302000" Substring(3, 2) gives "02" and the call returns True.
        Return (_errorCode IsNot Nothing) _
          AndAlso (_errorCode.Equals(SUCCESS_RESPONSE) _
          Or WARNING_INDICATOR.Equals(_errorCode.Substring(3, 2)))
    End Function

End Class
