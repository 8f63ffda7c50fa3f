' Stand-in for the card authorizer (the processor of the bank's VISA and MasterCard cards), which
' can't be had here. wsVISA.Sockets sends it one fixed-width message per connection (a 35-character
' header whose positions 29-32 carry the type, then the body, then CRLF) and reads one answer that
' starts with a 3-digit code (000 approved). It keeps the cards, balances and transactions in schema
' autorizador (stubs/db/autorizador.sql): payments (6019) lower the balance, cash advances (6022)
' and extra-financings (5001) raise it within the limits, and each reversal (6020, 6023, 5002)
' undoes its transaction; 5003 gives the card's extra-financing standing.
' Usage: CardAuthorizer [port] (its data: see stubs/Db.vb).
Imports System.Net.Sockets
Imports System.Text

Module Program
    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 9101)
        Listen(port, "CardAuthorizer listening on 127.0.0.1:" & port, AddressOf Serve)
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Try
                Dim stream As NetworkStream = client.GetStream()
                Dim message As New StringBuilder()
                Dim buffer(1024) As Byte
                Do
                    Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                    If n = 0 Then Return
                    message.Append(Encoding.ASCII.GetString(buffer, 0, n))
                Loop Until message.ToString().Contains(vbCrLf)
                Dim reply As Byte() = Encoding.ASCII.GetBytes(Answer(message.ToString().Split(vbCr)(0)))
                stream.Write(reply, 0, reply.Length)
                Do While stream.Read(buffer, 0, buffer.Length) > 0
                Loop
            Catch ex As Exception
                Console.WriteLine(ex)
            End Try
        End Using
    End Sub

    ' Characters start..start+length-1 (1-based).
    Private Function Part(ByVal m As String, ByVal start As Integer, ByVal length As Integer) As String
        Return If(m.Length < start, "", m.Substring(start - 1, Math.Min(length, m.Length - start + 1)))
    End Function

    Private Function Cents(ByVal m As String, ByVal start As Integer) As Decimal
        Return CDec("0" & Part(m, start, 11).Trim()) / 100D
    End Function

    Private Function Money(ByVal value As Object, ByVal width As Integer) As String
        Return CDec(value).ToString("0.00", Globalization.CultureInfo.InvariantCulture).PadLeft(width, "0"c)
    End Function

    Private Function Card(ByVal number As String, ByVal org As String) As Dictionary(Of String, Object)
        Return Db.Row("select * from autorizador.tarjeta where numero = @p0 and organizacion = @p1", number.TrimStart("0"c).PadLeft(16, "0"c), org)
    End Function

    ' Records a transaction and gives its authorization number.
    Private Function Authorize(ByVal type As String, ByVal number As String, ByVal org As String, ByVal amount As Decimal, ByVal document As String, Optional ByVal term As Integer = 0) As Integer
        Return CInt(Db.Row("insert into autorizador.transaccion (tipo, tarjeta, organizacion, monto, documento, plazo, correlativo) values (@p0, @p1, @p2, @p3, @p4, @p5, " &
                        "(select count(*) + 1 from autorizador.transaccion where tipo = @p0 and tarjeta = @p1)) returning autorizacion", type, number, org, amount, document, term)("autorizacion"))
    End Function

    ' Reverses the last transaction of the type that matches; False when there is none.
    Private Function Reverse(ByVal type As String, ByVal number As String, ByVal org As String, ByVal where As String, ByVal value As Object, ByVal balance As String) As Boolean
        Dim t = Db.Row("update autorizador.transaccion set reversada = true where autorizacion = (select autorizacion from autorizador.transaccion where tipo = @p0 " &
                    "and tarjeta = @p1 and organizacion = @p2 and " & where & " = @p3 and not reversada order by autorizacion desc limit 1) returning monto", type, number, org, value)
        If t Is Nothing Then Return False
        Db.Row("update autorizador.tarjeta set " & balance & " where numero = @p0 and organizacion = @p1 returning numero", number, org, t("monto"))
        Return True
    End Function

    Private Function Answer(ByVal m As String) As String
        Dim org As String = Part(m, 36, 3)
        Select Case Part(m, 29, 4)
            Case "6019"
                Dim number As String = Part(m, 42, 16)
                Dim amount As Decimal = Cents(m, 58) + Cents(m, 69) + Cents(m, 80)
                Dim c = Db.Row("update autorizador.tarjeta set saldo = saldo - @p2 where numero = @p0 and organizacion = @p1 returning saldo", number, org, amount)
                If c Is Nothing Then Return "014000000TARJETA INVALIDA".PadRight(52)
                Return "000" & Authorize("6019", number, org, amount, Part(m, 91, 17)).ToString("000000") & "APROBADA".PadRight(29) & CDec(c("saldo")).ToString("0.00", Globalization.CultureInfo.InvariantCulture).PadLeft(14)
            Case "6020"
                Return If(Reverse("6019", Part(m, 42, 16), org, "documento", Part(m, 69, 17), "saldo = saldo + @p2"), "000REVERSO APLICADO", "025NO SE ENCUENTRA LA TRANSACCION ORIGINAL")
            Case "6022"
                Dim number As String = Part(m, 42, 16)
                Dim amount As Decimal = Cents(m, 58)
                Dim c = Card(number, org)
                If c Is Nothing Then Return "014000000"
                If CStr(c("vence")) <> Part(m, 69, 4) Then Return "054000000"
                If CDec(c("saldo")) + amount > CDec(c("limite")) Then Return "051000000"
                Db.Row("update autorizador.tarjeta set saldo = saldo + @p2 where numero = @p0 and organizacion = @p1 returning saldo", number, org, amount)
                Return "000" & Authorize("6022", number, org, amount, Part(m, 87, 17)).ToString("000000") & "APROBADO"
            Case "6023"
                Return If(Reverse("6022", Part(m, 42, 16), org, "documento", Part(m, 78, 17), "saldo = saldo - @p2"), "000", "025")
            Case "5003"
                Dim c = Card(Part(m, 39, 19), org)
                If c Is Nothing Then Return "014"
                Dim available As Decimal = CDec(c("extra_limite")) - CDec(c("extra_saldo"))
                Dim r As Char() = Space(192).ToCharArray()
                Put(r, 1, "000") : Put(r, 19, CStr(c("calificacion"))) : Put(r, 35, Money(c("extra_limite"), 15)) : Put(r, 50, Money(c("extra_saldo"), 15))
                Put(r, 65, Money(available, 15)) : Put(r, 140, CStr(c("ambs1")) & CStr(c("ambs2")) & CStr(c("embozado"))) : Put(r, 143, CStr(c("observaciones")))
                Return New String(r)
            Case "5001"
                Dim c = Card(Part(m, 39, 19), org)
                If c Is Nothing Then Return "014000000"
                Dim amount As Decimal = Cents(m, 71)
                If CDec(c("extra_saldo")) + amount > CDec(c("extra_limite")) Then Return "051000000"
                Dim number As String = CStr(c("numero"))
                Db.Row("update autorizador.tarjeta set extra_saldo = extra_saldo + @p2 where numero = @p0 and organizacion = @p1 returning numero", number, org, amount)
                Dim authorization As Integer = Authorize("5001", number, org, amount, Part(m, 82, 6), CInt(Part(m, 67, 3)))
                Dim t = Db.Row("select correlativo from autorizador.transaccion where autorizacion = @p0", authorization)
                Dim r As Char() = Space(286).ToCharArray()
                Put(r, 1, "000" & authorization.ToString("000000")) : Put(r, 79, CStr(c("apellidos")) & "/" & CStr(c("nombres"))) : Put(r, 109, CStr(c("nombres")))
                Put(r, 174, CStr(c("tipo_documento")) & CStr(c("no_documento"))) : Put(r, 285, CInt(t("correlativo")).ToString("00"))
                Return New String(r)
            Case "5002"
                Return If(Reverse("5001", Part(m, 39, 19).TrimStart("0"c).PadLeft(16, "0"c), org, "correlativo", CInt("0" & Part(m, 70, 2)), "extra_saldo = extra_saldo - @p2"), "000", "025")
        End Select
        Return "096"
    End Function

    ' Writes text at a 1-based position of a fixed-width answer, cut to what fits.
    Private Sub Put(ByVal r As Char(), ByVal start As Integer, ByVal text As String)
        For i As Integer = 0 To Math.Min(text.Length, r.Length - start + 1) - 1
            r(start - 1 + i) = text(i)
        Next
    End Sub
End Module
