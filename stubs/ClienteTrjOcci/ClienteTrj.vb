' Stand-in for the card issuer's client library ClienteTrjOcci (a COM component, which this
' platform lacks): the three calls wsTarjetaOccidente makes, each answering its XML through the
' last, ByRef argument. The issuer's work is done on the cards and payments it keeps (schema
' occidente_ws of stubs/db/occidente_ws.sql, reached through the setting "ClienteTrjOcci"): a
' consult gives the holder and balances (nothing for a card of a range it does not hold), a payment lowers the balance of its currency (320
' quetzales, 840 dollars) and gets an authorization, a reversal of that authorization undoes it.
Public Class ClienteTrj

    ' The first row of a query, or Nothing; @p0, @p1, ... are args in order.
    Private Shared Function Row(ByVal sql As String, ByVal ParamArray args() As Object) As Dictionary(Of String, Object)
        Using cn As New SqlConnection(Configuration.ConfigurationManager.AppSettings("ClienteTrjOcci"))
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    If Not reader.Read() Then Return Nothing
                    Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To reader.FieldCount - 1
                        values(reader.GetName(i)) = reader.GetValue(i)
                    Next
                    Return values
                End Using
            End Using
        End Using
    End Function

    ' The issuer's answer: a root with the given fields, in the order given.
    Private Shared Function Answer(ByVal root As String, ByVal ParamArray fields() As Object) As String
        Dim doc As New Xml.XmlDocument()
        Dim r As Xml.XmlElement = doc.AppendChild(doc.CreateElement(root))
        For i As Integer = 0 To fields.Length - 2 Step 2
            r.AppendChild(doc.CreateElement(CStr(fields(i)))).InnerText = Convert.ToString(fields(i + 1), Globalization.CultureInfo.InvariantCulture)
        Next
        Return doc.OuterXml
    End Function

    Private Shared Function Amount(ByVal text As String) As Decimal
        Return Decimal.Parse("0" & text.Trim(), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Sub ConsultaTarjetaXML(ByVal usuario As String, ByVal clave As String, ByVal tarjeta As String, ByRef respuesta As String)
        Dim card = Row("select numero, nombre, saldo_q, pago_min_q, saldo_d, pago_min_d from tarjeta where numero = @p0", tarjeta)
        If card Is Nothing Then
            ' A card of a range the issuer does not hold gets no answer.
            If Row("select 1 from tarjeta where left(numero, 6) = left(@p0, 6)", tarjeta) Is Nothing Then
                respuesta = ""
            Else
                respuesta = Answer("RespuestaConsulta", "CodigoError", 14, "Mensaje", "TARJETA NO EXISTE")
            End If
            Return
        End If
        respuesta = Answer("RespuestaConsulta", "CodigoError", 0, "Mensaje", "OK", "NoTarjeta", card("numero"), "NombrePlastico", card("nombre"),
                           "SaldoQ", card("saldo_q"), "PagoMinQ", card("pago_min_q"), "SaldoD", card("saldo_d"), "PagoMinD", card("pago_min_d"))
    End Sub

    Public Sub PagarTarjetaXML(ByVal usuario As String, ByVal clave As String, ByVal tarjeta As String, ByVal moneda As Integer, ByVal efectivo As String, ByVal chequesOtros As String, ByVal fecha As Date, ByVal agencia As String, ByVal boleta As String, ByRef respuesta As String)
        Dim balance As String = If(moneda = 840, "saldo_d", "saldo_q")
        Dim total As Decimal = Amount(efectivo) + Amount(chequesOtros)
        If Row("update tarjeta set " & balance & " = " & balance & " - @p1 where numero = @p0 and not bloqueada select numero from tarjeta where numero = @p0 and not bloqueada", tarjeta, total) Is Nothing Then
            respuesta = Answer("RespuestaPago", "CodigoError", 51, "Autorizacion", "", "Mensaje", "TARJETA NO EXISTE O BLOQUEADA")
            Return
        End If
        Dim paid = Row("insert into pago (tarjeta, moneda, monto, agencia, boleta) values (@p0, @p1, @p2, @p3, @p4) select @@identity as autorizacion",
                       tarjeta, moneda, total, agencia, boleta)
        respuesta = Answer("RespuestaPago", "CodigoError", 0, "Autorizacion", CInt(paid("autorizacion")).ToString("000000"), "Mensaje", "PAGO APLICADO")
    End Sub

    Public Sub ReversarPagoTarjetaXML(ByVal usuario As String, ByVal clave As String, ByVal tarjeta As String, ByVal moneda As Integer, ByVal efectivo As String, ByVal chequesOtros As String, ByVal fecha As Date, ByVal agencia As String, ByVal autorizacion As String, ByVal boleta As String, ByRef respuesta As String)
        Dim number As Integer
        Integer.TryParse(autorizacion, number)
        Dim paid = Row("select monto from pago where autorizacion = @p0 and tarjeta = @p1 and boleta = @p2 and estado = 'A'", number, tarjeta, boleta)
        If paid Is Nothing Then
            respuesta = Answer("RespuestaReversa", "CodigoError", 12, "Mensaje", "AUTORIZACION NO EXISTE")
            Return
        End If
        Dim balance As String = If(moneda = 840, "saldo_d", "saldo_q")
        Row("update pago set estado = 'R' where autorizacion = @p0 update tarjeta set " & balance & " = " & balance & " + @p2 where numero = @p1 select 1", number, tarjeta, paid("monto"))
        respuesta = Answer("RespuestaReversa", "CodigoError", 0, "Mensaje", "REVERSA APLICADA")
    End Sub
End Class
