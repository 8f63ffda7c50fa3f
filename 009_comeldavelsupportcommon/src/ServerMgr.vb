Imports System
Imports System.Collections

Imports com.eldavel.support.util
Imports com.eldavel.support.communication

Public Class ServerMgr

	#Region " Data Members "

	'logger instance
	Protected	Shared	_logger_U As UFSClientLogger = Nothing

	'Arraylist of servers - cold data only
	Protected	_servers_j As ArrayList = Nothing

	Protected	Shared	SERVER_IP_PROP As String = "SWITCH_IP_ADDRESSES"
	'index of the active server
	Protected	_activeServer_i As Integer = 0

	#End Region

	#Region " Public "

	Public Sub New(ByVal _configMgr As IUFSConfigMgr)

	        _servers_j = new ArrayList
		if _logger_U Is Nothing Then
      				_logger_U = UFSClientLogger.getLogger(Me.GetType.Name)
		End If

		'get the switch IPs from the config file
		Dim servers As String = CommonFunctions.getProperty(_configMgr, SERVER_IP_PROP, _logger_U)
		'parse the servers string and push the data into the _servers arraylist
		parseServers(servers)
		_logger_U.info("Working with Server " & getActiveServerData.getIPAddress)
	End Sub

	''' <summary>
	'''	returns the index of the active server
	''' </summary>
	Protected Function getActiveServerIndex() As Integer
		Return _activeServer_i
	End Function

	Protected Sub setActiveServerIndex(ByVal i As Integer)
		_activeServer_i = i
	End Sub

       Public Property ActiveServerIndex() As Integer
           Get
               Return _activeServer_i
           End Get
           Set(ByVal value As Integer)
               _activeServer_i = value
           End Set
       End Property

	''' <summary>
	'''	returns the active server data based on the index in the array list
	''' </summary>
	Protected Function getActiveServerData() As ServerData
		Return _servers_j(ActiveServerIndex)
	End Function

       Public ReadOnly Property ActiveServerData() As ServerData
           Get
               Return _servers_j(ActiveServerIndex)
           End Get
       End Property

	''' <summary>
	'''	provides a server per the policy
	''' </summary>
	''' <param name="_messenger">
	'''	The client messenger
	''' </param>
	Public Function selectServerForReq(ByVal _messenger As IClientMessenger) As ServerData
		Return getActiveServerData()
	End Function

	''' <summary>
	'''	mark a server as timed out - switch to the next server in the list
	'''	if _server is the active server
	''' </summary>
	''' <param name="_server">
	'''	The server data to be marked as timed out
	''' </param>
	Public Sub markServerTimeout(ByVal _server As ServerData)

		Dim msData As ServerData = _servers_j(getActiveServerIndex)
		If (msData.getIPAddress.Equals(_server.getIPAddress) And (msData.getPort = _server.getPort)) Then
               Dim size As Integer = _servers_j.Count
			setActiveServerIndex((getActiveServerIndex() + 1) Mod size)
			_logger_U.info("Switching from Server " & msData.getIPAddress & " to Server " & getActiveServerData().getIPAddress)
		End If
	End Sub

	Protected Sub parseServers(ByVal _servers As String)
		For Each server As String In _servers.Split(",")
			Try
				' We do not put the elements in idle servers. They will be moved into the active/dead
				' servers when the appropriate criterion triggers a check
				Dim serverdata As New ServerData(server)
				_servers_j.Add(serverdata)
			Catch _ex As Exception
				_logger_U.fatal(GlobalConstants.INVALID_VALUE_MSG + " " + SERVER_IP_PROP)
				Throw New UFSInvalidValueForConfigParam(GlobalConstants.INVALID_VALUE_MSG + " " + SERVER_IP_PROP)
			End Try
		Next server
	End Sub

	#End Region
End Class
