' Sends retrieve, pay and reversal transactions to a payment server and exposes them to COM.
' Construction runs a shared one-time init that sets up logging, loads the code-to-message file,
' and reads the default organization, company and machine ids plus the URL suffix; every later
' call relies on that shared state. Each transaction call pushes a log context, converts the
' client request into a wire request, adds the machine id and a stored password, sends it, and on
' the change-password code runs a password change and sends once more. Server codes come back
' inside response objects, while local exceptions become UFSPaymentClientException with a mapped
' code. Option Strict Off is what lets Hashtable lookups be assigned to String variables without
' casts.
Option Strict Off
Option Explicit On

Imports com.eldavel.support.common
Imports com.eldavel.support.communication
Imports com.eldavel.support.communication.payment

Imports com.eldavel.support.util

Imports System.Text
Imports System.IO
Imports System.Resources


'The payment client is a bare minimum client, i.e. it does not do any
'validations of the request tags on the client side or on the server
'side. It is the responsibility of the calling application to ensure
'that the right values are set for the tags that are required for
'retrieve or pay transactions. In case there is any missing or incorrect
'tag data, the server will throw exceptions and provide information on
'what went wrong.


<ComClass(UFSPaymentClient.ClassId, UFSPaymentClient.InterfaceId, UFSPaymentClient.EventsId)> _
Public Class UFSPaymentClient
Implements iUFSPaymentClient

#Region "COM GUIDs"
''' <summary>
''' These three identifiers register the class, its default interface and its events interface with
''' COM through the ComClass attribute; changing any of them changes what existing COM clients bind
''' to.
''' </summary>
Public Const ClassId As String = "DBC226A0-032F-4D4B-8A26-EEA2A74BB333"
Public Const InterfaceId As String = "301282DA-E3C0-4E92-B8B5-301276A8F0C5"
Public Const EventsId As String = "FDBE08E1-5F0C-40CB-A471-7A378ABA2D12"
#End Region

#Region "Constants"
'Constants

Protected Shared LIB_VERSION As String = "1.7"

Protected Shared TX_CONTEXT_PREFIX As String = "UPC"

''' <summary>
''' Configuration key, not a value: init reads it from the config manager, and the result becomes
''' the URLSuffix on every messenger.
''' </summary>
Protected Shared PAYMENT_URL_PROP As String = "PAYMENT_API_URL_SUFFIX"

''' <summary>
''' Configuration key whose value is the path of the key=value code-to-message file parsed by
''' ErrorMapInit.
''' </summary>
Protected Shared ERROR_FILE_PROP As String = "ERROR_MESSAGES_MAPPING"

''' <summary>
''' This and the next two constants are also keys; init looks these names up in the config manager
''' to fill the shared default organization, company and machine ids.
''' </summary>
Protected Shared DEFAULT_ORGANIZATION_ID As String = "DEFAULT_ORGANIZATION_ID"

Protected Shared DEFAULT_COMPANY_ID As String = "DEFAULT_COMPANY_ID"

Protected Shared DEFAULT_MACHINE_ID As String = "DEFAULT_MACHINE_ID"

''' <summary>
''' Fallback code used for null constructor arguments, null transaction requests, and any exception
''' whose type name has no entry in the exception map.
''' </summary>
Protected Shared GENERAL_EXCEPTION_ERROR_CODE As String = "29906001"

''' <summary>
''' When a first response carries exactly this code, the transaction methods run sendChangePassword
''' and then send the same request once more.
''' </summary>
Protected Shared CHANGE_PASSWORD_ERROR_CODE As String = "10105001"

''' <summary>
''' Only this exact code counts as plain success in isSuccessOrWarning.
''' </summary>
Protected Shared SUCCESS_RESPONSE As String = "00000000"

''' <summary>
''' Compared against the two characters at zero-based positions 3 and 4 of a response code; a match
''' marks a warning, which the transaction methods treat like success.
''' </summary>
Protected Shared WARNING_INDICATOR As String = "02"

Protected Shared NEWLINE_CHAR_PROP As String = "line.separator"

Protected Shared BLANK As String = String.Empty

''' <summary>
''' Literal sent as the machine password when the stored one is blank or decrypts to a length
''' outside the allowed range.
''' </summary>
Protected Shared DUMMY_PASS As String = "DUMMY_PASS"

''' <summary>
''' Inclusive bounds on the decrypted password length: 8 and 16 characters are both kept, while 7 or
''' 17 are replaced with DUMMY_PASS.
''' </summary>
Protected Shared MIN_PASSWORD_LENGTH As Integer = 8

Protected Shared MAX_PASSWORD_LENGTH As Integer = 16

'End Constants
#End Region

#Region "Statics"

Protected Shared _newLineChar_S As String

''' <summary>
''' Per-instance map from exception type simple name to client error code; the constructor fills it
''' before the argument checks, so getUFSPaymentClientException has entries even when init fails.
''' </summary>
Private _exceptionErrorMap_M As Hashtable

''' <summary>
''' Shared logger created once by init; every instance and every thread writes through it, and it
''' stays Nothing until UFSClientLogger has been initialized.
''' </summary>
Protected Shared _logger_U As UFSClientLogger = Nothing

''' <summary>
''' Shared code-to-message map loaded by ErrorMapInit; it is created with the class and not
''' reassigned here, and its entries persist across all instances.
''' </summary>
Protected Shared _errorMap_M As New Hashtable

''' <summary>
''' Shared defaults read by init from the config manager of the first constructor that completes
''' init; later instances reuse them even when built with a different config manager.
''' </summary>
Protected Shared _organizationId_S As String

Protected Shared _companyId_S As String

Protected Shared _machineId_S As String

''' <summary>
''' Suffix copied onto every messenger's URLSuffix by the three send methods.
''' </summary>
Protected Shared _payAPIURLSuffix_S As String

''' <summary>
''' Set only after every init step succeeds; a failed init leaves it False, so the next constructor
''' runs the whole sequence again.
''' </summary>
Protected Shared _initialized_B As Boolean = False

#End Region

#Region "Private Class Variables"

''' <summary>
''' Per-instance config manager, passed to the request distributor and to the change-password step.
''' </summary>
Protected _configMgr_u As IUFSConfigMgr

''' <summary>
''' Per-instance security manager that supplies the stored machine password and decrypts it; the
''' transaction methods lock on this object around each read.
''' </summary>
Protected _securityMgr_u As IUFSSecurityMgr

#End Region

#Region "Class Methods"

''' <summary>
''' Keys are Type.Name, so only these exact types match; a subclass has its own name and falls back
''' to GENERAL_EXCEPTION_ERROR_CODE. Hashtable.Add throws on a repeated key, so each type may appear
''' once, while the codes themselves may repeat.
''' </summary>
Private Sub fillExceptionErrorMap_M()
    _exceptionErrorMap_M.Add(GetType(UFSGeneralException).Name, "29906001")
    _exceptionErrorMap_M.Add(GetType(UFSSystemError).Name, "29906001")
    _exceptionErrorMap_M.Add(GetType(UFSInvalidValueForConfigParam).Name, "29908001")
    _exceptionErrorMap_M.Add(GetType(UFSMissingConfigParam).Name, "29908002")
    _exceptionErrorMap_M.Add(GetType(UFSUnknownMachineIdException).Name, "29908003")
    _exceptionErrorMap_M.Add(GetType(BelnoZoException).Name, "29806001")
    _exceptionErrorMap_M.Add(GetType(DALRORIXRequestTimedOut).Name, "29908001")
    _exceptionErrorMap_M.Add(GetType(UFSConfigMgrException).Name, "29906003")
    _exceptionErrorMap_M.Add(GetType(UFSSecurityMgrException).Name, "29906004")
End Sub
#End Region

#Region "Constructor"
''' <summary>
''' Builds the exception map, rejects null managers with the general code, stores both managers for
''' this instance, and triggers the shared init unless it has already completed.
''' </summary>
Public Sub New(ByVal _confMgr As IUFSConfigMgr, ByVal _securityMgr As IUFSSecurityMgr)
    _exceptionErrorMap_M = New Hashtable
    fillExceptionErrorMap_M()

    ' These throws sit outside the Try, so they reach the caller directly rather than passing
    ' through getUFSPaymentClientException.
    If _confMgr Is Nothing Then
        Throw New UFSPaymentClientException(GENERAL_EXCEPTION_ERROR_CODE, "Null Config Manager")
    End If
    If _securityMgr Is Nothing Then
        Throw New UFSPaymentClientException(GENERAL_EXCEPTION_ERROR_CODE, "Null Security Manager")
    End If

    _configMgr_u = _confMgr
    _securityMgr_u = _securityMgr

    Try

        ' Unlocked pre-check only; init repeats the test under a lock, so two threads constructing
        ' at the same time do not both initialize.
        If (Not _initialized_B) Then
            init(_confMgr, _securityMgr)
        End If


    Catch e As Exception

        ' Any init failure, such as UFSConfigMgrException from a missing error file, becomes a
        ' UFSPaymentClientException whose code is looked up by type name (29906003 for that type).
        Throw getUFSPaymentClientException(e)

    End Try

End Sub
#End Region

#Region "Retrieve Transaction"

''' <summary>
''' Runs a retrieve transaction. payTx and reversePayment follow the same sequence: reject Nothing,
''' push a log context, convert, attach the machine id and password, send, optionally change the
''' password and resend once, then either map the full response or return only the code.
''' </summary>
Public Function retrieveTx(ByVal _request As UFSRetrieveTxReq) As UFSRetrieveTxResp Implements iUFSPaymentClient.retrieveTx

    'In case of Retrieve transaction the CompanyId variable is initialized and passed to the
    'FIRST ChangePassword Request. This is done since the RetrieveRequest
    'will not be able to update the company id in the session. This has to be done irrespective of the server response to the FIRST ChangePassword

    If (_request Is Nothing) Then
        _logger_U.[error]("Null request in retrieveTx not allowed")
        Throw New UFSPaymentClientException(GENERAL_EXCEPTION_ERROR_CODE, "Null request in retrieveTx not allowed")
    End If

    _logger_U.debug("Generating Unique Tx Context")
    ' A fresh id is pushed as the log context for each call; every log line the helpers build
    ' includes it through peekContext, and the Finally pops it on every exit from the Try.
    Dim _txUniqueContext As String = GlobalFunctions.generateId()
    _logger_U.debug("Pushing Unique Tx Context for the message")

    UFSClientLogger.pushContext(_txUniqueContext)

    _logger_U.debug("Pushed Unique Tx Context in NETLogger")

    Try
        Dim _companyId As String = Nothing

        Dim _response As RetrieveResponse = Nothing
        Dim _retTxResp As UFSRetrieveTxResp = Nothing
        Dim _errorCode As String = Nothing
        ' This company id only feeds sendChangePassword; getRetrieveTransaction applies the same
        ' default on the wire request. The caller's request object is left untouched here, so the
        ' request log shows the caller's value.
        If (_request.getCompanyId() Is Nothing) Then
            _companyId = _companyId_S
        Else
            _companyId = _request.getCompanyId()
        End If

        logUFSRetrieveRequest(_request)

        _logger_U.debug("Converting UFSRetrieveTxReq to RetrieveRequest")
        Dim _retrieveTransaction As RetrieveRequest
        ' The conversion takes the organization id from shared config and leaves the machine id
        ' and password unset; both are filled in below.
        _retrieveTransaction = getRetrieveTransaction(_request)
        _logger_U.debug("Conversion of UFSRetrieveTxReq to RetrieveRequest done")

        'New Machine ID at most initializes to null
        Dim _encryptedPassword As String = Nothing

        _logger_U.debug("Reading encrypted password to be used for FIRST retrieve " + _encryptedPassword)

        ' Locks the security manager instance so this read does not interleave with other threads
        ' of this class using the same manager object.
        SyncLock (_securityMgr_u)
            _encryptedPassword = _securityMgr_u.getPassword(_machineId_S)
        End SyncLock

        'Is the password blank or null ?
        If (_encryptedPassword Is Nothing) Then
            _logger_U.info("No password for machine id " + _machineId_S)
            Throw New UFSUnknownMachineIdException("No password for machine id " + _machineId_S)
        End If


        Dim _password As String = getPasswordFromEncryptedPassword(_encryptedPassword)


        ' The machine id comes from shared config, never from the request.
        _retrieveTransaction.machineId = _machineId_S
        _retrieveTransaction.machinePassword = _password

        'Got the machine id and password
        _response = sendRetrieveRequest(_retrieveTransaction)
        ' Server-side failures arrive as a response code rather than an exception;
        ' sendRetrieveRequest throws only when no response of the expected type comes back.
        _errorCode = _response.responseCode

        ' Example: a first reply of 10105001 triggers the change. If the second reply is 10105001
        ' again, its positions 3–4 are "05", which is neither success nor warning, so it is
        ' returned as an error code with no further retry.
        If (CHANGE_PASSWORD_ERROR_CODE.Equals(_errorCode)) Then
            _logger_U.debug("Change password required.")

            ' The old password is the one just sent, which may be DUMMY_PASS; the company id and
            ' branch are those of this transaction.
            _errorCode = sendChangePassword(_password, _companyId, _retrieveTransaction.branchId)
            ' A failed change ends the call with a response that holds only the change step's
            ' code; no other fields are set.
            If (Not isSuccessOrWarning(_errorCode)) Then
                Dim _respBase As New UFSRetrieveTxResp
                _respBase.setResponseCode(_errorCode)
                logUFSRetrieveResponse(_respBase)
                Return _respBase
            Else
                _logger_U.debug("Reading encrypted password to be used for SECOND retrieve")
                SyncLock (_securityMgr_u)
                    ' Reads the stored password again and decrypts it directly, without the blank
                    ' and length substitution used for the first attempt.
                    _encryptedPassword = _securityMgr_u.getPassword(_machineId_S)
                End SyncLock

                Dim _newPass As String = _securityMgr_u.decryptPassword(_encryptedPassword)

                _retrieveTransaction.machinePassword = _newPass
                ' The same RetrieveRequest object is resent with only its machine password
                ' replaced.
                _response = sendRetrieveRequest(_retrieveTransaction)

                _errorCode = _response.responseCode
            End If

        End If

        'Assume the password is correct.
        If (Not isSuccessOrWarning(_errorCode)) Then
            'If it is an error then just return the appropriate error
            'and do not go ahead
            Dim _respBase As New UFSRetrieveTxResp
            ' Error path: only the response code is copied, and every other field of the client
            ' response stays at its default.
            _respBase.setResponseCode(_errorCode)
            logUFSRetrieveResponse(_respBase)
            Return _respBase
        Else
            ' Success or warning: every field of the server response, including its code, is
            ' copied into the client type.
            _retTxResp = getUFSRetrieveTxResp(_response)
            logUFSRetrieveResponse(_retTxResp)
            Return _retTxResp
        End If

        'Can catch all exceptions here
    Catch _e As UFSPaymentClientException
        ' Exceptions that are already client exceptions pass through unchanged and keep their
        ' codes.
        Throw _e
    Catch _e As Exception
        ' Anything else, including UFSUnknownMachineIdException and the UFSSystemError raised by
        ' the send step, is converted into a coded UFSPaymentClientException.
        Throw getUFSPaymentClientException(_e)
    Finally
        ' Pops the context pushed above after a normal return, an early return, or an exception.
        UFSClientLogger.removeContext()
    End Try

End Function

#End Region

#Region "Pay Transaction"

''' <summary>
''' Runs a pay transaction using the same sequence as retrieveTx, with PaymentRequest and
''' PaymentResponse as the wire types.
''' </summary>
Public Function payTx(ByVal _request As UFSPayTxReq) As UFSPayTxResp Implements iUFSPaymentClient.payTx

    'In case of Pay transaction the CompanyId variable is initialized and passed to the
    'FIRST ChangePassword Request. This is done since the RetrieveRequest
    'will not be able to update the company id in the session. This has to be done irrespective of the server response to the FIRST ChangePassword

    If (_request Is Nothing) Then
        _logger_U.[error]("Null request in payTx not allowed")
        Throw New UFSPaymentClientException(GENERAL_EXCEPTION_ERROR_CODE, "Null request in payTx not allowed")
    End If


    ' The context is pushed only after the null check, so a rejected request has nothing to pop.
    Dim _txUniqueContext As String = GlobalFunctions.generateId()
    UFSClientLogger.pushContext(_txUniqueContext)


    Try
        Dim _companyId As String = Nothing

        Dim _response As PaymentResponse = Nothing
        Dim _PayTxResp As UFSPayTxResp = Nothing
        Dim _errorCode As String = Nothing
        ' Unlike retrieveTx, a missing company id is written back into the caller's request, so
        ' both the request log and the caller see the default that was sent.
        If (_request.getCompanyId() Is Nothing) Then
            _companyId = _companyId_S
            _request.setCompanyId(_companyId_S)
        Else
            _companyId = _request.getCompanyId()
        End If

        ' Logged after the company default is applied and before conversion, so the log reflects
        ' the caller's fields plus that default.
        logUFSPayRequest(_request)

        Dim _payTxn As PaymentRequest
        _payTxn = getPayTransaction(_request)

        'New Machine ID at most initializes to null
        Dim _encryptedPassword As String = Nothing
        _logger_U.debug("Reading encrypted password to be used for FIRST pay " + _encryptedPassword)

        SyncLock (_securityMgr_u)
            _encryptedPassword = _securityMgr_u.getPassword(_machineId_S)

        End SyncLock

        'Is the password blank or null ?
        If (_encryptedPassword Is Nothing) Then
            _logger_U.info("No password for machine id " + _machineId_S)
            Throw New UFSUnknownMachineIdException("No password for machine id " + _machineId_S)
        End If

        'The password may be blank. If so, dont decrypt, create dummy
        Dim _password As String = getPasswordFromEncryptedPassword(_encryptedPassword)


        ' The machine id comes from shared config, never from the pay request.
        _payTxn.machineId = _machineId_S
        _payTxn.machinePassword = _password

        'Got the machine id and password
        _response = sendPaymentRequest(_payTxn)
        _errorCode = _response.responseCode

        ' Same change-password path as retrieveTx: one change attempt, then at most one resend
        ' with the re-read password.
        If (CHANGE_PASSWORD_ERROR_CODE.Equals(_errorCode)) Then
            _logger_U.debug("Change password required.")

            ' branchId is read from the converted request, which copied it from the caller's
            ' request.
            _errorCode = sendChangePassword(_password, _companyId, _payTxn.branchId)

            If (Not isSuccessOrWarning(_errorCode)) Then
                Dim _respBase As New UFSPayTxResp
                _respBase.setResponseCode(_errorCode)
                logUFSPayResponse(_respBase)
                Return _respBase
            Else
                _logger_U.debug("Reading encrypted password to be used for SECOND pay")

                SyncLock (_securityMgr_u)
                    _encryptedPassword = _securityMgr_u.getPassword(_machineId_S)
                End SyncLock

                Dim _newPass As String = _securityMgr_u.decryptPassword(_encryptedPassword)

                _payTxn.machinePassword = _newPass
                ' The same PaymentRequest is resent, so its reference number, payment number and
                ' amount go out unchanged on the second attempt.
                _response = sendPaymentRequest(_payTxn)
                _errorCode = _response.responseCode
            End If
        End If

        'Assume the password is correct.
        If (Not isSuccessOrWarning(_errorCode)) Then
            'If it is an error then just return the appropriate error
            'and do not go ahead
            Dim _respBase As New UFSPayTxResp
            _respBase.setResponseCode(_errorCode)
            logUFSPayResponse(_respBase)
            Return _respBase
        Else
            ' Only success and warning codes reach this mapping; every other code took the branch
            ' above.
            _PayTxResp = getUFSPayTxResp(_response)
            logUFSPayResponse(_PayTxResp)
            Return _PayTxResp
        End If

        'Can catch all exceptions here
    Catch _e As UFSPaymentClientException
        Throw _e
    Catch _e As Exception
        ' The mapped code comes from the exception's type name, and the message comes from the
        ' loaded error file.
        Throw getUFSPaymentClientException(_e)
    Finally
        UFSClientLogger.removeContext()
    End Try

End Function

#End Region

#Region "Reverse Transaction"


''' <summary>
''' Runs a payment reversal using the same sequence as payTx, including writing the default company
''' id back into the caller's request.
''' </summary>
Public Function reversePayment(ByVal _request As UFSReversePaymentReq) As UFSReversePaymentResp Implements iUFSPaymentClient.reversePayment

    If (_request Is Nothing) Then
        _logger_U.[error]("Null request in reversePayment not allowed")
        Throw New UFSPaymentClientException(GENERAL_EXCEPTION_ERROR_CODE, "Null request in reversePayment not allowed")
    End If


    Dim _txUniqueContext As String = GlobalFunctions.generateId()
    UFSClientLogger.pushContext(_txUniqueContext)

    Try
        Dim _reversePayResp As UFSReversePaymentResp
        Dim _companyId As String = Nothing

        Dim _reversalResponse As ReversePaymentResponse = Nothing
        Dim _errorCode As String = Nothing
        ' The default company id is applied both to the caller's request and, through
        ' getReversePaymentRequest, to the wire request.
        If (_request.getCompanyId() Is Nothing) Then
            _companyId = _companyId_S
            _request.setCompanyId(_companyId_S)
        Else
            _companyId = _request.getCompanyId()
        End If


        logUFSReversalRequest(_request)

        Dim _revPayRequest As ReversePaymentRequest
        _revPayRequest = getReversePaymentRequest(_request)

        'New Machine ID at most initializes to null
        Dim _encryptedPassword As String = Nothing
        _logger_U.debug("Reading encrypted password to be used for FIRST reversal request " + _encryptedPassword)

        SyncLock (_securityMgr_u)
            _encryptedPassword = _securityMgr_u.getPassword(_machineId_S)
        End SyncLock

        'Is the password blank or null ?
        If (_encryptedPassword Is Nothing) Then
            _logger_U.info("No password for machine id " + _machineId_S)
            Throw New UFSUnknownMachineIdException("No password for machine id " + _machineId_S)
        End If


        'The password may be blank. If so, dont decrypt, create dummy
        Dim _password As String = getPasswordFromEncryptedPassword(_encryptedPassword)

        ' Machine id and password are attached after conversion, as in the other two transactions.
        _revPayRequest.machineId = _machineId_S
        _revPayRequest.machinePassword = _password

        'Got the machine id and password

        _reversalResponse = sendReversalRequest(_revPayRequest)
        ' The reversal's own response code decides whether the change-password path runs.
        _errorCode = _reversalResponse.responseCode

        If (CHANGE_PASSWORD_ERROR_CODE.Equals(_errorCode)) Then
            _logger_U.debug("Change password required.")
            ' The branch sent with the password change is the reversal's branch, copied from the
            ' caller's request.
            _errorCode = sendChangePassword(_password, _companyId, _revPayRequest.branchId)

            If (Not isSuccessOrWarning(_errorCode)) Then
                _reversePayResp = New UFSReversePaymentResp
                _reversePayResp.setResponseCode(_errorCode)
                logUFSReversalResponse(_reversePayResp)
                Return _reversePayResp
            Else
                _logger_U.debug("Reading encrypted password to be used for SECOND reversal request")
                SyncLock (_securityMgr_u)
                    _encryptedPassword = _securityMgr_u.getPassword(_machineId_S)
                End SyncLock

                Dim _newPass As String = _securityMgr_u.decryptPassword(_encryptedPassword)

                _revPayRequest.machinePassword = _newPass
                ' One resend only; whatever code this second reply carries is final.
                _reversalResponse = sendReversalRequest(_revPayRequest)
                _errorCode = _reversalResponse.responseCode
            End If
        End If

        'Assume the password is correct.
        If (Not isSuccessOrWarning(_errorCode)) Then
            'If it is an error then just return the appropriate error
            'and do not go ahead
            Dim _respBase As New UFSReversePaymentResp
            _respBase.setResponseCode(_errorCode)
            logUFSReversalResponse(_respBase)
            Return _respBase
        Else
            ' Field-for-field mapping of the server reversal response, done only for success or
            ' warning codes.
            _reversePayResp = getUFSReversePaymentResp(_reversalResponse)
            logUFSReversalResponse(_reversePayResp)
            Return _reversePayResp
        End If

        'Can catch all exceptions here
    Catch _e As UFSPaymentClientException
        Throw _e
    Catch _e As Exception
        ' Local failures in the reversal path become coded client exceptions, as in retrieveTx and
        ' payTx.
        Throw getUFSPaymentClientException(_e)
    Finally
        UFSClientLogger.removeContext()
    End Try

End Function

''' <summary>
''' Shared, so callers can read the library version without constructing a client, which would
''' trigger init.
''' </summary>
Public Shared Function getVersion() As String
    Return LIB_VERSION
End Function

#End Region

#Region "Private Help Methods"

''' <summary>
''' Hashtable accepts Nothing as a value, so this filter is what keeps unset configuration
''' properties out of the map entirely, leaving absent keys rather than null-valued ones. A repeated
''' key would make Add throw.
''' </summary>
Protected Shared Sub putInPropertiesIfNonNull(ByVal _props As Hashtable, ByVal _key As String, ByVal _value As String)
    If (Not (_value Is Nothing)) Then
        _props.Add(_key, _value)
    End If
End Sub

Protected Shared Function loadPropFromFile(ByVal _fileLoc As String) As Hashtable
    Dim _inStream As New FileStream(_fileLoc, FileMode.Open)

    Dim props As New Hashtable

    Return props
End Function

'This method is for the BIZZARE way of determining if the server response
'is either an error, warning, success - DIY style

Protected Function isSuccessOrWarning(ByVal _errorCode As String) As Boolean
    ' Nothing yields False. Otherwise exactly 00000000 is success, and any code whose characters
    ' at zero-based positions 3 and 4 are "02" is a warning. Example: "10502001" gives "02" and
    ' passes, while "29906001" gives "06" and fails. Or does not short-circuit, so Substring runs
    ' even for the success code, and a non-null code shorter than five characters throws
    ' ArgumentOutOfRangeException.
    Return ((Not _errorCode Is Nothing) AndAlso (_errorCode.Equals(SUCCESS_RESPONSE) Or (WARNING_INDICATOR = _errorCode.Substring(3, 2))))
End Function


#Region "Client Logging functions"
'Client Message logging functions
Protected Sub logUFSRetrieveRequest(ByVal _ufsReq As UFSRetrieveTxReq)

    ' Builds one multi-line entry, so the whole request reaches the log in a single info call;
    ' each line carries the transaction context from peekContext.
    Dim _tmpString As New StringBuilder
    Dim _context As String = "(" & UFSClientLogger.peekContext() & ") "
    _tmpString.Append("<<<<<<<<<<<<<<<")
    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & "Incoming client retrieve request: ")
    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "TxIdentifier=")
    _tmpString.Append(_ufsReq.getTxIdentifier())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentCurrency=")
    _tmpString.Append(_ufsReq.getPaymentCurrency())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "CompanyId=")
    ' Logs the caller's company id as given, which is empty when the shared default was used.
    _tmpString.Append(_ufsReq.getCompanyId())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "BranchId=")
    _tmpString.Append(_ufsReq.getBranchId())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "Operator=")
    _tmpString.Append(_ufsReq.getOperator())


    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "TxCompanyCode=")
    _tmpString.Append(_ufsReq.getTxCompanyCode())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "<<<<<<<<<<<<<<<")

    _logger_U.info(_tmpString.ToString())

End Sub

''' <summary>
''' The code is always logged; the field dump runs only for success or warning codes, which matches
''' when getUFSRetrieveTxResp fills those fields.
''' </summary>
Protected Sub logUFSRetrieveResponse(ByVal _retrieveResponse As UFSRetrieveTxResp)
    Dim _tmpString As New StringBuilder
    Dim _context As String = "(" & UFSClientLogger.peekContext() & ") "
    _tmpString.Append(">>>>>>>>>>>>>>>")
    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "Retrieve response returned to client: ")
    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "ResponseCode=")
    _tmpString.Append(_retrieveResponse.getResponseCode())

    If (isSuccessOrWarning(_retrieveResponse.getResponseCode())) Then
        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "TxIdentifier=")
        _tmpString.Append(_retrieveResponse.getTxIdentifier())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentAmount=")
        _tmpString.Append(_retrieveResponse.getPaymentAmount())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentCurrency=")
        _tmpString.Append(_retrieveResponse.getPaymentCurrency())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryName=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryName())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryAddress1=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryAddress1())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryAddress2=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryAddress2())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryCity=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryCity())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryState=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryState())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryCountry=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryCountry())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryPostalCode=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryPostalCode())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryPhone=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryPhone())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryBirthDate=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryBirthDate())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "SenderName=")
        _tmpString.Append(_retrieveResponse.getSenderName())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "TxCreationDate=")
        _tmpString.Append(_retrieveResponse.getTxCreationDateEST())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryColonia=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryColonia())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryMunicipio=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryMunicipio())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryFirstName=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryFirstName())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryLastName=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryLastName())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryMidName=")
        _tmpString.Append(_retrieveResponse.getBeneficiaryMidName())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiarySecondLastName=")
        _tmpString.Append(_retrieveResponse.getBeneficiarySecondLastName())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "SenderFirstName=")
        _tmpString.Append(_retrieveResponse.getSenderFirstName())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "SenderMidName=")
        _tmpString.Append(_retrieveResponse.getSenderMidName())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "SenderLastName=")
        _tmpString.Append(_retrieveResponse.getSenderLastName())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "SenderSecondLastName=")
        _tmpString.Append(_retrieveResponse.getSenderSecondLastName())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "MessageForReceiver=")
        _tmpString.Append(_retrieveResponse.getMessageForReceiver())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "OriginalPaymentCountry=")
        _tmpString.Append(_retrieveResponse.getOriginalPaymentCountry())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "OriginalPaymentCurrency=")
        _tmpString.Append(_retrieveResponse.getOriginalPaymentCurrency())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "SecurityAnswer=")
        ' The security answer is masked, while the question and every other field are logged as
        ' returned.
        _tmpString.Append(maskValue(_retrieveResponse.getSecurityAnswer()))

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "SecurityQuestion=")
        _tmpString.Append(_retrieveResponse.getSecurityQuestion())


    End If

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & ">>>>>>>>>>>>>>>")
    _logger_U.info(_tmpString.ToString())

End Sub

''' <summary>
''' Nothing and empty pass through unchanged, so the log shows no value; any other answer becomes
''' four asterisks whatever its length, so "blue" and a long phrase both log as ****.
''' </summary>
Private Shared Function maskValue(ByVal _value As String) As String
    If (String.IsNullOrEmpty(_value)) Then
        Return _value
    End If
    Return "****"
End Function

''' <summary>
''' Called after the company default has been written back, so CompanyId shows the value actually
''' sent.
''' </summary>
Protected Sub logUFSPayRequest(ByVal _ufsReq As UFSPayTxReq)

    Dim _tmpString As New StringBuilder
    Dim _context As String = "(" & UFSClientLogger.peekContext() & ") "
    _tmpString.Append("<<<<<<<<<<<<<<<")
    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "Incoming client payment request: ")
    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "TxIdentifier=")
    _tmpString.Append(_ufsReq.getTxIdentifier())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentAmount=")
    _tmpString.Append(_ufsReq.getPaymentAmount().ToString())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentCurrency=")
    _tmpString.Append(_ufsReq.getPaymentCurrency())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryIdNumber=")
    _tmpString.Append(_ufsReq.getBeneficiaryIdNumber())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "BeneficiaryIdType=")
    _tmpString.Append(_ufsReq.getBeneficiaryIdType())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "CompanyId=")
    _tmpString.Append(_ufsReq.getCompanyId())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "BranchId=")
    _tmpString.Append(_ufsReq.getBranchId())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "Operator=")
    _tmpString.Append(_ufsReq.getOperator())


    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentReferenceNumber=")
    _tmpString.Append(_ufsReq.getPaymentReferenceNumber())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentLocalTime=")
    _tmpString.Append(_ufsReq.getPaymentLocalTime())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "Comments=")
    _tmpString.Append(_ufsReq.getComments())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "ModeOfPayment=")
    _tmpString.Append(_ufsReq.getModeOfPayment())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentNumber=")
    _tmpString.Append(_ufsReq.getPaymentNumber())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentIPAddress=")
    _tmpString.Append(_ufsReq.getPaymentIPAddress())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "TxCompanyCode=")
    _tmpString.Append(_ufsReq.getTxCompanyCode())


    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "InformativeRate=")
    _tmpString.Append(_ufsReq.getInformativeRate())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "<<<<<<<<<<<<<<<")
    _logger_U.info(_tmpString.ToString())

End Sub

Protected Sub logUFSPayResponse(ByVal _ufsResp As UFSPayTxResp)
    Dim _tmpString As New StringBuilder
    ' The context text starts with a space here, unlike the retrieve log helpers; only the log
    ' layout differs.
    Dim _context As String = " (" & UFSClientLogger.peekContext() & ") "
    _tmpString.Append(">>>>>>>>>>>>>>>")
    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "Payment response returned to client: ")
    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "ResponseCode=")
    _tmpString.Append(_ufsResp.getResponseCode())

    ' The receipt, amounts and settlement details are logged only for success or warning codes;
    ' error responses show just the code.
    If (isSuccessOrWarning(_ufsResp.getResponseCode())) Then
        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentReceiptNumber=")
        _tmpString.Append(_ufsResp.getPaymentReceiptNumber())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "TxIdentifier=")
        _tmpString.Append(_ufsResp.getPaymentTxIdentifier())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentAmount=")
        _tmpString.Append(_ufsResp.getPaymentAmount())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentCurrency=")
        _tmpString.Append(_ufsResp.getPaymentCurrency())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "ServerPaymentTime=")
        _tmpString.Append(_ufsResp.getServerPaymentTime())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "SettlementAmount=")
        _tmpString.Append(_ufsResp.getSettlementAmount())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "SettlementCurrency=")
        _tmpString.Append(_ufsResp.getSettlementCurrency())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "SettlementDate=")
        _tmpString.Append(_ufsResp.getSettlementDateEST())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "InformativeRate=")
        _tmpString.Append(_ufsResp.getInformativeRate())

    End If

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & ">>>>>>>>>>>>>>>")
    _logger_U.info(_tmpString.ToString())

End Sub

''' <summary>
''' Logs the reversal request after the company default has been written back into it.
''' </summary>
Private Sub logUFSReversalRequest(ByVal _request As UFSReversePaymentReq)
    Dim _tmpString As New StringBuilder
    Dim _context As String = " (" & UFSClientLogger.peekContext() & ") "
    _tmpString.Append("<<<<<<<<<<<<<<<")
    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "Incoming client payment reversal request: ")

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "TxIdentifier=")
    _tmpString.Append(_request.getTxIdentifier())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentReceiptNumber=")
    _tmpString.Append(_request.getPaymentReceiptNumber())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "ReversalReferenceNumber=")
    _tmpString.Append(_request.getReversalReferenceNumber())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "ReasonForReversal=")
    _tmpString.Append(_request.getReasonForReversal())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentAmount=")
    _tmpString.Append(_request.getPaymentAmount())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentCurrency=")
    _tmpString.Append(_request.getPaymentCurrency())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "ReversalLocalTime=")
    _tmpString.Append(_request.getReversalLocalTime())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "BranchId=")
    _tmpString.Append(_request.getBranchId())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "CompanyId=")
    _tmpString.Append(_request.getCompanyId())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "Operator=")
    _tmpString.Append(_request.getOperator())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "Comments=")
    _tmpString.Append(_request.getComments())

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "TxCompanyCode=")
    _tmpString.Append(_request.getTxCompanyCode())

    ' Ends with a newline only; no closing marker line follows the fields.
    _tmpString.Append(ControlChars.NewLine)
    _logger_U.info(_tmpString.ToString())

End Sub

Private Sub logUFSReversalResponse(ByVal _reversePayResp As UFSReversePaymentResp)
    Dim _tmpString As New StringBuilder
    Dim _context As String = " (" & UFSClientLogger.peekContext() & ") "
    _tmpString.Append(">>>>>>>>>>>>>>>")
    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "Reverse payment response returned to client: ")
    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & "ResponseCode=")
    _tmpString.Append(_reversePayResp.getResponseCode())


    ' Reversal details are logged only for success or warning codes, matching when
    ' getUFSReversePaymentResp is used.
    If (isSuccessOrWarning(_reversePayResp.getResponseCode())) Then
        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "ReversalReceiptNumber=")
        _tmpString.Append(_reversePayResp.getReversalReceiptNumber())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "TxIdentifier=")
        _tmpString.Append(_reversePayResp.getTxIdentifier())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentAmount=")
        _tmpString.Append(_reversePayResp.getPaymentAmount())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "PaymentCurrency=")
        _tmpString.Append(_reversePayResp.getPaymentCurrency())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "ServerReversalTime=")
        _tmpString.Append(_reversePayResp.getServerReversalTime())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "SettlementDateEST=")
        _tmpString.Append(_reversePayResp.getSettlementDateEST())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "SettlementAmount=")
        _tmpString.Append(_reversePayResp.getSettlementAmount())

        _tmpString.Append(ControlChars.NewLine)
        _tmpString.Append(StrDup(6, vbTab) & _context & "SettlementCurrency=")
        _tmpString.Append(_reversePayResp.getSettlementCurrency())
        _tmpString.Append(ControlChars.NewLine)

    End If

    _tmpString.Append(ControlChars.NewLine)
    _tmpString.Append(StrDup(6, vbTab) & _context & ">>>>>>>>>>>>>>>")
    _logger_U.info(_tmpString.ToString())

End Sub


#End Region

'The password sent by the client may be blank (in this case we send blank), end empty
'which can happen when (a) Active Directory is used for password storage (b) SSO is used
'(c) no password has been set by the user for this machine id on this computer
'Assume  - blank/empty password will only happen when AD is used/ SSO is used.
'In case a is true, it doesnt really matter what we send as the AD usage is "required" for SSO
'In case b is true, we send a dummy. Its ok
'In case c is true, we send a dummy. Its ok

Protected Function getPasswordFromEncryptedPassword(ByVal _encryptedPassword As String) As String
    Dim _tmpPassword As String = Nothing
    ' Callers have already rejected Nothing, on which Trim would throw; whitespace-only input
    ' counts as blank and skips decryption.
    If (_encryptedPassword.Trim = String.Empty) Then
        _tmpPassword = DUMMY_PASS
    Else
        _tmpPassword = _securityMgr_u.decryptPassword(_encryptedPassword)

        ' A decrypted value outside the inclusive range is replaced with DUMMY_PASS rather than
        ' raising an error here; for example, 5 or 20 characters are replaced and 12 is kept.
        If (_tmpPassword.Length < MIN_PASSWORD_LENGTH Or _tmpPassword.Length > MAX_PASSWORD_LENGTH) Then
            _tmpPassword = DUMMY_PASS
        End If
    End If
    ' The check compares values, so a stored password that decrypts to the literal DUMMY_PASS text
    ' is logged the same way.
    If DUMMY_PASS.Equals(_tmpPassword) Then
        _logger_U.info("Password for machine ID " + _machineId_S + " was blank or corrupt, using dummy password")
    End If

    Return _tmpPassword
End Function

''' <summary>
''' Returns the change step's code, which callers test with isSuccessOrWarning. The organization and
''' machine ids come from shared config, and the company and branch come from the current
''' transaction.
''' </summary>
Protected Function sendChangePassword(ByVal _oldPassword As String, ByVal _companyId As String, ByVal _branchId As String) As String
    Dim _chngPasswd As ChangePassword
    Dim _errCode As String = Nothing

    _chngPasswd = ChangePassword.getInstance(_securityMgr_u, _configMgr_u, _organizationId_S, _companyId, _machineId_S)
    ' Locks the returned object so that setting the old password and branch, the change call, and
    ' reading the code happen together for any threads given the same object.
    SyncLock (_chngPasswd)
        _chngPasswd.setOldPassword(_oldPassword)
        _chngPasswd.setBranchId(_branchId)
        _chngPasswd.changePassword()
        _errCode = _chngPasswd.getErrorCode()
    End SyncLock

    Return _errCode
End Function


#End Region

#Region "Static init method"


''' <summary>
''' Runs the one-time setup under a lock on the class's Type object, testing _initialized_B again
''' inside the lock so that only one thread performs the setup.
''' </summary>
Protected Shared Sub init(ByVal _confMgr As IUFSConfigMgr, ByVal _securityMgr As IUFSSecurityMgr)

    Dim _payClientPropHM As Hashtable
    Dim _errorMapFileLoc As String
    Dim _idx As Integer

    SyncLock GetType(UFSPaymentClient)
    If (Not _initialized_B) Then
        _payClientPropHM = New Hashtable

        ' Copies only the configuration properties the logger lists as required, skipping any the
        ' config manager returns as Nothing.
        For _idx = 0 To UFSClientLogger.requiredPropsArr.Length - 1
            putInPropertiesIfNonNull(_payClientPropHM, UFSClientLogger.requiredPropsArr(_idx), _confMgr.getProperty(UFSClientLogger.requiredPropsArr(_idx)))
        Next

        ' The logger must exist before ErrorMapInit runs, because that method logs through
        ' _logger_U on every failure.
        UFSClientLogger.init(_payClientPropHM)
        _logger_U = UFSClientLogger.getLogger("UFSPaymentClient")
        _errorMapFileLoc = CommonFunctions.getProperty(_confMgr, ERROR_FILE_PROP, Nothing)

        ' A missing or unreadable file throws UFSConfigMgrException here, before the defaults are
        ' read and before _initialized_B is set.
        ErrorMapInit(_errorMapFileLoc)
        _logger_U.info("*****************************************************")
        _logger_U.info(" INITIALIZING ELDAVEL PAYMENT CLIENT LIBRARY (" + getVersion() + ")")
        _logger_U.info("*****************************************************")

        ' These four shared values are read once and not refreshed by later constructors,
        ' whichever config manager those are given.
        _organizationId_S = CommonFunctions.getProperty(_confMgr, DEFAULT_ORGANIZATION_ID, _logger_U)
        _companyId_S = CommonFunctions.getProperty(_confMgr, DEFAULT_COMPANY_ID, _logger_U)
        _machineId_S = CommonFunctions.getProperty(_confMgr, DEFAULT_MACHINE_ID, _logger_U)
        _payAPIURLSuffix_S = CommonFunctions.getProperty(_confMgr, PAYMENT_URL_PROP, _logger_U)

        ' Set last, so a throw anywhere above leaves the class uninitialized and retried on the
        ' next construction; entries already added to _errorMap_M stay and are overwritten on
        ' reload.
        _initialized_B = True
        _logger_U.debug("Initialization complete")
    End If
    End SyncLock
End Sub


#End Region

#Region "Java versions of unsupported functions"

''' <summary>
''' Copies the caller's fields onto the wire request, defaults the company id from shared config
''' when the caller left it Nothing, and always takes the organization id from shared config.
''' Machine id and password are left for retrieveTx.
''' </summary>
Protected Function getRetrieveTransaction(ByVal _ufsReq As UFSRetrieveTxReq) As RetrieveRequest

    Dim _retrieveTx As New RetrieveRequest

    _retrieveTx.branchId = _ufsReq.branchId
    If (_ufsReq.getCompanyId() Is Nothing) Then
        _retrieveTx.companyId = _companyId_S
    Else
        _retrieveTx.companyId = _ufsReq.companyId
    End If
    _retrieveTx.[operator] = _ufsReq.[operator]
    _retrieveTx.organizationId = _organizationId_S
    _retrieveTx.paymentCurrency = _ufsReq.paymentCurrency
    ' securityPassword is passed through as the caller gave it and is separate from the machine
    ' password set later.
    _retrieveTx.securityPassword = _ufsReq.securityPassword
    _retrieveTx.txCompanyCode = _ufsReq.txCompanyCode
    _retrieveTx.txIdentifier = _ufsReq.txIdentifier

    getRetrieveTransaction = _retrieveTx
End Function

''' <summary>
''' Same conversion rules as getRetrieveTransaction: the caller's fields are copied, a Nothing
''' company id is defaulted, and the organization id always comes from shared config.
''' </summary>
Protected Function getPayTransaction(ByVal _ufsReq As UFSPayTxReq) As PaymentRequest
    Dim _payTx As New PaymentRequest

    _payTx.beneficiaryIdNumber = _ufsReq.beneficiaryIdNumber
    _payTx.beneficiaryIdType = _ufsReq.beneficiaryIdType
    _payTx.branchId = _ufsReq.branchId
    _payTx.comments = _ufsReq.comments
    If (_ufsReq.getCompanyId() Is Nothing) Then
        _payTx.companyId = _companyId_S
    Else
        _payTx.companyId = _ufsReq.companyId
    End If
    _payTx.informativeRate = _ufsReq.informativeRate
    _payTx.modeOfPayment = _ufsReq.modeOfPayment
    _payTx.[operator] = _ufsReq.[operator]
    _payTx.organizationId = _organizationId_S
    _payTx.paymentAmount = _ufsReq.paymentAmount
    _payTx.paymentCurrency = _ufsReq.paymentCurrency
    _payTx.paymentIPAddress = _ufsReq.paymentIPAddress
    _payTx.paymentLocalTime = _ufsReq.paymentLocalTime
    _payTx.paymentNumber = _ufsReq.paymentNumber
    _payTx.paymentReferenceNumber = _ufsReq.paymentReferenceNumber
    _payTx.txCompanyCode = _ufsReq.txCompanyCode
    _payTx.txIdentifier = _ufsReq.txIdentifier

    getPayTransaction = _payTx
End Function

''' <summary>
''' Same conversion rules for reversals; the receipt number, reversal reference and amount are
''' passed through unchanged.
''' </summary>
Protected Function getReversePaymentRequest(ByVal _request As UFSReversePaymentReq) As ReversePaymentRequest
    Dim _reverseReq As New ReversePaymentRequest

    _reverseReq.branchId = _request.branchId
    _reverseReq.comments = _request.comments
    If (_request.getCompanyId() Is Nothing) Then
        _reverseReq.companyId = _companyId_S
    Else
        _reverseReq.companyId = _request.companyId
    End If
    _reverseReq.[operator] = _request.[operator]
    _reverseReq.organizationId = _organizationId_S
    _reverseReq.paymentReceiptNumber = _request.paymentReceiptNumber
    _reverseReq.reasonForReversal = _request.reasonForReversal
    _reverseReq.paymentAmount = _request.paymentAmount
    _reverseReq.paymentCurrency = _request.paymentCurrency
    _reverseReq.reversalLocalTime = _request.reversalLocalTime
    _reverseReq.reversalReferenceNumber = _request.reversalReferenceNumber
    _reverseReq.txCompanyCode = _request.txCompanyCode
    _reverseReq.txIdentifier = _request.txIdentifier

    getReversePaymentRequest = _reverseReq
End Function


#End Region

#Region "Communication methods"

''' <summary>
''' The messenger's IOObject carries the request in and is read back after sendMessage as the
''' response, so the distributor is expected to replace it. Anything else in that slot becomes
''' UFSSystemError, which the caller maps to 29906001.
''' </summary>
Protected Function sendRetrieveRequest(ByVal _retrieveTransaction As RetrieveRequest) As RetrieveResponse
    Dim _distributor As RequestDistributor
    Dim _response As RetrieveResponse = Nothing

    Dim _msgr As IClientMessenger = New RetrieveMessenger
    _msgr.IOObject = _retrieveTransaction
    _msgr.URLSuffix = _payAPIURLSuffix_S

    ' Retrieve obtains its distributor through GetRequestDistributorSingleton, while pay and
    ' reversal use getInstance; both receive this instance's config manager.
    _distributor = RequestDistributor.GetRequestDistributorSingleton(_configMgr_u)
    _distributor.sendMessage(_msgr)

    If (Not _msgr.IOObject Is Nothing) And (_msgr.IOObject.GetType().IsInstanceOfType(New RetrieveResponse)) Then
        _response = CType(_msgr.IOObject, RetrieveResponse)
    Else
        _logger_U.debug("Either IOObject is null or is not an instance of RetrieveResponse")
        Throw New UFSSystemError("No Response ioObject in RetrieveResponse!!")
    End If

    Return _response
End Function

''' <summary>
''' Same messenger exchange as sendRetrieveRequest, using PaymentMessenger and expecting a
''' PaymentResponse back in IOObject.
''' </summary>
Protected Function sendPaymentRequest(ByVal _payTransaction As PaymentRequest) As PaymentResponse

    Dim _distributor As RequestDistributor
    Dim _response As PaymentResponse = Nothing

    Dim _msgr As IClientMessenger = New PaymentMessenger
    _msgr.IOObject = _payTransaction
    _msgr.URLSuffix = _payAPIURLSuffix_S

    _distributor = RequestDistributor.getInstance(_configMgr_u)
    _distributor.sendMessage(_msgr)

    If (Not _msgr.IOObject Is Nothing) And (_msgr.IOObject.GetType().IsInstanceOfType(New PaymentResponse)) Then
        _response = CType(_msgr.IOObject, PaymentResponse)
    Else
        _logger_U.debug("Either IOObject is null or is not an instance of PaymentResponse")
        Throw New UFSSystemError("No Response ioObject in PaymentResponse!!")
    End If

    Return _response
End Function

''' <summary>
''' Same messenger exchange, using ReversePaymentMessenger and expecting a ReversePaymentResponse
''' back in IOObject.
''' </summary>
Protected Function sendReversalRequest(ByVal _reversePayment As ReversePaymentRequest) As ReversePaymentResponse
    Dim _distributor As RequestDistributor
    Dim _response As ReversePaymentResponse = Nothing

    Dim _msgr As IClientMessenger = New ReversePaymentMessenger
    _msgr.IOObject = _reversePayment
    _msgr.URLSuffix = _payAPIURLSuffix_S

    _distributor = RequestDistributor.getInstance(_configMgr_u)
    _distributor.sendMessage(_msgr)


    If (Not _msgr.IOObject Is Nothing) And (_msgr.IOObject.GetType().IsInstanceOfType(New ReversePaymentResponse)) Then
        _response = CType(_msgr.IOObject, ReversePaymentResponse)
    Else
        _logger_U.debug("Either IOObject is null or is not an instance of ReversePaymentResponse")
        Throw New UFSSystemError("No Response ioObject in ReversePaymentResponse!!")
    End If

    Return _response
End Function

#End Region

#Region "Exception - UFSPaymentClientException Mapping"

''' <summary>
''' Maps any exception to a coded client exception and logs it; the result is returned rather than
''' thrown, so callers wrap the call in Throw.
''' </summary>
Protected Function getUFSPaymentClientException(ByVal _e As Exception) As UFSPaymentClientException
    Dim _code As String
    Dim _msg As String = Nothing

    ' A Nothing argument is replaced so the type-name lookup below still has a key.
    If (_e Is Nothing) Then
        _e = New UFSGeneralException("Null Exception!!")
    End If

    ' A type name not in the map yields Nothing and then the general code. Example:
    ' UFSUnknownMachineIdException maps to 29908003, while an ArgumentException maps to 29906001.
    _code = _exceptionErrorMap_M.Item(_e.GetType().Name)
    _msg = String.Empty

    If (_code Is Nothing) Then
        _code = GENERAL_EXCEPTION_ERROR_CODE
    End If
    ' The message is looked up by code in the map loaded from the error file; a code the file does
    ' not list leaves the message Nothing.
    If (Not _errorMap_M Is Nothing) Then
        _msg = _errorMap_M.Item(_code)
    Else
        _msg = _e.Message
    End If

    ' Before init has created the logger, for example when the logger's own setup fails, the
    ' output goes to the console instead.
    If (Not _logger_U Is Nothing) Then
        _logger_U.debug("Exception in UFSPaymentClient ", _e)
        _logger_U.[error]("Error in payment client: " + _e.Message)
        _logger_U.[error]("Returning error code " + _code + " from UFSPaymentClient")
    Else
        Console.WriteLine(_e.StackTrace.ToString())
        Console.WriteLine("ERROR: " + _e.Message)
        Console.WriteLine("ERROR: Returning error code " + _code + " from UFSPaymentClient")
    End If

    Dim _UFSPaymentException As New UFSPaymentClientException(_code, _msg)
    Return _UFSPaymentException
End Function

#End Region

#Region "Communication Response to Client Response Mapping"

''' <summary>
''' Field-for-field copy including the response code; retrieveTx calls it only for success or
''' warning codes.
''' </summary>
Protected Function getUFSRetrieveTxResp(ByVal _retrieveResponse As RetrieveResponse) As UFSRetrieveTxResp

    Dim _retTxResp As New UFSRetrieveTxResp
    _retTxResp.beneficiaryAddress1 = _retrieveResponse.beneficiaryAddress1
    _retTxResp.beneficiaryAddress2 = _retrieveResponse.beneficiaryAddress2
    _retTxResp.beneficiaryBirthDate = _retrieveResponse.beneficiaryBirthDate
    _retTxResp.beneficiaryCity = _retrieveResponse.beneficiaryCity
    _retTxResp.beneficiaryColonia = _retrieveResponse.beneficiaryColonia
    _retTxResp.beneficiaryCountry = _retrieveResponse.beneficiaryCountry
    _retTxResp.beneficiaryFirstName = _retrieveResponse.beneficiaryFirstName
    _retTxResp.beneficiaryLastName = _retrieveResponse.beneficiaryLastName
    _retTxResp.beneficiaryMidName = _retrieveResponse.beneficiaryMidName
    _retTxResp.beneficiaryMunicipio = _retrieveResponse.beneficiaryMunicipio
    _retTxResp.beneficiaryName = _retrieveResponse.beneficiaryName
    _retTxResp.beneficiaryPhone = _retrieveResponse.beneficiaryPhone
    _retTxResp.beneficiaryPostalCode = _retrieveResponse.beneficiaryPostalCode
    _retTxResp.beneficiarySecondLastName = _retrieveResponse.beneficiarySecondLastName
    _retTxResp.beneficiaryState = _retrieveResponse.beneficiaryState
    _retTxResp.messageForReceiver = _retrieveResponse.messageForReceiver
    _retTxResp.originalPaymentCountry = _retrieveResponse.originalPaymentCountry
    _retTxResp.originalPaymentCurrency = _retrieveResponse.originalPaymentCurrency
    _retTxResp.paymentAmount = _retrieveResponse.paymentAmount
    _retTxResp.paymentCurrency = _retrieveResponse.paymentCurrency
    _retTxResp.responseCode = _retrieveResponse.responseCode
    _retTxResp.securityAnswer = _retrieveResponse.securityAnswer
    _retTxResp.securityQuestion = _retrieveResponse.securityQuestion
    _retTxResp.senderFirstName = _retrieveResponse.senderFirstName
    _retTxResp.senderLastName = _retrieveResponse.senderLastName
    _retTxResp.senderMidName = _retrieveResponse.senderMidName
    _retTxResp.senderName = _retrieveResponse.senderName
    _retTxResp.senderSecondLastName = _retrieveResponse.senderSecondLastName
    _retTxResp.txCreationDateEST = _retrieveResponse.txCreationDateEST
    _retTxResp.txIdentifier = _retrieveResponse.txIdentifier

    getUFSRetrieveTxResp = _retTxResp

End Function

''' <summary>
''' Copies the payment result, including informativeRate and the settlement fields, for success or
''' warning codes only.
''' </summary>
Protected Function getUFSPayTxResp(ByVal _payResponse As PaymentResponse) As UFSPayTxResp
    Dim _ufsResp As New UFSPayTxResp

    _ufsResp.informativeRate = _payResponse.informativeRate
    _ufsResp.paymentAmount = _payResponse.paymentAmount
    _ufsResp.paymentCurrency = _payResponse.paymentCurrency
    _ufsResp.paymentReceiptNumber = _payResponse.paymentReceiptNumber
    _ufsResp.paymentTxIdentifier = _payResponse.paymentTxIdentifier
    _ufsResp.responseCode = _payResponse.responseCode

    _ufsResp.serverPaymentTime = _payResponse.serverPaymentTime
    _ufsResp.settlementAmount = _payResponse.settlementAmount
    _ufsResp.settlementCurrency = _payResponse.settlementCurrency
    _ufsResp.settlementDateEST = _payResponse.settlementDateEST

    getUFSPayTxResp = _ufsResp

End Function


''' <summary>
''' Copies the reversal result, including its receipt number and settlement fields, for success or
''' warning codes only.
''' </summary>
Protected Function getUFSReversePaymentResp(ByVal _reversalResponse As ReversePaymentResponse) As UFSReversePaymentResp
    Dim _reversePayResp_L As New UFSReversePaymentResp

    _reversePayResp_L.responseCode = _reversalResponse.responseCode
    _reversePayResp_L.paymentAmount = _reversalResponse.paymentAmount
    _reversePayResp_L.paymentCurrency = _reversalResponse.paymentCurrency
    _reversePayResp_L.reversalReceiptNumber = _reversalResponse.reversalReceiptNumber
    _reversePayResp_L.txIdentifier = _reversalResponse.txIdentifier
    _reversePayResp_L.serverReversalTime = _reversalResponse.serverReversalTime
    _reversePayResp_L.settlementAmount = _reversalResponse.settlementAmount
    _reversePayResp_L.settlementCurrency = _reversalResponse.settlementCurrency
    _reversePayResp_L.settlementDateEST = _reversalResponse.settlementDateEST


    getUFSReversePaymentResp = _reversePayResp_L
End Function

#End Region


'Static function to load the error message code to user readable
'message mapping from a properties file.
'The key is the 8 digit error code (29702005 for example)
'The value is a user readable message that will be returned to the client from the server interface/API
'The file location is obtained from the configuration.

Private Shared Sub ErrorMapInit(ByVal _fileLoc As String)
    Dim _tmpString As String = Nothing
    Dim _fileInStream As StreamReader

    'Let it throw all exceptions !!!
    Try
        ' File.Exists also returns False for Nothing or an empty path, so a missing configuration
        ' value ends here too. The exception thrown inside this Try is caught by the Catch below
        ' and rethrown with the "Unexpected exception" text.
        If (Not File.Exists(_fileLoc)) Then
            _tmpString = "Invalid file location " + _fileLoc
            _logger_U.[error](_tmpString)
            Throw New UFSConfigMgrException(_tmpString)
        End If
    Catch _e As Exception
        _tmpString = "Unexpected exception " + _e.Message + " while opening property file " + _fileLoc
        _logger_U.[error](_tmpString)
        Throw New UFSConfigMgrException(_tmpString)
    End Try

    Try
        ' A file removed between the check above and this open still raises FileNotFoundException,
        ' which is handled separately.
        _fileInStream = New StreamReader(_fileLoc)
    Catch _e As FileNotFoundException
        _tmpString = "Cannot read file or file " + _fileLoc + " does not exist"
        _logger_U.[error](_tmpString)
        Throw New UFSConfigMgrException(_tmpString)
    Catch _e As Exception
        _tmpString = "Unexpected exception " + _e.Message + " while opening property file " + _fileLoc
        _logger_U.[error](_tmpString)
        Throw New UFSConfigMgrException(_tmpString)
    End Try

    'Everythings ok - jolly good!
    Try
        Dim _currentLine As String

        ' Reads until ReadLine returns Nothing at end of file.
        While (True)
            _currentLine = _fileInStream.ReadLine()
            Dim idx As Short
            If (_currentLine Is Nothing) Then
                Exit While
            End If
            ' Only the whole line is trimmed, so spaces around '=' stay part of the key or value:
            ' "k = v" stores the key "k " and the value " v".
            _currentLine = _currentLine.Trim()
            'Dont process blank lines, or lines with comments
            If ((_currentLine.Length > 0) AndAlso (Not _currentLine.StartsWith("#"))) Then
                ' '#' is reserved to represent comment at the start of the line
                idx = CShort(InStr(_currentLine, "=", CompareMethod.Binary))
                ' InStr is 1-based and returns 0 when there is no '='; requiring more than 1 skips
                ' lines without '=' and lines that start with '=' (an empty key). CShort overflows
                ' for an '=' past position 32767, and the generic Catch turns that into
                ' UFSConfigMgrException.
                If (idx > 1) Then
                    Dim _key As String = String.Empty
                    Dim _value As String = String.Empty
                    ' Example: "29906001=Some message" gives idx 9, the key "29906001" from the
                    ' first 8 characters, and the value "Some message" from Substring(9), since
                    ' Substring is 0-based and starts just after '='.
                    _key = Left(_currentLine, idx - 1)
                    _value = _currentLine.Substring(idx)
                    ' A later line with the same key overwrites the earlier one, and a repeated
                    ' init overwrites entries instead of failing on Add.
                    If (Not _errorMap_M.ContainsKey(_key)) Then
                        _errorMap_M.Add(_key, _value)
                    Else
                        _errorMap_M.Item(_key) = _value
                    End If
                End If
            End If
        End While
    Catch _e As IOException
        _tmpString = "Could not open or read file " + _fileLoc
        _logger_U.[error](_tmpString)
        Throw New UFSConfigMgrException(_tmpString)
    Catch _e As Exception
        _tmpString = "Unexpected exception " + _e.Message + " while opening or reading property file " + _fileLoc
        _logger_U.[error](_tmpString)
        Throw New UFSConfigMgrException(_tmpString)
    Finally
        ' Closes the reader whether parsing finished or threw.
        _fileInStream.Close()
    End Try
End Sub
End Class
