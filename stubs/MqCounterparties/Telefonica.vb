' Telefónica on queue "TELEFONICA" (each request after a 100-character header): the balance of a
' prepaid line (005706) and the pending bill of a line (DRARETRA), top-ups (013404) and bill
' payments (04...042) and their reversals (011305, ...044). Statuses: 00/0000 done, 13/0013 unknown
' line, bill or top-up, 50/0050 amount not the one owed.
Public Module Telefonica
    Public Function Answer(ByVal m As String) As String
        If Mid(m, 101, 6) = "005706" Then Return Balance(Field(m, 143, 15))
        If Mid(m, 127, 8) = "DRARETRA" Then Return PendingBill(Field(m, 101, 10))
        If Mid(m, 101, 6) = "013404" Then Return TopUp(m)
        If Mid(m, 101, 6) = "011305" Then Return ReverseTopUp(m)
        If Mid(m, 101, 2) = "04" AndAlso Mid(m, 121, 3) = "042" Then Return PayBill(m)
        If Mid(m, 111, 3) = "044" Then Return ReverseBill(m)
        Return Nothing
    End Function

    Private Function Phone(ByVal number As String) As String
        Return Right(number, 8)
    End Function

    Private Function Now14() As String
        Return Date.Now.ToString("yyyyMMddHHmmss")
    End Function

    ' The balance at 19-28 "." 29-31.
    Private Function Balance(ByVal number As String) As String
        Dim line = Db.Row("select saldo from telefonica_mq.linea where telefono = @p0 and prepago", Phone(number))
        Dim amount As Decimal = If(line Is Nothing, 0D, CDec(line("saldo")))
        Return "005806" & Digits(Phone(number), 12) & Digits(Math.Truncate(amount), 10) & "." & CentsText(amount - Math.Truncate(amount), 2)
    End Function

    ' The first unpaid bill of a line or account: amount at 47-59, due date at 60-67, number at 68-77.
    Private Function PendingBill(ByVal key As String) As String
        Dim bill = Db.Row("select f.numero, f.monto, f.vencimiento, l.nombre from telefonica_mq.factura f join telefonica_mq.linea l on l.telefono = f.telefono " &
                          "where (f.telefono = @p0 or f.cuenta = @p1) and not f.pagada order by f.vencimiento", Phone(key), key.TrimStart("0"c))
        If bill Is Nothing Then Return "05" & Digits(key, 10) & "0013" & Space(30) & New String("0"c, 13) & "00000000" & New String("0"c, 10)
        Return "05" & Digits(key, 10) & "0000" & Text(bill("nombre"), 30) & CentsText(CDec(bill("monto")), 13) & CDate(bill("vencimiento")).ToString("yyyyMMdd") & Digits(bill("numero"), 10)
    End Function

    ' Sequence at 121-132, phone at 143-157, amount at 197-209; status at 25-26.
    Private Function TopUp(ByVal m As String) As String
        Dim seq As String = Field(m, 121, 12)
        Dim amount As Decimal = CDec(Field(m, 197, 13))
        Dim line = Db.Row("update telefonica_mq.linea set saldo = saldo + @p1 where telefono = @p0 and prepago returning telefono", Phone(Field(m, 143, 15)), amount)
        If line Is Nothing Then Return "0135" & "54" & Now14() & "0000" & "13" & "000000" & Digits(seq, 12)
        Dim made = Db.Row("insert into telefonica_mq.recarga (telefono, secuencia, monto) values (@p0, @p1, @p2) returning autorizacion", line("telefono"), CLng(seq), amount)
        Return "0135" & "54" & Now14() & "0000" & "00" & Digits(made("autorizacion"), 6) & Digits(seq, 12)
    End Function

    ' Original sequence at 202-213, amount at 158-170, authorization at 196-201; status at 19-20.
    Private Function ReverseTopUp(ByVal m As String) As String
        Dim seq As String = Field(m, 202, 12)
        Dim made = Db.Row("update telefonica_mq.recarga set estado = 'R' where secuencia = @p0 and monto = @p1 and estado = 'A' returning telefono, monto",
                          CLng("0" & seq), CDec(Field(m, 158, 13)))
        If made Is Nothing Then Return "011405" & Digits(seq, 12) & "13" & Now14() & Digits(Field(m, 196, 6), 6)
        Db.Execute("update telefonica_mq.linea set saldo = saldo - @p1 where telefono = @p0", made("telefono"), made("monto"))
        Return "011405" & Digits(seq, 12) & "00" & Now14() & Digits(Field(m, 196, 6), 6)
    End Function

    ' Phone or account at 103-112, correlativo at 138-147, amount (cents) at 212-223; "043" and status at 4-7.
    Private Function PayBill(ByVal m As String) As String
        Dim key As String = Field(m, 103, 10)
        Dim amount As Decimal = Cents(m, 212, 12)
        Dim correlativo As String = Field(m, 138, 10).TrimStart("0"c)
        Dim bill = Db.Row("select numero, monto from telefonica_mq.factura where not pagada and (telefono = @p0 or (cuenta = @p1 and correlativo = @p2)) order by vencimiento",
                          Phone(key), key.TrimStart("0"c), correlativo)
        Dim status As String = If(bill Is Nothing, "0013", If(CDec(bill("monto")) <> amount, "0050", "0000"))
        If status = "0000" Then Db.Execute("update telefonica_mq.factura set pagada = true where numero = @p0", bill("numero"))
        Return "043" & status & Digits(key, 10) & CentsText(amount, 12) & Now14()
    End Function

    ' Phone or account at 101-110, amount (cents) at 130-141; "045" and status at 4-7.
    Private Function ReverseBill(ByVal m As String) As String
        Dim key As String = Field(m, 101, 10)
        Dim amount As Decimal = Cents(m, 130, 12)
        Dim bill = Db.Row("update telefonica_mq.factura set pagada = false where numero = (select numero from telefonica_mq.factura " &
                          "where pagada and (telefono = @p0 or cuenta = @p1) and monto = @p2 order by vencimiento desc limit 1) returning numero", Phone(key), key.TrimStart("0"c), amount)
        Return "045" & If(bill Is Nothing, "0013", "0000") & Digits(key, 10) & CentsText(amount, 12) & Now14()
    End Function
End Module
