Option Explicit On
Option Strict On

''' <summary>
''' Contract for per-machine password handling: lookup and change keyed by machine id, plus a
''' generator and an encrypt/decrypt pair working on password strings.
''' </summary>
Public Interface IUFSSecurityMgr
    ''' <summary>
    ''' Returning Nothing makes ChangePassword throw UFSUnknownMachineIdException.
    ''' </summary>
    Function getPassword(ByVal _machineId As String) As String
    Sub changePassword(ByVal _machineId As String, ByVal _password As String)
    Function generatePassword() As String
    Function encryptPassword(ByVal _password As String) As String
    Function decryptPassword(ByVal _password As String) As String
End Interface
