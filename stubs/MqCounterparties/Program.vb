' Stand-in for the counterparties behind the bank's message queues (the electricity company EEGSA,
' Telefónica and Claro/Jalleria), which can't be had here. MQ.MQSERIES (part 006) keeps its queues
' in PostgreSQL (schema mq, stubs/db/mq.sql): this program takes each request put on a service's
' queue, reads it at the positions the program builds it, does the counterparty's work on the data
' it keeps (schemas eegsa_mq, telefonica_mq and claro_mq, stubs/db/mq_counterparties.sql) and puts
' its reply under the same (servicio, id).
' Usage: MqCounterparties; the PostgreSQL connection string comes from MQ_POSTGRES.
Imports System.Threading

Module Program
    Sub Main()
        Db.Connection = If(Environment.GetEnvironmentVariable("MQ_POSTGRES"), "Host=127.0.0.1;Port=5432;Username=program;Password=program;Database=program")
        Console.WriteLine("MqCounterparties answering the queues of schema mq")
        Dim last As Integer = 0
        Do
            Try
                ' The queues start anew when their schema is loaded again.
                If CInt(Db.Row("select coalesce(max(numero), 0) as n from mq.mq_mensaje")("n")) < last Then last = 0
                For Each request In Db.Rows("select numero, servicio, id, mensaje from mq.mq_mensaje where tipo = 'REQ' and numero > @p0 order by numero", last)
                    last = CInt(request("numero"))
                    Dim reply As String = Answer(CStr(request("servicio")), CStr(request("mensaje")))
                    If reply IsNot Nothing Then Db.Execute("insert into mq.mq_mensaje (servicio, id, tipo, mensaje) values (@p0, @p1, 'RESP', @p2)", request("servicio"), request("id"), reply)
                Next
            Catch ex As Exception
                Console.WriteLine(ex)
            End Try
            Thread.Sleep(100)
        Loop
    End Sub

    Private Function Answer(ByVal service As String, ByVal message As String) As String
        Select Case service
            Case "EEGSA" : Return Eegsa.Answer(message)
            Case "TELEFONICA" : Return Telefonica.Answer(message)
            Case "JALLERIA" : Return Jalleria.Answer(message)
        End Select
        Return Nothing
    End Function
End Module

Public Module Db
    Public Connection As String

    ' The rows of a query, each as name -> value; @p0, @p1, ... are args in order.
    Public Function Rows(ByVal sql As String, ByVal ParamArray args() As Object) As List(Of Dictionary(Of String, Object))
        Dim result As New List(Of Dictionary(Of String, Object))
        Using cn As New NpgsqlConnection(Connection)
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, If(args(i), DBNull.Value))
                Next
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For i As Integer = 0 To reader.FieldCount - 1
                            values(reader.GetName(i)) = If(reader.IsDBNull(i), Nothing, If(reader.GetFieldType(i) Is GetType(DateOnly), reader.GetFieldValue(Of Date)(i), reader.GetValue(i)))
                        Next
                        result.Add(values)
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ' The first row, or Nothing.
    Public Function Row(ByVal sql As String, ByVal ParamArray args() As Object) As Dictionary(Of String, Object)
        Return Rows(sql, args).FirstOrDefault()
    End Function

    Public Sub Execute(ByVal sql As String, ByVal ParamArray args() As Object)
        Rows(sql, args)
    End Sub
End Module

' Fixed-width fields as the messages carry them.
Public Module Fixed
    ' Characters start..start+length-1 (1-based) of a message, trimmed; "" past its end.
    Public Function Field(ByVal message As String, ByVal start As Integer, ByVal length As Integer) As String
        If message.Length < start Then Return ""
        Return message.Substring(start - 1, Math.Min(length, message.Length - start + 1)).Trim()
    End Function

    ' An amount in cents, as digits.
    Public Function Cents(ByVal message As String, ByVal start As Integer, ByVal length As Integer) As Decimal
        Dim value As Decimal
        Decimal.TryParse(Field(message, start, length), value)
        Return value / 100D
    End Function

    Public Function Digits(ByVal value As Object, ByVal width As Integer) As String
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture).PadLeft(width, "0"c)
    End Function

    Public Function Text(ByVal value As Object, ByVal width As Integer) As String
        Dim s As String = Convert.ToString(value)
        Return If(s.Length > width, s.Substring(0, width), s.PadRight(width))
    End Function

    ' An amount as cents, 0-padded.
    Public Function CentsText(ByVal amount As Decimal, ByVal width As Integer) As String
        Return Digits(CLng(Math.Round(amount * 100D)), width)
    End Function
End Module
