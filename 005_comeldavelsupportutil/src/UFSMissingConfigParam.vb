Option Strict On
Option Explicit On

Imports System

''' <summary>
''' Missing config parameter error class for UFS
''' </summary>
''' <seealso>Error classes</seealso>

Public Class UFSMissingConfigParam
    Inherits UFSGeneralException
    ''' <exclude></exclude> 
    ''' <summary>
    ''' constructor
    ''' </summary>
    Public Sub New()
        ' Thrown by UFSClientLogger.getProperty when a key is absent or its value is Nothing. The
        ' message ends with a space and the key name.
        MyBase.New()
    End Sub

    ''' <exclude></exclude> 
    ''' <summary>
    ''' constructor
    ''' </summary>
    ''' <param name="message">
    ''' the error message
    ''' </param>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    ''' <exclude></exclude> 
    ''' <summary>
    ''' constructor
    ''' </summary>
    ''' <param name="cause">
    ''' the cause of the exception
    ''' </param>
    Public Sub New(ByVal cause As System.Exception)
        ' Unlike the sibling classes, this forwards only the cause. UFSGeneralException then
        ' supplies the empty message.
        MyBase.New(cause)
    End Sub

    ''' <exclude></exclude> 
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
