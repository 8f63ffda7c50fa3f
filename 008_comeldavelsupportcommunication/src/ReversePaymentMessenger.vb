Imports System
Imports System.Web.Services.Protocols

Imports com.eldavel.support.util
Imports com.eldavel.support.communication.payment
Imports System.Net

''' <summary>
''' ReversePaymentMessenger is used for reversing a previsouly made payment
''' </summary>
Public Class ReversePaymentMessenger
    Inherits ClientMessenger

    ''' <summary>
    ''' Endpoint path suffix that the constructor copies into _endPointSuffix_s.
    ''' </summary>
    Private Shared DEFAULT_PAYMENT_URL_SUFFIX As String = "/axis/services/Payment_V_1_2"

    ''' <summary>
    ''' One logger shared by all instances and also handed to _mainLogger_u.
    ''' </summary>
    Protected Shared _logger_U As UFSClientLogger = UFSClientLogger.getLogger("ReversePaymentMessenger")

    ''' <summary>
    ''' Default constructor. 
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _mainLogger_u = _logger_U
        _endPointSuffix_s = DEFAULT_PAYMENT_URL_SUFFIX
        ' Records the logging context active when the messenger is built so run can restore it on
        ' the thread that executes it.
        _txContext_s = UFSClientLogger.peekContext()
    End Sub

    ''' <summary>
    ''' Implementation for the run method defined by the ClientMessenger. 
    ''' </summary>
    Public Overrides Sub run()
        Dim paymentService As PaymentV12LocalService

        Dim url As String = Nothing

        Try
            ' Pushed before any logging or work so that every message from this run carries the
            ' creator's context; it is popped in Finally.
            UFSClientLogger.pushContext(_txContext_s)

            paymentService = New PaymentV12LocalService()

            ' A Nothing URL aborts with UFSGeneralException; otherwise it overrides the proxy's
            ' built-in endpoint.
            url = buildURL()
            If url Is Nothing Then
                Throw New UFSGeneralException(GlobalConstants.NULL_INPUT_MSG)
            Else
                paymentService.Url = url
            End If

            If _ioObject_o Is Nothing Then
                Throw New UFSGeneralException("Null IO Object")
            Else
                ' This succeeds when a fresh ReversePaymentRequest is an instance of the IO
                ' object's runtime type; the CType in the call below does the real conversion.
                If Not _ioObject_o.GetType().IsInstanceOfType(New ReversePaymentRequest()) Then
                    Throw New UFSGeneralException("Illegal Object Type")
                End If
            End If

            _logger_U.debug("Sending ReversePayment Message to the server :" + url)

            ' A synchronous SOAP call that sends the request held in IOObject and blocks until the
            ' server replies or faults.
            Dim reversePayResponse As ReversePaymentResponse = paymentService.ElreTraReversePayment(CType(IOObject, ReversePaymentRequest))
            _logger_U.debug("ReversePaymentResponse received from the server :" + url)

            ' The response overwrites the request, so after run the caller finds the
            ' ReversePaymentResponse in IOObject.
            IOObject = reversePayResponse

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
            ' This always undoes the pushContext done at the start of run, so the context does not
            ' outlive the call.
            UFSClientLogger.removeContext()
        End Try

    End Sub

End Class
