Option Strict On
Option Explicit On

Imports System

''' <summary>
''' GlobalFunctions for UFS
''' </summary>
''' <seealso>GlobalConstants</seealso>

Public Class GlobalFunctions

    Protected logger_U As Object = Nothing
    Private Shared className_S As String = "GlobalFunctions"

    'Security
    Private Shared keyInfo_S As Integer = 512
    Protected randomGenerator_J As New Random()

    ''' <summary>
    ''' Generates the UID 
    ''' </summary>
    ''' <returns>
    ''' returns a String UID 16 byte
    ''' </returns>
    Public Shared Function generateId() As String
        Dim id As String = String.Empty
        Try
            ' Returns the Guid in its 36-character hyphenated text form. If anything throws, the
            ' empty string is returned instead of an exception.
            id = System.Guid.NewGuid.ToString()
            Return id

        Catch ex As Exception

            Return id
        End Try
    End Function
End Class
