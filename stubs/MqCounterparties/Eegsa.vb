' The electricity company EEGSA on queue "EEGSA": 290 consults the bill of a correlativo (or meter),
' 292 pays a bill (304 when the bank took it offline), 294 reverses a payment and 296 consults a
' reconnection charge. A paid bill owes nothing more. Statuses: 0000 done, 0013 unknown, 0015 bill of
' another correlativo (or reconnection already paid), 0050 amount not the one owed.
Public Module Eegsa
    Public Function Answer(ByVal m As String) As String
        Select Case Left(m, 3)
            Case "290" : Return Consult(m)
            Case "292" : Return Pay(m, True)
            Case "304" : Pay(m, False) : Return Nothing
            Case "294" : Return Reverse(m)
            Case "296" : Return Reconnection(m)
        End Select
        Return Nothing
    End Function

    Private Const Columns As String = "f.factura, f.correlativo, f.contador, f.fecha, f.nombre, f.direccion, f.saldo_anterior, f.cargos_mes, " &
        "case when exists (select 1 from eegsa_mq.pago p where p.factura = f.factura and p.estado = 'A') then 0 else f.saldo end as saldo from eegsa_mq.factura f "

    ' The 161 characters of a 291 or 293: the bill, what it owes and the status.
    Private Function Bill(ByVal code As String, ByVal f As Dictionary(Of String, Object), ByVal status As String) As String
        If f Is Nothing Then Return code & New String("0"c, 40) & Space(75) & New String("0"c, 39) & status
        Return code & Digits(f("correlativo"), 10) & Text(f("contador"), 10) & Digits(f("factura"), 12) & CDate(f("fecha")).ToString("yyyyMMdd") &
               Text(f("nombre"), 35) & Text(f("direccion"), 40) & CentsText(CDec(f("saldo_anterior")), 13) & CentsText(CDec(f("cargos_mes")), 13) &
               CentsText(CDec(f("saldo")), 13) & status
    End Function

    ' 290: correlativo at 4-13, or the meter at 14-23 when the correlativo is 0.
    Private Function Consult(ByVal m As String) As String
        Dim correlativo As Long = CLng("0" & Field(m, 4, 10))
        Dim f = If(correlativo <> 0,
                   Db.Row("select " & Columns & "where not f.reconexion and f.correlativo = @p0 order by f.fecha desc", correlativo),
                   Db.Row("select " & Columns & "where not f.reconexion and f.contador = @p0 order by f.fecha desc", Field(m, 14, 10)))
        If f IsNot Nothing Then Return Bill("291", f, "0000")
        ' Not found: the short answer, its status at 89-92.
        Return "291" & Digits(correlativo, 10) & Text(Field(m, 14, 10), 10) & Space(5) & New String("0"c, 12) & Space(35) & New String("0"c, 13) & "0013"
    End Function

    ' 292 (and 304): bill at 4-15, correlativo at 135-144, amount at 121-133, free payment flag at 134.
    Private Function Pay(ByVal m As String, ByVal checked As Boolean) As String
        Dim f = Db.Row("select " & Columns & "where f.factura = @p0", CLng("0" & Field(m, 4, 12)))
        If f Is Nothing Then Return Bill("293", Nothing, "0013")
        Dim amount As Decimal = Cents(m, 121, 13)
        If checked Then
            Dim correlativo As Long = CLng("0" & Field(m, 135, 10))
            If correlativo <> 0 AndAlso correlativo <> CLng(f("correlativo")) Then Return Bill("293", f, "0015")
            If amount <> CDec(f("saldo")) AndAlso Mid(m, 134, 1) <> "1" Then Return Bill("293", f, "0050")
        End If
        Db.Execute("insert into eegsa_mq.pago (factura, monto) values (@p0, @p1)", f("factura"), amount)
        Return Bill("293", f, "0000")
    End Function

    ' 294: bill at 4-15, amount at 18-30.
    Private Function Reverse(ByVal m As String) As String
        Dim paid = Db.Row("select id, monto from eegsa_mq.pago where factura = @p0 and estado = 'A' order by id desc", CLng("0" & Field(m, 4, 12)))
        If paid Is Nothing Then Return "2950013"
        If CDec(paid("monto")) <> Cents(m, 18, 13) Then Return "2950050"
        Db.Execute("update eegsa_mq.pago set estado = 'R' where id = @p0", paid("id"))
        Return "2950000"
    End Function

    ' 296: the reconnection charge at 4-15, answered in 92 characters.
    Private Function Reconnection(ByVal m As String) As String
        Dim f = Db.Row("select " & Columns & "where f.reconexion and f.factura = @p0", CLng("0" & Field(m, 4, 12)))
        If f Is Nothing Then Return "297" & New String("0"c, 20) & Space(5) & Digits(Field(m, 4, 12), 12) & Space(35) & New String("0"c, 13) & "0013"
        Return "297" & Digits(f("correlativo"), 10) & Text(f("contador"), 10) & Space(5) & Digits(f("factura"), 12) & Text(f("nombre"), 35) &
               CentsText(CDec(f("saldo")), 13) & If(CDec(f("saldo")) = 0, "0015", "0000")
    End Function
End Module
