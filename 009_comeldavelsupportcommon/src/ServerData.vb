Imports System

Imports com.eldavel.support.util

Public Class ServerData

	#Region " Public Data Members "

	Public Shared ACTIVE_STATUS As Integer		= 1
	Public Shared DEAD_STATUS As Integer		= -1

	#End Region

	#Region " Private Data Members "

	Private	_iPAddress_s As String
	Private	_port_i As Integer
	Private	_status_i As Integer

	#End Region

	#Region " Constructor "

	''' <summary>
	'''	Constructor
	''' </summary>
	Public Sub New()
		_iPAddress_s = String.Empty
		_port_i = 0
		_status_i = ServerData.ACTIVE_STATUS 	'default value if not DEAD
	End Sub

	''' <summary>
	'''	Constructor
	''' </summary>
	''' <param name="_ipAndPort">
	'''	An IP and port added together as a string with : as the separator
	''' </param>
	Public Sub New(ByVal _ipAndPort As String)
		parseIPAndPort(_ipAndPort.Trim())
		_status_i = ACTIVE_STATUS 	'set the status
	End Sub

	#End Region

	#Region " Public Methods "

	Public Function getIPAddress() As String
		Return _iPAddress_s
	End Function

	Public Sub setIPAddress(ByVal _str As String)
		_iPAddress_s = _str
	End Sub

       Public Property IPAddress() As String
           Get
               Return _iPAddress_s
           End Get
           Set(ByVal value As String)
               _iPAddress_s = value
           End Set
       End Property


	Public Function getPort() As Integer
		Return _port_i
	End Function

	Public Sub setPort(ByVal i As Integer)
		_port_i = i
	End Sub

       Public Property Port() As Integer
           Get
               Return _port_i
           End Get
           Set(ByVal value As Integer)
               _port_i = value
           End Set
       End Property


	Public Function getStatus() As Integer
		Return _status_i
	End Function

	Public Sub setStatus(ByVal i As Integer)
		_status_i = i
	End Sub

       Public Property Status() As Integer
           Get
               Return _status_i
           End Get
           Set(ByVal value As Integer)
               _status_i = value
           End Set
       End Property

	#End Region

	#Region " Private Methods "

	''' <summary>
	'''	Parses the IP and the port appended which is then used to set the _port_i and _iPAddress_s
	'''	variables.
	'''	throws an UFSInvalidValueForConfigParam exception if any of the input is invalid
	''' </summary>
	Private Sub parseIPAndPort(ByVal _ipPort As String)
		Dim invalid As Boolean = false

		Dim sep As Integer = _ipPort.IndexOf(":")
		If sep >= 0 Then
			Dim ip As String = _ipPort.Substring(0, sep)
			' This part throws the exception of the IP is not correct
			parseIP(ip)

			Dim _strPort_s As String = _ipPort.Substring(sep + 1)
			Try
				setPort(Integer.Parse(_strPort_s))
				If getPort < 1 Then
					invalid = true
				End If
			Catch ex As FormatException
				invalid = true
			End Try
		Else
			invalid = true
		End If
		If (invalid) Then
			Throw new UFSInvalidValueForConfigParam()
		End If
	End Sub

	''' <summary>
	'''	Parses a string representation of an IP address and sets the _iPAddress_s variable if the input
	'''	is valid. throws an UFSInvalidValueForConfigParam exception if the IP is invalid
	''' </summary>
	Private Sub parseIP(ByVal _ip As String)
		Dim invalid As Boolean = false

           Dim octets() As String = _ip.Split(".")

		if (octets.GetLength(0) <> 4) Then
			Throw New UFSInvalidValueForConfigParam()
		End If
		Dim i As Short

		Dim value As Short
		For i = 0 To CType(octets.GetLength(0) - 1, short)
			Try
				value = CType(short.Parse(octets(i)), Short)

				If value < 0 Or value > 255 Then		'negative or above 255 not allowed
					Throw New UFSInvalidValueForConfigParam()
				End If
				If (value = 0 And i = 0) Then 'all zero not allowed
					Throw New UFSInvalidValueForConfigParam()
				End If
			Catch _ex As FormatException
				Throw New UFSInvalidValueForConfigParam()
			Catch _ex As Exception
				Throw _ex
			End Try
		Next

		setIPAddress(_ip)

		If (Not invalid) Then
			setIPAddress(_ip)
		Else
			Throw new UFSInvalidValueForConfigParam()
		End If
	End Sub

	#End Region

End Class
