Imports System
Imports com.eldavel.support.util
Imports com.eldavel.support.communication.payment
Imports System.Net
Imports System.Web.Services.Protocols

''' <summary>
''' RetrieveMessenger is used for retrieving a transaction against which a payment will be made next.
''' </summary>
Public Class RetrieveMessenger
    Inherits ClientMessenger

    ''' <summary>
    ''' Endpoint path suffix that the constructor copies into _endPointSuffix_s for this messenger.
    ''' </summary>
    Private Shared DEFAULT_PAYMENT_URL_SUFFIX As String = "/axis/services/Payment_V_1_2?wsdl"

    ''' <summary>
    ''' A single logger shared by every instance; the constructor also assigns it to _mainLogger_u.
    ''' </summary>
    Protected Shared _logger_U As UFSClientLogger = UFSClientLogger.getLogger("RetrieveMessenger")

    ''' <summary>
    ''' Default Constructor.
    ''' </summary>
    Public Sub New()
        _mainLogger_u = _logger_U
        _endPointSuffix_s = DEFAULT_PAYMENT_URL_SUFFIX
        ' Captures the logging context current at construction time so that run, which can execute
        ' on a different thread, can push that same context before it logs anything.
        _txContext_s = UFSClientLogger.peekContext()
    End Sub

    ''' <summary>
    ''' Implementation for the run method defined by the ClientMessenger. 
    ''' </summary>
    Public Overrides Sub run()
        Dim paymentService As PaymentV12LocalService

        Dim url As String = Nothing
        Dim retReq As RetrieveRequest
        Try
            _logger_U.debug("Pushing Unique Tx Context in RetrieveMessenger Thread")
            ' This must come first so that every later log entry in run carries the captured
            ' context; the Finally block removes it again on both success and failure.
            UFSClientLogger.pushContext(_txContext_s)
            _logger_U.debug("Unique Tx Context pushed in RetrieveMessenger Thread")
            _logger_U.debug("Preparing to send Retrieve Message - instantiating service")
            paymentService = New PaymentV12LocalService()
            _logger_U.debug("Done - instantiating service")

            ' The result of buildURL replaces the default endpoint set by the
            ' PaymentV12LocalService constructor; a Nothing result stops the call with
            ' UFSGeneralException before anything is sent.
            url = buildURL()
            If url Is Nothing Then
                Throw New UFSGeneralException(GlobalConstants.NULL_INPUT_MSG)
            Else
                paymentService.Url = url
            End If
            ' The request travels in the IO object; if it is Nothing or fails the type check, a
            ' UFSGeneralException is thrown and then recorded by the catches below rather than
            ' escaping run.
            If _ioObject_o Is Nothing Then
                Throw New UFSGeneralException("Null IO Object")
            Else
                ' This passes when a new RetrieveRequest is an instance of the runtime type of
                ' _ioObject_o; the CType below performs the actual conversion.
                If Not _ioObject_o.GetType().IsInstanceOfType(New RetrieveRequest()) Then
                    Throw New UFSGeneralException("Illegal Object Type")
                End If
            End If

            _logger_U.debug("Sending RetrieveTransaction Message to the server :" + url)

            retReq = CType(IOObject, RetrieveRequest)
            ' A blocking SOAP call; transport failures arrive as WebException and server faults as
            ' SoapException, and each is handled below.
            Dim retResponse As RetrieveResponse = paymentService.ElreTraGetTxForPayment(retReq)

            _logger_U.debug("RetrieveResponse received from the server :" + url)

            ' The response replaces the request in the same slot, so callers read the result from
            ' IOObject once run returns.
            IOObject = retResponse

        Catch uFSCE As BelnoZoException
            _logger_U.debug("Error: Invalid URL values set")
            _logger_U.debug(uFSCE.Message, uFSCE)
            _logger_U.error(uFSCE.Message)
            _runException_j = uFSCE

        Catch soapExcp As SoapException
            _logger_U.debug("Error: Service Exception")
            _logger_U.debug(soapExcp.Message, soapExcp)
            _logger_U.error(soapExcp.Message)
            _runException_j = soapExcp

        Catch webExcp As WebException
            _logger_U.debug("Error: Web Exception")
            _logger_U.debug(webExcp.Message, webExcp)
            _logger_U.error(webExcp.Message)
            _runException_j = webExcp

        Catch genExcp As Exception
            _logger_U.debug("Error: General Exception")
            _logger_U.debug(genExcp.Message, genExcp)
            _logger_U.error(genExcp.Message)
            _runException_j = genExcp

        Finally
            ' This pairs with the pushContext at the top of the Try and runs whether the call
            ' succeeded or failed.
            UFSClientLogger.removeContext()
        End Try

    End Sub

End Class
