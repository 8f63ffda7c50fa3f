Imports System
Imports System.IO

Imports com.eldavel.support.util
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic

Public Class UFSBasicSecurityMgr : Implements IUFSSecurityMgr

	#Region " Private Data Member "

	protected	Shared	_logger_U As UFSClientLogger = Nothing

	'	Private static global instance of this class
	Private Shared	_theOnlyInstance_U As  IUFSSecurityMgr = Nothing

	Private Shared	_bAlreadyExists As Boolean = False

	' We need fileLoc to reopen security file to persist a
	' new password in security file.
	Private		_fileLocation_s As String = Nothing

	Private Shared	_securityProps_u As Hashtable = Nothing

	Private 	_securityFileInput_u As StreamReader

	Private 	_securityFileOutput_u As StreamWriter

	' Nonce is used for salting the password
	Private Shared	_nonce_S As String = "ItSihNsYzB495QQ6J5MXr0/O1rI="

	#End Region

	#Region " Constructors "

	''' <summary>
	'''	Constructor to create an instance of UFSBasicSecurityMgr.
	'''	Opens the security file.
	'''
	''' </summary>
	Private Sub New(ByVal _keyFileLoc As String)

		MyBase.New()

		_securityProps_u = New Hashtable
		_logger_U = UFSClientLogger.getLogger("UFSBasicSecurityMgr")

		_fileLocation_s = _keyFileLoc
		Dim msg As String = Nothing

		'	Open the file
		Try
			_securityFileInput_u = New StreamReader(_fileLocation_s)
		Catch _ex As FileNotFoundException
				msg = "Cannot read file or file " & _fileLocation_s & " does not exist"
				_logger_U.error(msg)
				Throw New UFSSecurityMgrException(msg)
		Catch _ex As Exception
				msg = "Unexpected exception " & _ex.Message & " while opening property file " _
					& _fileLocation_s
				_logger_U.error(msg)
				Throw New UFSSecurityMgrException(msg)
		End Try

	End Sub

	#End Region

	#Region " Public Methods "

	Public Shared Function getInstance(ByVal _keyFileLoc As String) As IUFSSecurityMgr
		If _bAlreadyExists Then
			Return _theOnlyInstance_U
		Else
			_theOnlyInstance_U = New UFSBasicSecurityMgr(_keyFileLoc)
			_bAlreadyExists = True
			Return _theOnlyInstance_U
		End If ' _theOnlyInstance_U != null
	End Function

	''' <summary>
	'''  	Get the password for a particular machine id.
	''' </summary>
	Public Function getPassword(ByVal _machineId As String) As String Implements IUFSSecurityMgr.getPassword
		Dim pwd As String = Nothing
		Dim msg As String = Nothing

		' finally store the obtained value in a global variable
           ' Here we are NOT associating Machine ID with KEY ID
		SyncLock _securityProps_u
			' Read the file
			If _securityFileInput_u Is Nothing Then
				_securityFileInput_u = New StreamReader(_fileLocation_s)
			End If
			Dim line As String
			Dim indx As Short
			Try
				Do
					line = _securityFileInput_u.ReadLine
					If line Is Nothing Then Exit Do
					line = line.Trim()
					'meaningful_line:
					If (line.Length > 0 AndAlso (Not line.startsWith("#"))) Then
						indx = InStr(line, "=")
						If (indx > 1) Then
							Dim key As String = string.Empty
							Dim value As String = string.Empty
							Key = Left(line, indx-1)
							value = line.Substring(indx)
							If  Not _securityProps_u.ContainsKey(key) Then
                                   'do not trim the values in password file
                                   ' Subsequent decryption fails because trimming
                                   ' removes the salt
                                   _securityProps_u.Add(key, value)
							Else
								_securityProps_u(key) = value
							End If
						End If
					End If
				Loop
				_securityFileInput_u.Close()
				_securityFileInput_u = Nothing
			Catch _ex As IOException
				msg = "Cannot read from file " & _fileLocation_s & " :" & _ex.message
				_logger_U.error(msg)
				Throw New UFSSecurityMgrException(msg)
			End Try
			pwd = CStr(_securityProps_u.Item(_machineId))
		End SyncLock 'sync on _securityFileInput_u
		Return pwd
	End Function

	''' <summary>
	'''	Store a new password for a machine id in the security file.
	''' </summary>
	Public Sub changePassword(ByVal _machineId As String, ByVal _password As String) Implements IUFSSecurityMgr.changePassword
		Dim msg As String = Nothing

		Try
			If Not _securityFileOutput_u Is Nothing Then
				_securityFileOutput_u.Close()
			End If
			' Reads every entry and closes the reader, so the file can be rewritten whole.
			getPassword(_machineId)
			Dim append As Boolean = False
			_securityFileOutput_u = New StreamWriter(_fileLocation_s, append)
		Catch _ex As FileNotFoundException
			msg = "File " & _fileLocation_s & " does not exist"
			_logger_U.error(msg)
			Throw New UFSSecurityMgrException(msg)
		Catch _ex As Exception
			msg = "Unexpected exception " & _ex.Message & " while opening property file " _
				& _fileLocation_s
			_logger_U.error(msg)
			Throw New UFSSecurityMgrException(msg)
		End Try

		SyncLock _securityProps_u
			' Now write to the file
			Try
				_securityFileOutput_u.WriteLine("#" & "{0:yyyy-MMM-dd HH:mm:ss}", Now)
				_securityProps_u(_machineId) = _password
				For Each key As String In _securityProps_u.Keys
					_securityFileOutput_u.WriteLine(key & "=" & CStr(_securityProps_u(key)))
				Next
				_securityFileOutput_u.Flush()
				_securityFileOutput_u.Close()
			Catch _ex As IOException
				msg = "Cannot write to file " & _fileLocation_s & " :" & _ex.message
				_logger_U.error(msg)
				Throw New UFSSecurityMgrException(msg)
			End Try
		End SyncLock 'sync on props
	End Sub

	Public Function generatePassword() As String Implements IUFSSecurityMgr.generatePassword
		Dim pwd As String = Nothing
		Try

			Const passwordLength As Integer = 12
			Dim randomData As Byte() = New Byte(passwordLength - 1){}

			' create instance of RNGCryptoServicProvider to provide random data
			Using rngService As New RNGCryptoServiceProvider

			' use it to generate a byte array that is randomly filled with data
			rngService.GetNonZeroBytes(randomData)
			End Using
			' convert to string, which is safe to store and display
			pwd = Convert.ToBase64String(randomData)

		Catch _ex As Exception
			_logger_U.debug(_ex, _ex)
			_logger_U.error(_ex, _ex)
			Throw New UFSSecurityMgrException(_ex.message)
		End Try

		return pwd
	End Function

       ''' <summary>
       '''     returns encrypted password.
       ''' </summary>
       ''' <param name="_password">
       ''' </param>
       Public Function encryptPassword(ByVal _password As String) As String Implements IUFSSecurityMgr.encryptPassword
           Dim encryptedPwd As String = Nothing
           Try
               Dim saltedPwd As String = Nothing
               If _password Is Nothing OrElse _password.Trim.Length = 0 Then
                   Throw New Exception("Password is null or empty")
               End If
               saltedPwd = _password + _nonce_S
               Dim byteData() As Byte = New Byte(saltedPwd.Length) {}
               For i As Integer = 0 To (saltedPwd.Length - 1)
                   byteData(i) = Asc(saltedPwd.Substring(i, 1))
               Next i
               encryptedPwd = Convert.ToBase64String(byteData)
           Catch _ex As Exception
               _logger_U.debug(_ex, _ex)
               _logger_U.error(_ex, _ex)
               Throw New UFSSecurityMgrException(_ex.message)
           End Try
           Return encryptedPwd
       End Function

       Public Function decryptPassword(ByVal _password As String) As String Implements IUFSSecurityMgr.decryptPassword
           Dim pwd As String = Nothing
           Try
               If _password Is Nothing OrElse _password.Trim.Length = 0 Then
                   Throw New Exception("Password is null or empty")
               End If

               Dim byteData() As Byte = Convert.FromBase64String(_password)
               Dim strbuf As New System.Text.StringBuilder
               For i As Integer = 0 To byteData.GetLength(0) - 1
                   strbuf.Append(Chr(byteData(i)))
               Next i
               Dim saltedPwd As String = strbuf.ToString

               Dim indx As Integer = saltedPwd.IndexOf(_nonce_S)
               If indx <> -1 Then
                   pwd = saltedPwd.Substring(0, indx)
               Else 'obsolete password or wrong password
                   pwd = _password
               End If
           Catch _ex As Exception
               _logger_U.debug(_ex, _ex)
               _logger_U.error(_ex, _ex)
               Throw New UFSSecurityMgrException(_ex.message)
           End Try

           Return pwd
       End Function

	#End Region
End Class
