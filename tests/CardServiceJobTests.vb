' Job W14: the Citi card (803 in quetzales, 1803 in dollars) through its card service, with the
' payments recorded in bv_pagosBrinoTia.
Public Class CardServiceJobTests

    Private Const Card As String = "5491880012345678"

    Private Shared Function Payment(ByVal validacion As String, ByVal secuencia As String, ByVal cash As String, ByVal foreignCheque As String, ByVal reference As String) As String
        Return Host.Request("803", validacion, secuencia, "QN16-NO.-DE-RECIBO-TARJETA", Card, "NOMBRE", "PATRICIA ELENA CASTRO", "EFECTIVO", cash,
                            "CHEQUE-PROPIO", "0", "CHEQUES-O-BANCOS", foreignCheque, "CODIGO-DE-BANCO", "999", "NUMERO-DE-CHEQUE", "0", "NO.-DE-CUENTA", "0", "REFERENCIA", reference)
    End Function

    <Fact>
    Public Sub VerifiesPaysAndReversesACitiCard()
        Dim holder = Host.XMLIn(Host.Request("803", "", "0", "QN16-NO.-DE-RECIBO-TARJETA", Card, "NOMBRE", ""))
        Assert.Equal("PATRICIA ELENA CASTRO", Host.Field(holder, "NOMBRE"))
        Dim unknown = Host.XMLIn(Host.Request("1803", "", "0", "QN16-NO.-DE-RECIBO-TARJETA", "5491880000000000", "NOMBRE", ""))
        Assert.Equal("Tarjeta no existe" & vbCrLf & "TARJETA INVALIDA", Host.Field(unknown, "texto_error"))

        Dim paid = Host.XMLIn(Payment("S", "0", "150", "0", ""))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        Dim reference As String = Host.Field(paid, "REFERENCIA")
        Assert.Equal("00|150.0000|TALLETRA AGENCIA CENTRAL ZONA 1", Host.Stored("brinotia", "select pbu_respuestauno || '|' || pbu_monto || '|' || pbu_nombresucursal from bv_pagosbrinotia where pbu_secuencia = '" & reference & "' and pbu_tipooperacion = '20'"))
        Assert.Equal(2600D, CDec(Host.Stored("brinotia_ws", "select saldo from tarjeta where numero = '" & Card & "'")))

        Dim reversed = Host.XMLIn(Payment("S", Host.Field(paid, "SECUENCIA"), "150", "0", reference))
        Assert.Equal("0", Host.Field(reversed, "retorno"))
        Assert.Equal(2750D, CDec(Host.Stored("brinotia_ws", "select saldo from tarjeta where numero = '" & Card & "'")))
        ' A second reversal finds the first one recorded and succeeds without the card service.
        Assert.Equal("0", Host.Field(Host.XMLIn(Payment("S", Host.Field(paid, "SECUENCIA"), "150", "0", reference)), "retorno"))
    End Sub

    ' Cash and own cheques go together; a foreign cheque goes alone.
    <Fact>
    Public Sub RefusesCashWithAForeignCheque()
        Dim mixed = Host.XMLIn(Payment("S", "0", "100", "50", ""))
        Assert.StartsWith("Error, para pago de tarjeta BrinoTia,", Host.Field(mixed, "texto_error"))
        Dim chequeWithoutNumber = Host.XMLIn(Payment("S", "0", "0", "50", ""))
        Assert.Equal("¡Error!, debe ingresar el numero de cheque y el numero de cuenta para tipo de pago: cheque.", Host.Field(chequeWithoutNumber, "texto_error"))
    End Sub
End Class

' Job W35: early payment of a card's extra-financing through the card processor (983, 987, 1983).
Public Class ExtraFinancingJobTests

    Private Shared Function Request(ByVal validacion As String, ByVal secuencia As String, ByVal card As String, ByVal auth As String, ByVal confirmation As String, ByVal tipo As String,
                                    ByVal cash As String, ByVal foreignCheque As String, ByVal documento As String, ByVal total As String) As String
        Return Host.Request("983", validacion, secuencia, "QN16-NO.-TARJETA", card, "NUMERO-AUTORIZACION", auth, "CONFIRMACION-NUMERO-AUTORIZACION", confirmation,
                            "NO.-DE-CUOTAS-TOTAL", "2", "TIPO-PAGO-TC", tipo, "COBRA-CARGO-TC", "S", "CORRE-FECHAS", "S", "EFECTIVO", cash, "CHEQUE-PROPIO", "0",
                            "CHEQUES-O-BANCOS", foreignCheque, "CHEQUES-DEL-EXTERIOR", "0", "DOCUMENTO", documento, "QN10-TOTAL-A-PAGAR", total,
                            "FECHA-PROXIMA-PAGO", "", "QN10-CAPITAL", "", "CARGO-TOTAL", "", "TOTAL-CUOTAS-WS", "")
    End Function

    <Fact>
    Public Sub PaysAndReversesQuotasOfAnExtraFinancing()
        Dim quote = Host.XMLIn(Request("", "0", "4552100012345678", "778899", "778899", "1", "0", "0", "", ""))
        Assert.Equal("1030", Host.Field(quote, "QN10-TOTAL-A-PAGAR"))
        Assert.Equal("NUMERO DE AUTORIZACION NO ES IGUAL A SU CONFIRMACION", Host.Field(Host.XMLIn(Request("", "0", "4552100012345678", "778899", "778890", "1", "0", "0", "", "")), "texto_error"))

        Dim paid = Host.XMLIn(Request("S", "0", "4552100012345678", "778899", "778899", "1", "1030", "0", " ", "1030"))
        Assert.Equal("PAGO ACEPTADO CON EXITO", Host.Field(paid, "Dialogo"))
        Assert.Equal("6|3000.00", Host.Stored("services", "select pagadas || '|' || saldo from exvc.extra where noauto = '778899'"))
        Dim reversed = Host.XMLIn(Request("S", Host.Field(paid, "SECUENCIA"), "4552100012345678", "778899", "778899", "1", "1030", "0", Host.Field(paid, "DOCUMENTO"), "1030"))
        Assert.Equal("PAGO REVERSADO CON EXITO", Host.Field(reversed, "Dialogo"))
        Assert.Equal("4|4000.00", Host.Stored("services", "select pagadas || '|' || saldo from exvc.extra where noauto = '778899'"))
    End Sub

    ' An extra-financing authorized less than three days ago is not paid with cheques of other banks.
    <Fact>
    Public Sub RefusesForeignChequesForARecentExtraFinancing()
        Dim refused = Host.XMLIn(Request("S", "0", "4552100087654321", "112233", "112233", "2", "0", "1500", " ", "1500"))
        Assert.Equal("EL PAGO ANTICIPADO NO PUEDE SER APLICADO, NO CUMPLE CON POLITICAS", Host.Field(refused, "texto_error"))
    End Sub
End Class
