Imports System

Imports com.eldavel.support.util

Public Class CommonFunctions

	#Region " Public Functions "

	''' <summary>
	'''	First ensures that a config property is not null or blank, then returns it
	'''	if avaialble. If not raises an appropriate exception
	'''
	'''	This routine will also be used by security mgr to access the key file.
	''' </summary>
	''' <param name="_config">
	'''	The config mgr instance
	''' </param>
	''' <param name="_prop">
	'''	Property key
	''' </param>
	''' <param name="_logger">
	'''	Logger instance to log any messages
	''' </param>
	Public Shared Function getProperty (ByVal _config As IUFSConfigMgr  _
				, ByVal _prop As String _
				, ByVal _logger As UFSClientLogger) As String

		Dim value As String = _config.getProperty(_prop)
		if(value Is Nothing OrElse  value.Trim.Equals(GlobalConstants.BLANK)) then
			If _logger IsNot Nothing Then
				_logger.fatal(GlobalConstants.MISSING_PARAM_MSG + " " + _prop)
			Else
				Console.WriteLine("FATAL ERROR: " + GlobalConstants.MISSING_PARAM_MSG + " " + _prop)
			End If
			Throw new UFSMissingConfigParam(GlobalConstants.MISSING_PARAM_MSG + " " + _prop)
		End If

		return value.Trim()
	End Function

	#End Region

End Class
