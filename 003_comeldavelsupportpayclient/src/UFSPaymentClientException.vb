''' <summary>
''' Pairs an exception message with a caller-supplied error code string, both readable through
''' getters.
''' </summary>
Public Class UFSPaymentClientException
	Inherits ApplicationException

	Private errorCode_s As String

	Public Sub New(ByVal _errorCode As String, ByVal _message As String)
		' Passing the message to the base class makes getMessage and Message return the same text.
		MyBase.New(_message)
		errorCode_s = _errorCode
	End Sub

	Public Function getMessage() As String
		Return MyBase.Message
	End Function

	Public Function getErrorCode() As String
		Return errorCode_s
	End Function

End Class
