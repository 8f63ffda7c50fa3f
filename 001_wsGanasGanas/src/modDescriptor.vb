' Turns database field values into strings for building SQL text, mapping DBNull to the literal
' NULL. All three shared functions follow this pattern; the date and decimal variants also return
' NULL when the string conversion throws.
Imports System.Data.SqlTypes
Public Class modDescriptor
#Region "Descriptor de Datos"
    Public Shared Function VariantDBNull(ByVal Param As Object) As String
        If Param Is DBNull.Value Then
            VariantDBNull = "NULL"
        Else
            ' A Nothing argument leaves the result unassigned, so the function returns Nothing; a
            ' failed implicit conversion propagates to the caller.
            If Not Param Is Nothing Then VariantDBNull = Param
        End If
    End Function

    Public Shared Function VariantDBNullDate(ByVal Param As Object) As String
        Try
            If Param Is DBNull.Value Then
                VariantDBNullDate = "NULL"
            Else
                If Not Param Is Nothing Then VariantDBNullDate = Param
            End If
        Catch ex As Exception
            ' Any conversion failure yields NULL instead of an exception.
            VariantDBNullDate = "NULL"
        End Try
    End Function
    Public Shared Function VariantDBNullDecimal(ByVal Param As Object) As String
        Try
            If Param Is DBNull.Value Then
                VariantDBNullDecimal = "NULL"
            Else
                If Not Param Is Nothing Then VariantDBNullDecimal = Param
            End If
        Catch ex As Exception
            VariantDBNullDecimal = "NULL"
        End Try
    End Function
#End Region

End Class
