Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration

' Stand-in for the bank's procedure web service (client: part 004's WSProcedimientos). It runs the
' procedure PRT_PROCEDIMIENTO of database PRT_BASE_DATOS with the queued parameters on the database
' server (the TDS stand-in, setting ServidorProcedimientos) and answers its result sets. A server
' error goes back as "number|message".
<WebService(Namespace:="http://tempuri.org/")>
Public Class Procedimientos
    Inherits WebService

    <WebMethod()>
    Public Function WMEjcutaProcedimiento(ByVal pmMapeo As WSMapeo, ByVal pmSoloEjecuta As Boolean) As DataSet
        Dim server As New SqlConnectionStringBuilder(ConfigurationManager.AppSettings("ServidorProcedimientos"))
        server.InitialCatalog = pmMapeo.PRT_BASE_DATOS
        Dim result As New DataSet
        Try
            Using connection As New SqlConnection(server.ConnectionString), command As New SqlCommand(pmMapeo.PRT_PROCEDIMIENTO, connection)
                command.CommandType = CommandType.StoredProcedure
                For Each queued As Object() In If(pmMapeo.PRT_PARAMETROS_SYBASE, New Object()() {})
                    ' Sybase type codes: 47 char, 39 varchar, 56 int; 1 in the second place is an output.
                    Dim parameter As SqlParameter = command.Parameters.Add(CStr(queued(0)), If(CInt(queued(2)) = 56, SqlDbType.Int, If(CInt(queued(2)) = 47, SqlDbType.Char, SqlDbType.VarChar)))
                    If CInt(queued(1)) = 1 Then parameter.Direction = ParameterDirection.InputOutput
                    parameter.Value = If(queued(3), DBNull.Value)
                Next
                connection.Open()
                If pmSoloEjecuta Then
                    command.ExecuteNonQuery()
                Else
                    Using adapter As New SqlDataAdapter(command)
                        adapter.Fill(result)
                    End Using
                End If
            End Using
        Catch ex As SqlException
            Throw New Exception(ex.Number & "|" & ex.Errors(0).Message)
        End Try
        Return result
    End Function
End Class

Public Class WSMapeo
    Public PRT_BASE_DATOS As String
    Public PRT_ESTADO_BUSQUEDA As Integer
    Public PRT_PROCEDIMIENTO As String
    Public PRT_SERVIDOR As String
    Public PRT_TABLA_DATOS As DataSet
    Public PRT_PARAMETROS_SYBASE As Object()()
End Class
