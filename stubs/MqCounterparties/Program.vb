' Stand-in for the counterparties behind the bank's message queues (the electricity company EEGSA,
' Telefónica and Claro/Jalleria), which can't be had here. MQ.MQSERIES (part 006) keeps its queues
' in PostgreSQL (schema mq, stubs/db/mq.sql): this program takes each request put on a service's
' queue, reads it at the positions the program builds it, does the counterparty's work on the data
' it keeps (schemas eegsa_mq, telefonica_mq and claro_mq, stubs/db/mq_counterparties.sql) and puts
' its reply under the same (servicio, id).
' Usage: MqCounterparties (its data: see stubs/Db.vb).
Imports System.Threading

Module Program
    Sub Main()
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
