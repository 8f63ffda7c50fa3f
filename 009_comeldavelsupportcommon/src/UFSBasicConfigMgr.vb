Imports System
Imports System.IO
Imports Microsoft.VisualBasic

Imports com.eldavel.support.util

''' <summary>
''' Loads a key=value property file into a shared table and answers lookups by key. The first
''' getInstance call creates the single instance and reads the file through UFSBasicConfigMgrInit.
''' Later calls return that instance and ignore the path they pass. Each failure to check, open or
''' read the file is logged and thrown as UFSConfigMgrException.
''' </summary>
Public Class UFSBasicConfigMgr : Implements IUFSConfigMgr

	#Region " Private Data Member "

	'_logger_U
	Protected	Shared	_logger_U As UFSClientLogger = Nothing

	'	Private static global instance of this class
	Private Shared _theOnlyInstance_U As UFSBasicConfigMgr = Nothing
	Private Shared	_bAlreadyExists As Boolean = False
	Private Shared _configProperties_U As Hashtable = Nothing

	#End Region

	#Region " Constructors "

	Private Sub New()
	End Sub

	#End Region

	#Region " Public "

	Public Shared Function getInstance(ByVal _fileloc As String) As UFSBasicConfigMgr
		if _bAlreadyExists then
			Return _theOnlyInstance_U
		Else
			_theOnlyInstance_U = New UFSBasicConfigMgr
			_configProperties_U = new Hashtable
			_logger_U = UFSClientLogger.getLogger("UFSBasicConfigMgr")
			UFSBasicConfigMgrInit(_fileloc)
			' This is set only after a successful load, so a failed load leaves it False and the
			' next call rereads the file.
			_bAlreadyExists = true
			Return _theOnlyInstance_U
		End If
	End Function

       ''' <summary>
       ''' Keys match exactly as they were taken from the left of '=' in the file, case included.
       ''' </summary>
       Public Function getProperty(ByVal _propertyName As String) As String Implements IUFSConfigMgr.getProperty
           Return CStr(_configProperties_U.Item(_propertyName))
       End Function

	#End Region

	#Region " Private Methods "

	Private Shared Sub UFSBasicConfigMgrInit(ByVal _fileLoc As String)

		Dim msg As String = Nothing

		' The UFSConfigMgrException thrown here is caught by the Catch below and thrown again with
		' the "Unexpected exception" message.
		Try 'check if the file exists or not
			If Not File.Exists(_fileLoc) Then
				msg = "Invalid file location " & _fileLoc
				_logger_U.error(msg)
				Throw New UFSConfigMgrException(msg)
			End If
		Catch _ex As Exception
			msg = "Unexpected exception " & _ex.Message & " while opening property file " _
				& _fileLoc
			_logger_U.error(msg)
			Throw New UFSConfigMgrException(msg)
		End Try

		Dim stream As StreamReader

		Try
			stream = New StreamReader(_fileLoc)
		Catch _ex As FileNotFoundException
				msg = "Cannot read file or file " & _fileLoc & " does not exist"
				_logger_U.error(msg)
				Throw New UFSConfigMgrException(msg)
		Catch _ex As Exception
				msg = "Unexpected exception " & _ex.Message & " while opening property file " _
					& _fileLoc
				_logger_U.error(msg)
				Throw New UFSConfigMgrException(msg)
		End Try

		Try 'read the file
			Do
				Dim line As String = stream.ReadLine
				If line Is Nothing Then Exit Do
				line = line.Trim()	'remove eoln, trailing and leading blanks
			   'meaningful_line:
				If (line.Length > 0 AndAlso (Not line.StartsWith("#"))) Then
					' InStr is 1-based and returns 0 when there is no '='. So indx > 1 skips lines
					' without '=' and lines that begin with it. For "port=80", indx is 5, the key
					' is "port" and Substring(5) gives "80".
					Dim indx As Short = InStr(line, "=")
					If indx > 1 Then
						Dim key As String = String.Empty
						Dim value As String = String.Empty
						Key = [Left](line, indx-1)
						value = line.Substring(indx)
						' When a key appears more than once, the last value wins.
						If Not _configProperties_U.ContainsKey(key) Then
							_configProperties_U.Add(key, value)
						Else
							_configProperties_U(key) = value
						End If
					End If
				End If
			Loop
		Catch _ex As IOException
			msg = "Could not open or read file " & _fileLoc
			_logger_U.error(msg)
			Throw New UFSConfigMgrException(msg)
		Catch _ex As Exception
			msg = "Unexpected exception " & _ex.Message & " while opening or reading property file " _
				& _fileLoc
			_logger_U.error(msg)
			Throw New UFSConfigMgrException(msg)
		Finally
			' The reader is closed whether the read succeeds or fails.
			stream.Close()
		End Try
	End Sub

	#End Region

End Class
