' Jobs on the bank's databases through XMLIn on the running host, with the TDS stand-in and the
' seed rows of stubs/db.
Public Class DatabaseJobTests

    ' W37 card BIN check (801, SqlVISA table JTELLER801).
    <Fact>
    Public Sub AcceptsOnlyAListedCardBin()
        Dim listed = Host.XMLIn(Host.Request("801", "", "0", "QN16-NO.-DE-RECIBO-TARJETA", "0451234000001111"))
        Assert.Equal("0", Host.Field(listed, "retorno"))
        Dim unlisted = Host.XMLIn(Host.Request("801", "", "0", "QN16-NO.-DE-RECIBO-TARJETA", "4999990000001111"))
        Assert.Equal("1", Host.Field(unlisted, "retorno"))
        Assert.Equal("TIPO DE TARJETA NO VÁLIDA PARA ESTA TRANSACCIÓN", Host.Field(unlisted, "texto_error"))
    End Sub

    ' W33 cable subscriber balance (973, cob_remesas..cc_cablevp).
    <Fact>
    Public Sub AnswersACableSubscribersBalance()
        Dim nodes As String() = {"NOMBRE--20-", "", "APELLIDO", "", "DIRECCION", "", "ZONA-DE-SERVICIO", "", "ULTIMO-MES-PAGADO", "",
                                 "CEROS1", "", "CEROS", "", "MUNICIPIO", "", "TOTAL", ""}
        Dim known = Host.XMLIn(Host.Request("973", "", "0", {"QN10-CORRELATIVO", "1001"}.Concat(nodes).ToArray()))
        Assert.Equal("0", Host.Field(known, "retorno"))
        Assert.Equal("Ana Lucia", Host.Field(known, "NOMBRE--20-"))
        Assert.Equal("185.50", Host.Field(known, "CEROS1"))
        Assert.Equal("ANA LUCIA Perez Gomez saldo a pagar es Q.185.50", Host.Field(known, "Dialogo"))
        Dim unknown = Host.XMLIn(Host.Request("973", "", "0", {"QN10-CORRELATIVO", "4444"}.Concat(nodes).ToArray()))
        Assert.Equal("1", Host.Field(unknown, "retorno"))
        Assert.Equal("No Existe correlativo de transaccion", Host.Field(unknown, "texto_error"))
        Assert.Equal("0.00", Host.Field(unknown, "TOTAL"))
    End Sub

    ' W07 FHA loan balance (102 in quetzales, 1102 in dollars; batch exec @w_return = sp_pagfhali ... out).
    <Fact>
    Public Sub AnswersWhatAnFhaLoanOwesInItsCurrency()
        Dim nodes As String() = {"QN10-CAPITAL", "", "QN10-INTERESES", "", "QN10-RECARGO-MORA", "", "QN10-GASTOS", "", "QN10-OTROS", "",
                                 "QN10-TOTAL-A-PAGAR", "", "QA30-NO.-DE-CUOTA", "", "NOMBRE", "", "SALDO", ""}
        Dim quetzales = Host.XMLIn(Host.Request("102", "", "0", {"QN10-NO.-DE-PRESTAMO", "FHA-2001"}.Concat(nodes).ToArray()))
        Assert.Equal("0", Host.Field(quetzales, "retorno"))
        Assert.Equal("1250.00", Host.Field(quetzales, "QN10-CAPITAL"))
        Assert.Equal("1587.75", Host.Field(quetzales, "QN10-TOTAL-A-PAGAR"))
        Assert.Equal("Carlos Mendez Ruiz", Host.Field(quetzales, "NOMBRE"))
        Assert.Equal("84500.00", Host.Field(quetzales, "SALDO"))
        ' The same loan has no dollar balance: the procedure's own message.
        Dim dollars = Host.XMLIn(Host.Request("1102", "", "0", {"QN10-NO.-DE-PRESTAMO", "FHA-2001"}.Concat(nodes).ToArray()))
        Assert.Equal("1", Host.Field(dollars, "retorno"))
        Assert.Equal("No existe el prestamo", Host.Field(dollars, "texto_error"))
    End Sub

    ' W26 debit card to account (935 and 17; procedure cob_atm..sp_atm_tarjeta_caja with return value and outputs).
    <Fact>
    Public Sub FindsTheAccountBehindADebitCard()
        Dim nodes As String() = {"PRODUCTOC", "", "QN10-NO.-DE-CUENTA", "", "NOMBRE", "", "MONEDA", ""}
        Dim known = Host.XMLIn(Host.Request("935", "", "0", {"NO.-TARJETA-DE-DEBITO", "5899001122334455"}.Concat(nodes).ToArray()))
        Assert.Equal("0", Host.Field(known, "retorno"))
        Assert.Equal("4", Host.Field(known, "PRODUCTOC"))
        Assert.Equal("3010045678", Host.Field(known, "QN10-NO.-DE-CUENTA"))
        Assert.Equal("JORGE ALBERTO RAMIREZ CASTILLO", Host.Field(known, "NOMBRE"))
        Dim unknown = Host.XMLIn(Host.Request("17", "", "0", {"NO.-TARJETA-DE-DEBITO", "5899000000000000"}.Concat(nodes).ToArray()))
        Assert.Equal("1", Host.Field(unknown, "retorno"))
        Assert.Equal("TARJETA 5899000000000000 NO EXISTE", Host.Field(unknown, "texto_error"))
    End Sub
End Class
