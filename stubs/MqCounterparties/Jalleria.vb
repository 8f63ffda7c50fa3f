' Claro/Jalleria on queue "JALLERIA" (requests and replies carry 100 characters before their data):
' consults of a postpaid or residential line's bill (060007) and of prepaid (010007), prepaid top-ups
' (082) and bill payments (062), and their reversals (084007, 064007). Status 0000 is done, 0013 an
' unknown line, bill or top-up, 0050 an amount not the one owed.
Public Module Jalleria
    Private ReadOnly Prefix As String = Space(100)

    Public Function Answer(ByVal m As String) As String
        Dim phone As String = Field(m, 101, 10)
        Select Case True
            Case Mid(m, 111, 6) = "060007" : Return Prefix & Bill(phone)
            Case Mid(m, 111, 6) = "010007" : Return Prefix & phone & "011007" & Now14() & "0000"
            Case Mid(m, 111, 3) = "082" : Return Prefix & TopUp(m, phone)
            Case Mid(m, 111, 3) = "062" : Return Prefix & PayBill(m, phone)
            Case Mid(m, 111, 6) = "084007" : Return Prefix & ReverseTopUp(m, phone)
            Case Mid(m, 111, 6) = "064007" : Return Prefix & ReverseBill(m, phone)
        End Select
        Return Nothing
    End Function

    Private Function Now14() As String
        Return Date.Now.ToString("yyyyMMddHHmmss")
    End Function

    Private Function Number(ByVal phone As String) As String
        Return phone.TrimStart("0"c)
    End Function

    ' The unpaid bill: balance at 17-29, date at 30-37, number at 38-47, name at 48-77, status at 78-81.
    Private Function Bill(ByVal phone As String) As String
        Dim b = Db.Row("select f.numero, f.fecha, f.monto, l.nombre from claro_mq.factura f join claro_mq.linea l on l.telefono = f.telefono " &
                       "where f.telefono = @p0 and not f.pagada order by f.fecha", Number(phone))
        If b Is Nothing Then Return phone & "061007" & New String("0"c, 31) & Space(30) & "0013"
        Return phone & "061007" & CentsText(CDec(b("monto")), 13) & CDate(b("fecha")).ToString("yyyyMMdd") & Digits(b("numero"), 10) & Text(b("nombre"), 30) & "0000"
    End Function

    ' The three amounts (cents) at 139-177.
    Private Function Paid(ByVal m As String) As Decimal
        Return Cents(m, 139, 13) + Cents(m, 152, 13) + Cents(m, 165, 13)
    End Function

    ' Reference at 31-41, status at 76-79.
    Private Function TopUp(ByVal m As String, ByVal phone As String) As String
        Dim amount As Decimal = Paid(m)
        Dim line = Db.Row("update claro_mq.linea set saldo = saldo + @p1 where telefono = @p0 and tipo = 'PRE' returning telefono", Number(phone), amount)
        Dim reference As Object = 0
        If line IsNot Nothing Then reference = Db.Row("insert into claro_mq.recarga (telefono, monto) values (@p0, @p1) returning referencia", line("telefono"), amount)("referencia")
        Return phone & "083" & Now14() & "007" & Digits(reference, 11) & Mid(m, 131, 8) & CentsText(amount, 13) & New String("0"c, 13) & If(line Is Nothing, "0013", "0000") & "0"
    End Function

    ' Amount (cents) at 190-202; status at 7-10.
    Private Function PayBill(ByVal m As String, ByVal phone As String) As String
        Dim amount As Decimal = Cents(m, 190, 13)
        Dim b = Db.Row("select numero, monto from claro_mq.factura where telefono = @p0 and not pagada order by fecha", Number(phone))
        Dim status As String = If(b Is Nothing, "0013", If(CDec(b("monto")) <> amount, "0050", "0000"))
        If status = "0000" Then Db.Execute("update claro_mq.factura set pagada = true where numero = @p0", b("numero"))
        Return "063007" & status & Now14()
    End Function

    ' Amount (cents) at 139-151, reference at 152-162; status at 55-58.
    Private Function ReverseTopUp(ByVal m As String, ByVal phone As String) As String
        Dim amount As Decimal = Cents(m, 139, 13)
        Dim made = Db.Row("update claro_mq.recarga set estado = 'R' where referencia = @p0 and telefono = @p1 and monto = @p2 and estado = 'A' returning monto",
                          CInt("0" & Field(m, 152, 11)), Number(phone), amount)
        If made IsNot Nothing Then Db.Execute("update claro_mq.linea set saldo = saldo - @p1 where telefono = @p0", Number(phone), amount)
        Return phone & "085007" & Now14() & Mid(m, 131, 8) & CentsText(amount, 13) & "000" & If(made Is Nothing, "0013", "0000")
    End Function

    ' Amount (cents) at 131-143; status at 31-34.
    Private Function ReverseBill(ByVal m As String, ByVal phone As String) As String
        Dim b = Db.Row("update claro_mq.factura set pagada = false where numero = (select numero from claro_mq.factura where telefono = @p0 and pagada and monto = @p1 " &
                       "order by fecha desc limit 1) returning numero", Number(phone), Cents(m, 131, 13))
        Return phone & "065007" & Now14() & If(b Is Nothing, "0013", "0000")
    End Function
End Module
