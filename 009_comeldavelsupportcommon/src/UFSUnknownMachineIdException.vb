Imports System

Imports com.eldavel.support.util

Public Class UFSUnknownMachineIdException : Inherits UFSGeneralException
	#Region " Constructors "

	''' <summary>
	'''	Constructor
	''' </summary>
	Public Sub New()
	End Sub

	''' <summary>
	'''	Constructor
	''' </summary>
	Public Sub New(ByVal message As String)
		MyBase.New(message)
	End Sub

	''' <summary>
	'''	Constructor
	''' </summary>
	Public Sub New(ByVal cause As Exception)
		MyBase.New(String.Empty, cause)
	End Sub


	''' <summary>
	'''	Constructor
	''' </summary>
	Public Sub New(ByVal message As String, ByVal cause As Exception)
		MyBase.New(message, cause)
	End Sub

	#End Region
End Class
