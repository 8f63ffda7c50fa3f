Option Strict On
Option Explicit On

Imports System

''' <summary>
''' General exception class for UFS
''' </summary>
''' <seealso>Error classes</seealso>

Public Class UFSGeneralException
    Inherits System.ApplicationException
    ''' <summary>
    ''' constructor
    ''' </summary>
    Public Sub New()
        ' Base of all the UFS error types here. Catching it catches missing-parameter,
        ' invalid-value and system errors alike.
        MyBase.new()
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
        ' An empty message keeps Message empty instead of the framework default. The wrapped
        ' exception is kept as InnerException.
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
