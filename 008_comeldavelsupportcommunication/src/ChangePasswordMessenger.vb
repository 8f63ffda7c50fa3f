' Sends a password-change request to the login web service and returns its reply through the same
' IO object. The constructor sets the logger and the endpoint suffix, and captures the current
' logging context. Then run restores that context, builds the endpoint URL, checks that an IO
' object of the request type was set, calls the service and replaces the IO object with the
' Response. Failures are logged and kept in the inherited run exception field rather than thrown.
Option Strict On
Option Explicit On 

Imports System 
Imports System.Web.Services.Protocols
Imports System.Net

Imports com.eldavel.support.util
Imports com.eldavel.support.communication.login
''' <summary>
''' This class deals with communication with Login Web Services.
''' </summary>
Public Class ChangePasswordMessenger
    Inherits ClientMessenger 
    '#######################################################################################################
    '#                                    S T A T I C       D A T A                                        #
    '#######################################################################################################

    ''' <summary>
    ''' Category for logging messages.
    ''' </summary>
    Protected Shared _logger_U As UFSClientLogger = UFSClientLogger.getLogger("ChangePasswordMessenger")
    '#######################################################################################################
    '#                                P U B L I C       M E T H O D S                                     #
    '#######################################################################################################

    ''' <summary>
    ''' Creates a new instance of ChangePasswordMessenger and initialises Internal Data
    ''' </summary>
    Public Sub New()
        MyBase.run()
        Me._mainLogger_u = _logger_U
        Me._endPointSuffix_s = "/axis/services/Login"
        ' The context is captured here so that run can push it back before logging and remove it
        ' in the Finally block.
        Me._txContext_s = UFSClientLogger.peekContext()
    End Sub

    ''' <summary>
    ''' Communicates with LoginLocator web service
    ''' </summary>
    Public Overloads Overrides Sub run()
        Try
            UFSClientLogger.pushContext(_txContext_s)
            Dim locator As LoginLocalService = New LoginLocalService()
            Dim endPointURL As String = Nothing
            Dim reqObject As ChangePasswordRequest
            Dim resObject As Response
            endPointURL = buildURL()

            If Not endPointURL Is Nothing Then
                locator.Url = endPointURL
            Else
                Throw New UFSGeneralException(GlobalConstants.NULL_INPUT_MSG)
            End If

            If (_ioObject_o Is Nothing) Then Throw New UFSGeneralException("Null IO Object")

            ' This passes when a new ChangePasswordRequest is an instance of the IO object's
            ' runtime type, which includes the exact type.
            If Not _ioObject_o.GetType.IsInstanceOfType(New ChangePasswordRequest()) Then Throw New UFSGeneralException("Illegal Object Type")

            _logger_U.debug("Sending Message ChangePasswordRequest to the server :" & endPointURL)

            reqObject = CType(Me.IOObject, ChangePasswordRequest)
            resObject = locator.ElreTraChangePassword(reqObject)
            _logger_U.debug("Response received from the server :" & endPointURL)
            ' The request is overwritten, so callers read the Response from the same property once
            ' run returns.
            Me.IOObject = resObject

        Catch ufse_i As BelnoZoException
            _logger_U.debug("Error: Invalid URL values set")
            _logger_U.error(ufse_i.Message)
            _runException_j = ufse_i
        Catch soape_i As SoapException
            _logger_U.debug("Error: Service Exception")
            _logger_U.error(soape_i.Message)
            _runException_j = soape_i
        Catch wbe_i As WebException
            _logger_U.debug("Error: Web Exception")
            _logger_U.debug(wbe_i.Message, wbe_i)
            _logger_U.error(wbe_i.Message)
            _runException_j = wbe_i
        Catch e As System.Exception
            _logger_U.debug("Error: General Exception")
            _logger_U.error(e.Message)
            _runException_j = e
        Finally
          ' This balances the push on every path, including failures.
          UFSClientLogger.removeContext()
        End Try
    End Sub
End Class
