Imports System.Data.SqlClient

Namespace Global.MQ

    ''' <summary>
    ''' The program's queue client. Each queue is kept in the database that AppSettings
    ''' ConexionBDDMQ names (the first argument of every call): table mq_secuencial numbers the
    ''' messages of each service, and table mq_mensaje holds each request ('REQ') and each reply
    ''' ('RESP') under (servicio, id). The counterparty answers a request by adding its reply.
    ''' </summary>
    Public Class MQSERIES

        ''' <summary>
        ''' The next number of the service's own counter.
        ''' </summary>
        Public Function ObtenerSecuencial(ByVal conexion As String, ByVal servicio As String) As Long
            Using cn As New SqlConnection(conexion)
                Dim cmd As New SqlCommand("update mq_secuencial set ultimo = ultimo + 1 where servicio = @servicio; " &
                                          "select ultimo from mq_secuencial where servicio = @servicio", cn)
                cmd.Parameters.AddWithValue("@servicio", servicio)
                cn.Open()
                Return CLng(cmd.ExecuteScalar())
            End Using
        End Function

        ''' <summary>
        ''' Queues a request under (servicio, id). Answers "1" when it is queued, otherwise the
        ''' failure text.
        ''' </summary>
        Public Function PutMessage(ByVal conexion As String, ByVal servicio As String, ByVal id As String, ByVal mensaje As String) As String
            Try
                Using cn As New SqlConnection(conexion)
                    Dim cmd As New SqlCommand("insert into mq_mensaje (servicio, id, tipo, mensaje, fecha) " &
                                              "values (@servicio, @id, 'REQ', @mensaje, getdate())", cn)
                    cmd.Parameters.AddWithValue("@servicio", servicio)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.Parameters.AddWithValue("@mensaje", mensaje)
                    cn.Open()
                    cmd.ExecuteNonQuery()
                End Using
                Return "1"
            Catch ex As Exception
                Return "ERROR MQ PUT: " & ex.Message
            End Try
        End Function

        ''' <summary>
        ''' The newest reply to the last request queued under (servicio, id); "-1" while there is
        ''' none, and a text starting with "ERROR" when the queue can't be read. largo is set to
        ''' the length of what is returned.
        ''' </summary>
        Public Function GetMessage(ByVal conexion As String, ByVal servicio As String, ByVal id As String, ByRef largo As Long) As String
            Dim respuesta As String
            Try
                Using cn As New SqlConnection(conexion)
                    Dim cmd As New SqlCommand("select top 1 mensaje from mq_mensaje " &
                                              "where servicio = @servicio and id = @id and tipo = 'RESP' and numero > " &
                                              "isnull((select max(numero) from mq_mensaje where servicio = @servicio and id = @id and tipo = 'REQ'), 0) " &
                                              "order by numero desc", cn)
                    cmd.Parameters.AddWithValue("@servicio", servicio)
                    cmd.Parameters.AddWithValue("@id", id)
                    cn.Open()
                    respuesta = CStr(cmd.ExecuteScalar())
                End Using
                If respuesta Is Nothing Then respuesta = "-1"
            Catch ex As Exception
                respuesta = "ERROR MQ GET: " & ex.Message
            End Try
            largo = Len(respuesta)
            Return respuesta
        End Function

    End Class

End Namespace
