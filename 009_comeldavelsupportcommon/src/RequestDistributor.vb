Imports System

Imports com.eldavel.support.util
Imports com.eldavel.support.communication

Public Class RequestDistributor

	#Region " Private Constants "

	Protected	Shared	REQUEST_TIMEOUT_PROP As String = "REQUEST_TIMEOUT"
	Protected	Shared	IS_FAIL_OVER As String = "FAIL_OVER_CODES"

	#End Region

	#Region " Private Data Members "

	'Patterns Implementation
	Protected		Shared	_instance_J As RequestDistributor

	'logger instance
	Protected	Shared	_logger_U As UFSClientLogger = Nothing

	Protected	_reqTimeout_l As Long
	Protected	_reqFailOverCodes() As String

	Protected	_serverMgr_j As ServerMgr

	#End Region

	#Region " Public Methods "

       Public Shared bAllreadyExists As Boolean = False
	Public Shared objRequestDistributorSingleton As RequestDistributor

	Private Sub New()
	End Sub

   		''' <summary>
  		 '	Singleton using Shared methods
	    '''	Obtains a global instance of this RequestDistributor class.
	    '''
	    ''' </summary>
	Public Shared Function GetRequestDistributorSingleton(ByVal _configMgr As IUFSConfigMgr) As RequestDistributor
       		If bAllreadyExists Then
	            Return objRequestDistributorSingleton
       		Else
                   objRequestDistributorSingleton = New RequestDistributor(_configMgr)
                   bAllreadyExists = True

           		Return objRequestDistributorSingleton
	        End If ' objRequestDistributorSingleton == nothing 
	End Function

	''' <summary>
	'''	Obtains a global instance of this RequestDistributor class.
	'''
	''' </summary>
	Public Shared Function getInstance(ByVal _configMgr As IUFSConfigMgr) As RequestDistributor
		If _instance_J Is Nothing Then
			_instance_J = New RequestDistributor(_configMgr)
		End If
		Return _instance_J
	End Function

	#End Region

	#Region " Protected Methods "

	''' <summary>
	'''	Constructor
	''' </summary>
	Protected Sub New(ByVal _configMgr As IUFSConfigMgr)

		If _logger_U Is Nothing Then
			_logger_U = UFSClientLogger.getLogger(Me.GetType.Name)
		End If

		Dim failover As String = CommonFunctions.getProperty(_configMgr, IS_FAIL_OVER, _logger_U)
		_reqFailOverCodes = parseCodes(failover)

		Dim reqTimeout As String = CommonFunctions.getProperty(_configMgr, REQUEST_TIMEOUT_PROP, _logger_U)
		Try
			_reqTimeout_l = long.Parse(reqTimeout)
			if _reqTimeout_l < 1 then
				_logger_U.fatal(GlobalConstants.INVALID_VALUE_MSG + " " + REQUEST_TIMEOUT_PROP)
				Throw new UFSInvalidValueForConfigParam(GlobalConstants.INVALID_VALUE_MSG + " " + REQUEST_TIMEOUT_PROP)
			End If
		Catch ex As FormatException
			_logger_U.fatal(GlobalConstants.INVALID_VALUE_MSG + " " + REQUEST_TIMEOUT_PROP)
			Throw new UFSInvalidValueForConfigParam(GlobalConstants.INVALID_VALUE_MSG + " " + REQUEST_TIMEOUT_PROP)
		End Try

		_serverMgr_j = new ServerMgr(_configMgr)
	End Sub

	#End Region

	#Region " Public Methods "

	''' <summary>
	'''	This is the only public method in this class for sending a message.
	'''	It sets the IP and port on the ClientMessenger object and then calls execute.
	'''	It will know whether the request timed out, or there is some communication exception
	'''	by looking at certain objects of the _messenger object. Depending on the type of
	'''	error, it calls appropriate functions on the _serverMgr to update the statuses of the
	'''	server
	''' </summary>
	Public Sub sendMessage(ByVal _messenger As IClientMessenger)

		If _messenger Is Nothing Then
			_logger_U.debug(GlobalConstants.NULL_INPUT_MSG + " in sendMessage()")
			Throw new UFSGeneralException(GlobalConstants.NULL_INPUT_MSG)
		End If

		'See if there is an active server, if not, wait for a pre-condition to be set
		Dim _currServer As ServerData = _serverMgr_j.selectServerForReq(_messenger)

		_messenger.IP = _currServer.IPAddress
		_messenger.Port = _currServer.Port
		_messenger.TimeOut = _reqTimeout_l

		'send the message. No need to return anything back. The
		' _messenger instance to which the caller has a reference will be populated
		Try
			_messenger.execute()

			'Switch to available server if currently connected server is dead
			If _messenger.IOObject Is Nothing Then
				_logger_U.debug("IO Object is null. Failover is being called on serverMgr.")
				_serverMgr_j.markServerTimeout(_currServer)
			Else
				Dim respCode As String = _messenger.getResponseCode()
				If isFailover(respCode) Then
					'connection is alive, but response code indicates that failover is needed
					_logger_U.debug("Response Code(" + respCode + ") matches failover codes. Fail-over is being called on serverMgr.")
					_serverMgr_j.markServerTimeout(_currServer)
				Else
					_logger_U.debug("No failover required")
				End If
			End If
		Catch ex As DALRORIXRequestTimedOut
			_serverMgr_j.markServerTimeout(_currServer)
			Throw ex	'let the requestor take care of the exception
		Catch ex As BelnoZoException
			_serverMgr_j.markServerTimeout(_currServer)
			Throw ex
		Catch ex As Exception
			Throw ex
		End Try
	End Sub

	#End Region

	#Region " Private Methods "

	''' <summary>
	'''	parses a line of comma separated codes in to a string array of codes.
	''' </summary>
	''' <param name="paramLine">
	'''	Line of comma separated codes
	''' </param>
	Private Function parseCodes(ByVal paramLine As String) As String()
		Try
			Dim seps(2) As Char
			seps(0) = ","c
			seps(1) = ";"c
			Dim codes() As String = (paramLine.Trim()).Split(seps)
			Dim i As Integer
			For i = 0 to codes.GetLength(0) - 1
				codes(i) = codes(i).Trim()
				Dim index As Integer = codes(i).IndexOf("?")
				If index > 0 Then
					codes(i) = codes(i).Substring(0, index)
				End If
			Next
			Return codes
		Catch ex As Exception
			_logger_U.error(GlobalConstants.INVALID_VALUE_MSG + " " + IS_FAIL_OVER)
			Throw new UFSInvalidValueForConfigParam(GlobalConstants.INVALID_VALUE_MSG + " " + IS_FAIL_OVER)
		End Try
	End Function

	''' <summary>
	'''	Compares the response code with the known failover response codes for equality. Returns
	'''	true if they are equal, else false
	''' </summary>
	''' <param name="_paramResponseCode">
	'''	response code
	''' </param>
	Private Function isFailover(ByVal _paramResponseCode As String) As Boolean

		If _paramResponseCode Is Nothing Then
			Return False
		End If

		Dim _isFailover As Boolean = False

		Dim reqCodeLen As Integer
		Dim respCodeString As String

		' Only checking failover array
		Dim i As Integer
		For i = 0 To _reqFailOverCodes.GetLength(0) - 1
			reqCodeLen = _reqFailOverCodes(i).Length
			respCodeString = _paramResponseCode.Substring(0, Math.Min(reqCodeLen, _paramResponseCode.Length))

			If (reqCodeLen > 0 AndAlso respCodeString = _reqFailOverCodes(i)) Then
				_isFailover = True
				Exit For
			End If
		Next
		Return _isFailover
	End Function

	#End Region
End Class
