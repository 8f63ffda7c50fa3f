Option Strict On
Option Explicit On 

''' <summary>
''' An IClientMessenger object abstracts the sending of some message to some server and receiving the response.
''' </summary>
Public Interface IClientMessenger

    '##############################################################################
    '#                      P U B L I C   M E T H O D S                           #
    '##############################################################################

    ''' <summary>
    ''' set any transaction specific object to be sent to the server
    ''' </summary>
    ''' <param name="_obj">Client Object containing any required information to be sent to the Server.</param>
    Sub setIOObject(ByVal _obj As Object)

    ''' <summary>
    ''' Returns the IO object
    ''' </summary>
    ''' <returns>Response Server Object</returns>
    Function getIOObject() As Object
    ''' <summary>
    ''' In the shown messengers this holds the request before execution and is replaced by the
    ''' service response after a successful call. Implementers must provide both the get/set methods
    ''' and the property. The interface does not make them agree.
    ''' </summary>
    Property IOObject() As Object

    ''' <summary>
    ''' Set the server IP address
    ''' </summary>
    ''' <param name="_ipAddress">Server IP address</param>
    Sub setIP(ByVal _ipAddress As String)

    ''' <summary>
    ''' return the Ip address
    ''' </summary>
    ''' <returns>Server IP address</returns>
    Function getIP() As String
    Property IP() As String

    ''' <summary>
    ''' Sets the server port number
    ''' </summary>
    ''' <param name="_port">Server Port Number </param>
    Sub setPort(ByVal _port As Integer)

    ''' <summary>
    ''' Gets the server port number
    ''' </summary>
    ''' <returns>Server Port Number</returns>
    Function getPort() As Integer
    Property Port() As Integer

    ''' <summary>
    ''' Sets the timeout value
    ''' </summary>
    ''' <param name="_tm">Timeout value</param>
    Sub setTimeOut(ByVal _tm As Long)

    ''' <summary>
    ''' Gets the timeout value
    ''' </summary>
    ''' <returns>Timeout value</returns>
    Function getTimeOut() As Long
    Property TimeOut() As Long

    ''' <summary>
    ''' Sets the Secure flag value - Boolean value which determines whether url is secure or not
    ''' </summary>
    ''' <param name="_isSecure">Secure value</param>
    Sub setSecure(ByVal _isSecure As Boolean)

    ''' <summary>
    ''' Gets the Secure flag value - Boolean value which determines whether url is secure or not
    ''' </summary>
    ''' <returns>Secure value</returns>
    Function getSecure() As Boolean
    Property Secure() As Boolean

    ''' <summary>
    ''' Sets the URL suffix value - String value the points to a static web service
    ''' </summary>
    ''' <param name="_suffix">URL suffix value</param>
    Sub setURLSuffix(ByVal _suffix As String)

    ''' <summary>
    ''' Gets the URL suffix value - String value the points to a static web service
    ''' </summary>
    ''' <returns>URL suffix value</returns>
    Function getURLSuffix() As String
    Property URLSuffix() As String

    ''' <summary>
    ''' Retuns the Response Code for the last request made (Failure Reason!!) - feature to be implemented separately per request type. 
    ''' </summary>
    ''' <returns>Response Code as String</returns>
    Function getResponseCode() As String
    ''' <summary>
    ''' This property is ReadOnly, so callers can only read the code that the messenger itself
    ''' records for the last request.
    ''' </summary>
    ReadOnly Property ResponseCode() As String

    ''' <summary>
    ''' Executes the Task
    ''' </summary>
    ''' <exception cref="CommunicationException">If any error occurs during execution</exception>
    Sub execute()

End Interface
