Option Strict On
Option Explicit On

Imports System

''' <summary>
''' System error class for UFS
''' </summary>
''' <seealso>Error classes</seealso>

Public Class UFSSystemError
    Inherits UFSGeneralException
    ''' <summary>
    ''' constructor
    ''' </summary>
    Public Sub New()
        ' Derives from UFSGeneralException, so a catch for that type also catches this one.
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
        ' Passes an empty message rather than none, so Message reads as an empty string instead of
        ' the framework's default text, and the cause is kept as InnerException.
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
