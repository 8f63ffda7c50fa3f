' Job W16: VISA cards (payment, cash advance, extra-financing) through wsVISA. The card database
' holds no licence, so every operation that asks for one answers the licence refusal; the work behind
' the check runs in tests/Direct.
Public Class VisaJobTests

    Private Const Card As String = "4552100012345678"

    Private Shared Function Payment(ByVal validacion As String, ByVal card As String, Optional ByVal code As String = "815") As String
        Return Host.Request(code, validacion, "0", "QN16-NO.-DE-RECIBO-TARJETA", card, "NO.-DE-BOLETA", "123", "EFECTIVO", "100.00", "EFECTIVO-ELECTRONICO", "0", "CHEQUE-PROPIO", "0",
                            "CHEQUES-O-BANCOS", "0", "CHEQUES-DEL-EXTERIOR", "0", "QN10-VALOR", "100.00", "NOMBRE", "", "NUEVO-SALDO", "",
                            "QN11-SALDO-ANTERIOR", "", "PAGO-MINIMO", "")
    End Function

    ' The consult asks no licence; the payment does, and is refused.
    <Fact>
    Public Sub ConsultsACardAndRefusesItsPaymentWithoutALicence()
        Dim consult = Host.XMLIn(Payment("", Card))
        Assert.Equal("JUAN CARLOS PEREZ LOPEZ|1100|150.25", Host.Field(consult, "NOMBRE") & "|" & Host.Field(consult, "QN11-SALDO-ANTERIOR") & "|" & Host.Field(consult, "PAGO-MINIMO"))
        Assert.Equal("TIPO DE TARJETA NO VALIDA PARA ESTA TRANSACCION", Host.Field(Host.XMLIn(Payment("", "5401230099887766")), "texto_error"))
        Dim paid = Host.XMLIn(Payment("S", Card))
        Assert.Equal("PAGO NO ACEPTADO Usted no está autorizado para utilizar este servicio", Host.Field(paid, "texto_error"))
        ' A dollar card's cash passes the cash check, made by the card, and reaches the licence.
        Assert.Equal("PAGO NO ACEPTADO Usted no está autorizado para utilizar este servicio", Host.Field(Host.XMLIn(Payment("S", Card, "1815")), "texto_error"))
        Assert.Equal(0L, Host.Stored("visa", "select count(*) from movimiento where clase = 'A' and documento = '1" & "123".PadLeft(16, "0"c) & "'"))
    End Sub

    <Fact>
    Public Sub IsGoodAnswersTheBalancesOfACard()
        Assert.StartsWith("0JUAN CARLOS PEREZ LOPEZ0Q. 150.25;Q. 1,100.00", Host.Invoke("WebService1.asmx", Host.ServiceNamespace, "IsGood", "Tarjeta", Card, "Moneda", "94", "Tipo", ""))
        Assert.StartsWith("1", Host.Invoke("WebService1.asmx", Host.ServiceNamespace, "IsGood", "Tarjeta", "5401230099887766", "Moneda", "94", "Tipo", ""))
        Assert.StartsWith("2NO EXISTE LA TARJETA INGRESADA", Host.Invoke("WebService1.asmx", Host.ServiceNamespace, "IsGood", "Tarjeta", "4552109999999999", "Moneda", "94", "Tipo", ""))
    End Sub
End Class
