Imports System
Imports System.Text

Imports com.eldavel.support.util

''' <summary>
''' DALRORIXRequestTimedOut indicates that requested action did not complete within a reasonable amount of time.
''' This error may or may not have affected the eventual outcome of the action.  
''' </summary>
Public Class DALRORIXRequestTimedOut
    Inherits UFSGeneralException

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal cause As Exception)
        MyBase.New(cause)
    End Sub

    Public Sub New(ByVal message As String, ByVal cause As Exception)
        MyBase.New(message, cause)
    End Sub
End Class

''' <summary>
''' BelnoZoException indicates that communication with the host was not successful, the action may or may not
''' have been completed. This error may or may not have affected the eventual outcome of the action.
''' </summary>
Public Class BelnoZoException
    Inherits UFSGeneralException

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal cause As Exception)
        MyBase.New(cause)
    End Sub

    Public Sub New(ByVal message As String, ByVal cause As Exception)
        MyBase.New(message, cause)
    End Sub
End Class

''' <summary>
''' ClientMessenger is an abstract base class for all client to server communication objects.
''' It Provides the basic building blocks for all communication objects.<br>
''' All the member methods are intensionally not made protected or virtual to ensure that no subclass 
''' totally over rides the intended behaviour for these method. All subclasses that type of these methods
''' are expected to either overload or use them as part of the private implementations.<br>  
''' </summary>
Public MustInherit Class ClientMessenger
    Implements IClientMessenger

    Protected _ioObject_o As Object
    Protected _ipAddress_s As String
    Protected _port_i As Integer
    Protected _timeOut_l As Long
    Protected _isSecure_b As Boolean
    Protected _endPointSuffix_s As String
    Protected _txContext_s As String
    Protected _mainLogger_u As UFSClientLogger
    Protected _runException_j As Exception

    Public Shared URLPREFIXNONSECURE As String = "http://"
    Public Shared URLPREFIXSECURE As String = "https://"

    ''' <summary>
    ''' IO Object Setter method: To be used for setting the request object before sending, and access the
    ''' response object on return.
    ''' </summary>
    Public Sub setIOObject(ByVal _obj As Object) Implements IClientMessenger.setIOObject
        _ioObject_o = _obj
    End Sub

    ''' <summary>
    ''' IOObject Accessor method: To be used to get the current IO Object.
    ''' </summary>
    ''' <returns>System.Object - Current IOObject</returns>
    Public Function getIOObject() As Object Implements IClientMessenger.getIOObject
        Return _ioObject_o
    End Function

    Public Property IOObject() As Object Implements IClientMessenger.IOObject
        Get
            Return _ioObject_o
        End Get
        Set(ByVal Value As Object)
            _ioObject_o = Value
        End Set
    End Property

    ''' <summary>
    ''' IP Setter method: To be used for setting the IP Address of the host to which the request has to be sent.
    ''' </summary>
    Public Sub setIP(ByVal _ipAddress As String) Implements IClientMessenger.setIP
        _ipAddress_s = _ipAddress
    End Sub

    ''' <returns>System.String - Current IP Address</returns>
    Public Function getIP() As String Implements IClientMessenger.getIP
        Return _ipAddress_s
    End Function

    Public Property IP() As String Implements IClientMessenger.IP
        Get
            Return _ipAddress_s
        End Get
        Set(ByVal Value As String)
            _ipAddress_s = Value
        End Set
    End Property

    ''' <summary>
    ''' Port Setter method: To be used to set the port of the host to which the request has to be sent.
    ''' </summary>
    Public Sub setPort(ByVal _port As Integer) Implements IClientMessenger.setPort
        _port_i = _port
    End Sub

    ''' <returns>System.Integer - Current Port number</returns>
    Public Function getPort() As Integer Implements IClientMessenger.getPort
        Return _port_i
    End Function

    Public Property Port() As Integer Implements IClientMessenger.Port
        Get
            Return _port_i
        End Get
        Set(ByVal Value As Integer)
            _port_i = Value
        End Set
    End Property

    ''' <summary>
    ''' TimeOut value setter method. To be used to set the value of TimeOut in number of milliseconds
    ''' to wait within the system before timing out on the request.
    ''' </summary>
    Public Sub setTimeOut(ByVal _tm As Long) Implements IClientMessenger.setTimeOut
        _timeOut_l = _tm
    End Sub

    ''' <returns>System.Long - Current TimeOut Value</returns>
    Public Function getTimeOut() As Long Implements IClientMessenger.getTimeOut
        Return _timeOut_l
    End Function

    Public Property TimeOut() As Long Implements IClientMessenger.TimeOut
        Get
            Return _timeOut_l
        End Get
        Set(ByVal Value As Long)
            _timeOut_l = Value
        End Set
    End Property

    ''' <summary>
    ''' Secure setter method: To be used to indicate to the messenger that all communication needs to be SSL 
    ''' Secured. 
    ''' </summary>
    Public Sub setSecure(ByVal _isSecure As Boolean) Implements IClientMessenger.setSecure
        _isSecure_b = _isSecure
    End Sub

    ''' <returns>System.Boolean - Current Secure (SSL Enabled) Value</returns>
    Public Function getSecure() As Boolean Implements IClientMessenger.getSecure
        Return _isSecure_b
    End Function

    Public Property Secure() As Boolean Implements IClientMessenger.Secure
        Get
            Return _isSecure_b
        End Get
        Set(ByVal Value As Boolean)
            _isSecure_b = Value
        End Set
    End Property

    ''' <summary>
    ''' URL Suffix setter method. To be used to set the endpoint of the service at the server. 
    ''' </summary>
    Public Sub setURLSuffix(ByVal _suffix As String) Implements IClientMessenger.setURLSuffix
        _endPointSuffix_s = _suffix
    End Sub

    ''' <returns>System.String - Current URL Suffix</returns>
    Public Function getURLSuffix() As String Implements IClientMessenger.getURLSuffix
        Return _endPointSuffix_s
    End Function

    Public Property URLSuffix() As String Implements IClientMessenger.URLSuffix
        Get
            Return _endPointSuffix_s
        End Get
        Set(ByVal Value As String)
            _endPointSuffix_s = Value
        End Set
    End Property

    ''' <summary>
    ''' Response Code Accessor method. To be used to access the Response Code from the IO Object 
    ''' </summary>
    ''' <returns>System.String - Current Response Code</returns>
    ''' <exception cref="com.eldavel.support.util.UFSGeneralException">UFSGeneralException</exception>
    Public Function getResponseCode() As String Implements IClientMessenger.getResponseCode
        Return _getResponseCode(_ioObject_o)
    End Function

    Public ReadOnly Property ResponseCode() As String Implements IClientMessenger.ResponseCode
        Get
            Return _getResponseCode(_ioObject_o)
        End Get
    End Property

    ''' <summary>
    ''' This is a private method for getResponseCode to avoid recursive calls. 
    ''' </summary>
    ''' <param name="paramIOObject">System.Object</param>
    ''' <returns>System.String - Current Response Code</returns>
    ''' <exception cref="com.eldavel.support.util.UFSGeneralException">UFSGeneralException</exception>
    Private Function _getResponseCode(ByVal paramIOObject As Object) As String
        If paramIOObject Is Nothing Then
            _mainLogger_u.warn("getResponseCode method cannot be used for null IOobject")
            Return Nothing
        End If

        Dim fieldName As String = "responseCode"
        Dim result As String
        Try
            Dim code As String
            Dim field As System.Reflection.FieldInfo = paramIOObject.GetType().GetField(fieldName)
            If field Is Nothing Then
                code = Nothing
                _mainLogger_u.error("responseCode field not found in the IOObject")
            Else
                code = CStr(field.GetValue(paramIOObject))
            End If
            result = code
        Catch e As Exception
            _mainLogger_u.error("getResponseCode method not found in the IOObject", e)
            result = Nothing
        End Try
        Return result
    End Function

    Public Sub New()
        _timeOut_l = 20000
    End Sub

    ''' <summary>
    ''' Execute : execute a network communication on the current thread. 
    ''' </summary>
    ''' <exception cref="com.eldavel.support.communication.BelnoZoException">BelnoZoException</exception>
    ''' <exception cref="com.eldavel.support.util.UFSGeneralException">UFSGeneralException</exception>
    Public Sub execute() Implements IClientMessenger.execute
        Try
            Dim runThread As New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf run))
            _runException_j = Nothing
            runThread.Start()
            runThread.Join(CInt(getTimeOut()))

            If runThread.IsAlive Then
                _mainLogger_u.debug("Interrupting " + Me.GetType().Name + " thread")
                runThread.Interrupt()
                _mainLogger_u.debug("Timing out on " + Me.GetType().Name + " internally")
                Throw New DALRORIXRequestTimedOut(GlobalConstants.TIME_OUT)
            End If

            If Not _runException_j Is Nothing Then
                Throw _runException_j
            End If

        Catch stateExcp As System.Threading.ThreadStateException
            _mainLogger_u.debug(stateExcp.Message, stateExcp)
            _mainLogger_u.error("Error: " + stateExcp.Message)
            Throw New UFSGeneralException(stateExcp.Message)

        Catch interruptExcp As System.Threading.ThreadInterruptedException
            _mainLogger_u.debug(interruptExcp.Message, interruptExcp)
            _mainLogger_u.error("Error: " + interruptExcp.Message)
            Throw New UFSGeneralException(interruptExcp.Message)

        Catch webExcp As System.Net.WebException
            _mainLogger_u.debug(webExcp.Message, webExcp)
            _mainLogger_u.error("Error: " + webExcp.Message)
            Throw New BelnoZoException(webExcp.Message)

        Catch uFSCE As BelnoZoException
            _mainLogger_u.debug(uFSCE.Message, uFSCE)
            _mainLogger_u.error("Error: " + uFSCE.Message)
            Throw New BelnoZoException(uFSCE.Message)

        Catch timeOutExcp As DALRORIXRequestTimedOut
            _mainLogger_u.debug(timeOutExcp.Message, timeOutExcp)
            _mainLogger_u.error("Error: " + timeOutExcp.Message)
            Throw New DALRORIXRequestTimedOut(timeOutExcp.Message)

        Catch genExcp As Exception
            _mainLogger_u.debug(genExcp.Message)
            _mainLogger_u.error("Error: " + genExcp.Message)
            Throw New UFSGeneralException(genExcp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Run: Runnable interface implementation. Will be used to execute a network communication on a thread. 
    ''' This method must never be called directly but by Thread.Start only. 
    ''' </summary>
    Public Overridable Sub run()
    End Sub

    ''' <summary>
    ''' This method gets an IP and a port number set inside an Messenger class and 
    ''' builds a URL using these two values.
    ''' </summary>
    ''' <returns>String The assembled URL</returns>
    ''' <exception cref="com.eldavel.support.util.UFSGeneralException">UFSGeneralException</exception>
    Protected Function buildURL() As String
        Dim url As String
        Dim urlBuilder As StringBuilder = Nothing
        url = Nothing

        If Not getIP() Is Nothing Then
            urlBuilder = New StringBuilder()
            If getSecure() Then
                urlBuilder.Append(URLPREFIXSECURE)
            Else
                urlBuilder.Append(URLPREFIXNONSECURE)
            End If
            urlBuilder.Append(getIP())
            urlBuilder.Append(":")
            If getPort() <= 0 Then
                Throw New UFSGeneralException(GlobalConstants.NULL_INPUT_MSG)
            End If
            urlBuilder.Append(getPort())
            If _endPointSuffix_s Is Nothing OrElse _endPointSuffix_s.Trim().Equals("") Then
                Throw New UFSGeneralException(GlobalConstants.NULL_INPUT_MSG)
            End If
            urlBuilder.Append(_endPointSuffix_s)
            url = urlBuilder.ToString()
        Else
            Throw New UFSGeneralException(GlobalConstants.NULL_INPUT_MSG)
        End If

        Return url
    End Function

End Class
