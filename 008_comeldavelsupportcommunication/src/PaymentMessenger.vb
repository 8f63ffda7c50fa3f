Option Strict On
Option Explicit On 

Imports System 
Imports System.Web.Services.Protocols
Imports System.Net

Imports com.eldavel.support.util
Imports com.eldavel.support.communication.payment
''' <summary>
''' This class deals with communication with payment Web Services.
''' </summary>
''' <remarks>
''' Revision History :
''' modified for payment v 1.2
''' changed the servicename to Payment_V_1_2
''' </remarks>
Public Class PaymentMessenger
    Inherits ClientMessenger 
        '#######################################################################################################
        '#                                    S T A T I C       D A T A                                        #
        '#######################################################################################################

        ''' <summary>
        ''' Category for logging messages.
        ''' </summary>
        Protected Shared _logger_U As UFSClientLogger = UFSClientLogger.getLogger("PaymentMessenger")
        ''' <summary>
        ''' The path names version 1.2 of the payment service, matching the PaymentV12LocalService
        ''' proxy that run calls.
        ''' </summary>
        Shared DEFAULT_PAYMENT_URL_SUFFIX As String = "/axis/services/Payment_V_1_2"

    '#######################################################################################################
    '#                                P U B L I C       M E T H O D S                                     #
    '#######################################################################################################


    ''' <summary>
    ''' Creates a new instance of PaymentMessenger and initialises Internal Data
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me._mainLogger_u = _logger_U
        Me._endPointSuffix_s = DEFAULT_PAYMENT_URL_SUFFIX
        ' The caller's logging context is captured now so that run can push it again and log under
        ' it.
        Me._txContext_s = UFSClientLogger.peekContext()
    End Sub

    ''' <summary>
    ''' Communicates with PaymentLocator web service
    ''' </summary>
    Public Overloads Overrides Sub run()
        ' Nothing is rethrown from here. Every failure is logged and kept in _runException_j for
        ' the caller to inspect.
        Try
            UFSClientLogger.pushContext(_txContext_s)
            Dim locator As PaymentV12LocalService = New PaymentV12LocalService()
            Dim endPointURL As String = Nothing
            Dim reqObject As PaymentRequest
            Dim resObject As PaymentResponse
            endPointURL = buildURL()

            ' A Nothing URL becomes a general exception, which the last catch records like any
            ' other failure.
            If Not endPointURL Is Nothing Then
                locator.Url = endPointURL
            Else
                Throw New UFSGeneralException(GlobalConstants.NULL_INPUT_MSG)
            End If

            If (_ioObject_o Is Nothing) Then Throw New UFSGeneralException("Null IO Object")

            If Not _ioObject_o.GetType.IsInstanceOfType(New PaymentRequest()) Then Throw New UFSGeneralException("Illegal Object Type")


            _logger_U.debug("Sending PayTransaction Message to the server :" & endPointURL)

            reqObject = CType(Me.IOObject, PaymentRequest)
            ' If this call throws, IOObject still holds the request, because the assignment below
            ' is skipped.
            resObject = locator.ElreTraPayTx(reqObject)
            _logger_U.debug("PaymentResponse received from the server :" & endPointURL)
            ' After a successful call, the slot that held the PaymentRequest holds the
            ' PaymentResponse, so callers read the result through IOObject.
            Me.IOObject = resObject

        Catch ufse_i As BelnoZoException
            _logger_U.debug("Error: Invalid URL values set")
            _logger_U.debug(ufse_i.Message, ufse_i)
            _logger_U.error(ufse_i.Message)
            _runException_j = ufse_i
        Catch soape_i As SoapException
            _logger_U.debug("Error: Service Exception")
            _logger_U.debug(soape_i.Message, soape_i)
            _logger_U.error(soape_i.Message)
            _runException_j = soape_i
        Catch wbe_i As WebException
            _logger_U.debug("Error: Web Exception")
            _logger_U.debug(wbe_i.Message, wbe_i)
            _logger_U.error(wbe_i.Message)
            _runException_j = wbe_i
        Catch e As System.Exception
            _logger_U.debug("Error: General Exception")
            _logger_U.debug(e.Message, e)
            _logger_U.error(e.Message)
            _runException_j = e
        Finally
          ' This undoes the pushContext at the start of run, and it runs on failure as well.
          UFSClientLogger.removeContext()
        End Try
    End Sub

End Class
