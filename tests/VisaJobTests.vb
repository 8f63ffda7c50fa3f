' Job W16: VISA cards (payment, cash advance, extra-financing) through wsVISA. The card database
' holds no licence, so every operation that asks for one answers the licence refusal; the work behind
' the check (the authorizer's messages through wsVISA.Sockets, ExtraPromTarjeta's rules) is called directly.
Public Class VisaJobTests

    Private Const Card As String = "4552100012345678"

    Private Shared Function Payment(ByVal validacion As String, ByVal card As String) As String
        Return Host.Request("815", validacion, "0", "QN16-NO.-DE-RECIBO-TARJETA", card, "NO.-DE-BOLETA", "123", "EFECTIVO", "100.00", "CHEQUE-PROPIO", "0",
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
        Assert.Equal(0L, Host.Stored("visa", "select count(*) from movimiento where clase = 'A'"))
    End Sub

    <Fact>
    Public Sub IsGoodAnswersTheBalancesOfACard()
        Assert.StartsWith("0JUAN CARLOS PEREZ LOPEZ0Q. 150.25;Q. 1,100.00", Host.Invoke("WebService1.asmx", Host.ServiceNamespace, "IsGood", "Tarjeta", Card, "Moneda", "94", "Tipo", ""))
        Assert.StartsWith("1", Host.Invoke("WebService1.asmx", Host.ServiceNamespace, "IsGood", "Tarjeta", "5401230099887766", "Moneda", "94", "Tipo", ""))
        Assert.StartsWith("2NO EXISTE LA TARJETA INGRESADA", Host.Invoke("WebService1.asmx", Host.ServiceNamespace, "IsGood", "Tarjeta", "4552109999999999", "Moneda", "94", "Tipo", ""))
    End Sub

    ' One exchange with the authorizer, as wsVISA's payment and its reversal make it.
    Private Shared Function Exchange(ByVal type As String, ByVal body As String) As String
        Dim message As String = "094777" & Now.ToString("HHmmss") & "BANCO DALDEVIO " & "0" & type & body.Length.ToString("000") & body & vbCrLf
        Assert.Equal(0, wspagosenlinea.wsVISA.Sockets.GetConnection())
        Try
            Return wspagosenlinea.wsVISA.Sockets.Connect(message)
        Finally
            wspagosenlinea.wsVISA.Sockets.CloseConn()
        End Try
    End Function

    <Fact>
    Public Sub PaysAndReversesThroughTheAuthorizer()
        Dim document As String = "1" & "778".PadLeft(16, "0"c)
        Dim paid As String = Exchange("6019", "094" & "000" & Card & "00000010000" & "00000000000" & "00000000000" & document)
        Assert.Equal(52, paid.Length)
        Assert.Equal("000", paid.Substring(0, 3))
        Assert.Equal(1150.5, CDbl(paid.Substring(38, 14).Trim() & "0"))
        Assert.Equal("000REVERSO APLICADO", Exchange("6020", "094" & "000" & Card & "00000010000" & document))
        Assert.Equal("025", Exchange("6020", "094" & "000" & Card & "00000010000" & document).Substring(0, 3))
        Assert.Equal("014", Exchange("6019", "094" & "000" & "4552109999999999" & "00000010000" & "00000000000" & "00000000000" & document).Substring(0, 3))
    End Sub

    ' The least amount of a term, and the rate of the card's BIN or of a promotion.
    <Fact>
    Public Sub RatesAnExtraFinancing()
        Dim extra As New wspagosenlinea.ExtraPromTarjeta(Card)
        Assert.Equal(0, extra.ValidaMontoxPlazo(5000, 12, 94).Codigo)
        Dim small = extra.ValidaMontoxPlazo(1500, 12, 94)
        Assert.Equal(-1, small.Codigo)
        Assert.Equal("120150", extra.CalcularExtra(5000, 12, Nothing, 94).Atributo)
        Assert.Equal("No se encontro tasa, favor verifique plazo y numero de tarjeta", extra.CalcularExtra(5000, 18, Nothing, 94).Mensajes)
        Assert.Equal("La fecha esta fuera del rango permitido", extra.CalcularExtra(5000, 12, "VERANO2020", 94).Mensajes)
        Assert.Equal(0, extra.CalcularExtra(5000, 12, "CUOTAS", 94).Codigo)
    End Sub
End Class
