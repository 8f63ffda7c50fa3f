Option Strict On
Option Explicit On

Imports System

''' <summary>
''' Invalid config parameter value error class for UFS
''' </summary>
''' <seealso>Error classes</seealso>

Public Class UFSInvalidValueForConfigParam
    Inherits UFSGeneralException
    ''' <summary>
    ''' constructor
    ''' </summary>
    Public Sub New()
        ' Thrown by UFSClientLogger when a log status is neither ON nor OFF, or when converting a
        ' file count or size raises FormatException. The message ends with the key name.
        MyBase.New()
    End Sub

    ''' <summary>
    ''' constructor
    ''' </summary>
    ''' <param name="message">
    ''' the error message
    ''' </param>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' constructor
    ''' </summary>
    ''' <param name="cause">
    ''' the cause of the exception
    ''' </param>
    Public Sub New(ByVal cause As System.Exception)
        ' Uses an empty message, so Message is empty and the cause carries the detail.
        MyBase.New(String.Empty, cause)
    End Sub

    ''' <summary>
    ''' constructor
    ''' </summary>
    ''' <param name="message">
    ''' the error message
    ''' </param>
    ''' <param name="cause">
    ''' the cause of the exception
    ''' </param>
    Public Sub New(ByVal message As String, ByVal cause As System.Exception)
        MyBase.New(message, cause)
    End Sub

End Class
