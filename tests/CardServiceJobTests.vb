' Job W14: the Citi card (803 in quetzales, 1803 in dollars) through its card service, with the
' payments recorded in bv_pagosBrinoTia.
Public Class CardServiceJobTests

    ''' <summary>
    ''' The tests expect this number in brinotia_ws.tarjeta. The card service stub verifies and
    ''' charges only cards it finds there, and the holder name and balances asserted below come from
    ''' that row.
    ''' </summary>
    Private Const Card As String = "5491880012345678"

    ''' <summary>
    ''' Builds a job 803 request for Card with own cheque, cheque number and account number always
    ''' "0" and bank 999. Only validacion, secuencia, cash, foreign cheques and the reference vary.
    ''' </summary>
    Private Shared Function Payment(ByVal validacion As String, ByVal secuencia As String, ByVal cash As String, ByVal foreignCheque As String, ByVal reference As String) As String
        Return Host.Request("803", validacion, secuencia, "QN16-NO.-DE-RECIBO-TARJETA", Card, "NOMBRE", "PATRICIA ELENA CASTRO", "EFECTIVO", cash,
                            "CHEQUE-PROPIO", "0", "CHEQUES-O-BANCOS", foreignCheque, "CODIGO-DE-BANCO", "999", "NUMERO-DE-CHEQUE", "0", "NO.-DE-CUENTA", "0", "REFERENCIA", reference)
    End Function

    <Fact>
    Public Sub VerifiesPaysAndReversesACitiCard()
        ' Empty validacion with secuencia 0 only verifies the card. The stub answers a known card
        ' with its nombre as RETURN_MESSAGE, and that name comes back in NOMBRE.
        Dim holder = Host.XMLIn(Host.Request("803", "", "0", "QN16-NO.-DE-RECIBO-TARJETA", Card, "NOMBRE", ""))
        Assert.Equal("PATRICIA ELENA CASTRO", Host.Field(holder, "NOMBRE"))
        Dim unknown = Host.XMLIn(Host.Request("1803", "", "0", "QN16-NO.-DE-RECIBO-TARJETA", "5491880000000000", "NOMBRE", ""))
        ' The stub answers an unknown number with code 14 and TARJETA INVALIDA. The handler puts
        ' its own text on the first line and the service message on the second.
        Assert.Equal("Tarjeta no existe" & vbCrLf & "TARJETA INVALIDA", Host.Field(unknown, "texto_error"))

        Dim paid = Host.XMLIn(Payment("S", "0", "150", "0", ""))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        Dim reference As String = Host.Field(paid, "REFERENCIA")
        ' The payment is recorded as operation 20 under the returned REFERENCIA, with the
        ' service's code 00, the amount at four decimals and the branch name.
        Assert.Equal("00|150.0000|TALLETRA AGENCIA CENTRAL ZONA 1", Host.Stored("brinotia", "select pbu_respuestauno || '|' || pbu_monto || '|' || pbu_nombresucursal from bv_pagosbrinotia where pbu_secuencia = '" & reference & "' and pbu_tipooperacion = '20'"))
        ' The stub subtracts the paid amount from saldo, so 2750 before the payment minus 150
        ' gives 2600.
        Assert.Equal(2600D, CDec(Host.Stored("brinotia_ws", "select saldo from tarjeta where numero = '" & Card & "'")))

        ' Sending back the payment's SECUENCIA and REFERENCIA turns the same request into a
        ' reversal. For that, the stub adds the stored monto back to saldo: 2600 + 150 = 2750.
        Dim reversed = Host.XMLIn(Payment("S", Host.Field(paid, "SECUENCIA"), "150", "0", reference))
        Assert.Equal("0", Host.Field(reversed, "retorno"))
        Assert.Equal(2750D, CDec(Host.Stored("brinotia_ws", "select saldo from tarjeta where numero = '" & Card & "'")))
        ' A second reversal finds the first one recorded and succeeds without the card service: no new row.
        Assert.Equal("0", Host.Field(Host.XMLIn(Payment("S", Host.Field(paid, "SECUENCIA"), "150", "0", reference)), "retorno"))
        ' count(*) is a bigint in PostgreSQL, hence the Long literal.
        Assert.Equal(1L, Host.Stored("brinotia", "select count(*) from bv_pagosbrinotia where pbu_secuencia = '" & reference & "' and pbu_tipooperacion = '70'"))
        Assert.Equal(2750D, CDec(Host.Stored("brinotia_ws", "select saldo from tarjeta where numero = '" & Card & "'")))
    End Sub

    ' Cash and own cheques go together; a foreign cheque goes alone.
    <Fact>
    Public Sub RefusesCashWithAForeignCheque()
        Dim mixed = Host.XMLIn(Payment("S", "0", "100", "50", ""))
        Assert.StartsWith("Error, para pago de tarjeta BrinoTia,", Host.Field(mixed, "texto_error"))
        ' Foreign cheques alone pass the mix rule, but Payment always sends cheque number and
        ' account 0, which count as not entered.
        Dim chequeWithoutNumber = Host.XMLIn(Payment("S", "0", "0", "50", ""))
        Assert.Equal("¡Error!, debe ingresar el numero de cheque y el numero de cuenta para tipo de pago: cheque.", Host.Field(chequeWithoutNumber, "texto_error"))
    End Sub
End Class

' Job W35: early payment of a card's extra-financing through the card processor (983, 987, 1983).
Public Class ExtraFinancingJobTests

    ''' <summary>
    ''' Every request uses job 983 with two instalments and fixed type, charge and date flags.
    ''' Capital, total charge, next payment date and WS instalments are sent empty.
    ''' </summary>
    Private Shared Function Request(ByVal validacion As String, ByVal secuencia As String, ByVal card As String, ByVal auth As String, ByVal confirmation As String, ByVal tipo As String,
                                    ByVal cash As String, ByVal foreignCheque As String, ByVal documento As String, ByVal total As String) As String
        Return Host.Request("983", validacion, secuencia, "QN16-NO.-TARJETA", card, "NUMERO-AUTORIZACION", auth, "CONFIRMACION-NUMERO-AUTORIZACION", confirmation,
                            "NO.-DE-CUOTAS-TOTAL", "2", "TIPO-PAGO-TC", tipo, "COBRA-CARGO-TC", "S", "CORRE-FECHAS", "S", "EFECTIVO", cash, "CHEQUE-PROPIO", "0",
                            "CHEQUES-O-BANCOS", foreignCheque, "CHEQUES-DEL-EXTERIOR", "0", "DOCUMENTO", documento, "QN10-TOTAL-A-PAGAR", total,
                            "FECHA-PROXIMA-PAGO", "", "QN10-CAPITAL", "", "CARGO-TOTAL", "", "TOTAL-CUOTAS-WS", "")
    End Function

    ' The processor checks the licence the bank sends, and the card database holds none: the consult,
    ' the payment and the reversal are refused; the handler's own checks come before the call.
    <Fact>
    Public Sub ProcessorRefusesEarlyPaymentsWithoutALicence()
        Const Refusal As String = "MENSAJE: Usted no está autorizado para utilizar este servicio"
        Dim quote As String = Host.Field(Host.XMLIn(Request("", "0", "4552100012345678", "778899", "778899", "1", "0", "0", "", "")), "texto_error")
        Assert.StartsWith("ERROR EN LA CONSULTA", quote)
        Assert.EndsWith(Refusal, quote)
        ' Only the confirmation differs (778890 against 778899). The message carries neither the
        ' ERROR EN LA CONSULTA prefix nor the processor's refusal.
        Assert.Equal("NUMERO DE AUTORIZACION NO ES IGUAL A SU CONFIRMACION", Host.Field(Host.XMLIn(Request("", "0", "4552100012345678", "778899", "778890", "1", "0", "0", "", "")), "texto_error"))
        ' validacion S, secuencia 0 and a blank documento make a payment of 1030 in cash, equal to
        ' the total.
        Dim paid As String = Host.Field(Host.XMLIn(Request("S", "0", "4552100012345678", "778899", "778899", "1", "1030", "0", " ", "1030")), "texto_error")
        Assert.StartsWith("ERROR EN EL PAGO", paid)
        Assert.EndsWith(Refusal, paid)
        ' A secuencia other than 0, here 778899-1 beginning with the authorization number,
        ' together with documento 1, makes this a reversal.
        Dim reversed As String = Host.Field(Host.XMLIn(Request("S", "778899-1", "4552100012345678", "778899", "778899", "1", "1030", "0", "1", "1030")), "texto_error")
        Assert.StartsWith("ERROR EN LA REVERSION", reversed)
        Assert.EndsWith(Refusal, reversed)
    End Sub

    ' An extra-financing authorized less than three days ago is not paid with cheques of other banks.
    <Fact>
    Public Sub RefusesForeignChequesForARecentExtraFinancing()
        ' Tipo 2, no cash, and foreign cheques covering the whole total of 1500.
        Dim refused = Host.XMLIn(Request("S", "0", "4552100087654321", "112233", "112233", "2", "0", "1500", " ", "1500"))
        Assert.Equal("EL PAGO ANTICIPADO NO PUEDE SER APLICADO, NO CUMPLE CON POLITICAS", Host.Field(refused, "texto_error"))
    End Sub
End Class

' Job W21: Lanrorio VISA cards and loans (817 quetzales, 1817 dollars) on the bank's databases.
Public Class LanrorioJobTests

    ''' <summary>
    ''' Every request carries boleta 55501 and no cheques. A payment puts its amount in EFECTIVO and
    ''' a reversal puts it in QN10-VALOR; the balance and message fields go empty.
    ''' </summary>
    Private Shared Function Request(ByVal code As String, ByVal validacion As String, ByVal secuencia As String, ByVal number As String, ByVal cash As String, ByVal total As String) As String
        Return Host.Request(code, validacion, secuencia, "QN16-NO.-DE-RECIBO-TARJETA", number, "NO.-DE-BOLETA", "55501", "EFECTIVO", cash, "CHEQUE-PROPIO", "0",
                            "CHEQUES-O-BANCOS", "0", "CHEQUES-DEL-EXTERIOR", "0", "QN10-VALOR", total, "QN11-SALDO-ANTERIOR", "",
                            "MENSAJE1", "", "MENSAJE2", "", "MENSAJE3", "", "MENSAJE4", "", "MENSAJE5", "", "MENSAJE6", "")
    End Function

    <Fact>
    Public Sub ConsultsPaysAndReversesALanrorioCard()
        Dim card = Host.XMLIn(Request("817", "", "0", "4000123412341234", "0", ""))
        ' A consult (empty validacion) fills the previous balance of 1500 and puts the holder's
        ' name in MENSAJE2.
        Assert.Equal("1500|JUAN CARLOS PEREZ LOPEZ", Host.Field(card, "QN11-SALDO-ANTERIOR") & "|" & Host.Field(card, "MENSAJE2"))
        Assert.Equal("1200", Host.Field(Host.XMLIn(Request("1817", "", "0", "0000077003", "0", "")), "QN11-SALDO-ANTERIOR"))
        Assert.Equal("NO EXISTE EL CLIENTE", Host.Field(Host.XMLIn(Request("817", "", "0", "4999999999999999", "0", "")), "texto_error"))
        ' 1500.01 is one cent above the balance of 1500 shown by the consult, so the payment is
        ' refused.
        Assert.Equal("PAGO NO ACEPTADO POR EXCEDER SALDO TOTAL", Host.Field(Host.XMLIn(Request("817", "S", "0", "4000123412341234", "1500.01", "")), "texto_error"))

        Assert.Equal("0", Host.Field(Host.XMLIn(Request("817", "S", "0", "4000123412341234", "100.50", "")), "retorno"))
        ' The payment is stored under documento T55501, which is the boleta 55501 with a T in
        ' front, with estado A.
        Assert.Equal("A", Host.Stored("visa_lanrorio", "select estado from pago_visa where documento = 'T55501'"))
        Assert.Equal("0", Host.Field(Host.XMLIn(Request("817", "S", "1", "4000123412341234", "0", "100.50")), "retorno"))
        ' The same reversal sent a second time is refused.
        Assert.Equal("REVERSO NO ACEPTADO", Host.Field(Host.XMLIn(Request("817", "S", "1", "4000123412341234", "0", "100.50")), "texto_error"))
    End Sub
End Class

' Job W25: the Tarjeta Occidente card (818 quetzales, 1818 dollars) through the issuer's client library.
Public Class OccidenteCardJobTests

    ''' <summary>
    ''' Cash 100 plus own cheque 50 equals QN10-VALOR 150, the same as the minimum payment. The
    ''' balance sent is 1234.50.
    ''' </summary>
    Private Shared Function Request(ByVal validacion As String, ByVal secuencia As String, ByVal card As String, ByVal authorization As String, ByVal onOff As String) As String
        Return Host.Request("818", validacion, secuencia, "QN16-NO.-DE-RECIBO-TARJETA", card, "NOMBRE", "", "TARJETA-ASTERISCO", "", "QN11-SALDO-ANTERIOR", "1234.50",
                            "PAGO-MINIMO", "150.00", "EFECTIVO", "100.00", "CHEQUE-PROPIO", "50.00", "CHEQUES-O-BANCOS", "0", "CHEQUES-DEL-EXTERIOR", "0",
                            "QN10-VALOR", "150.00", "NO.-DE-BOLETA", "778899", "AUTORIZACION", authorization, "ESTADO_ONOFF", onOff)
    End Function

    <Fact>
    Public Sub ConsultsPaysAndReversesAnOccidenteCard()
        Dim card = Host.XMLIn(Request("", "0", "4111111111111111", "", ""))
        ' The consult returns the holder's name, the number with its first eight digits masked,
        ' and the issuer's balance of 1234.50.
        Assert.Equal("JUAN PEREZ LOPEZ|********11111111|1234.50", Host.Field(card, "NOMBRE") & "|" & Host.Field(card, "TARJETA-ASTERISCO") & "|" & Host.Field(card, "QN11-SALDO-ANTERIOR"))
        Dim paid = Host.XMLIn(Request("S", "0", "4111111111111111", "", ""))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        Dim secuencia As String = Host.Field(paid, "SECUENCIA")
        ' After the payment, the row keyed by SECUENCIA holds estado 10 and the authorization
        ' returned in AUTORIZACION.
        Assert.Equal("10|" & Host.Field(paid, "AUTORIZACION"), Host.Stored("cob_remesas", "select estado || '|' || no_autorizacion from bv_pagos_tarjeta_occidente where secuencial = " & secuencia))
        ' 1234.50 − 150 = 1084.50 is left in saldo_q in the issuer's database.
        Assert.Equal(1084.5D, CDec(Host.Stored("occidente_ws", "select saldo_q from tarjeta where numero = '4111111111111111'")))
        ' A reversal sends back SECUENCIA and the payment's AUTORIZACION, with ESTADO_ONOFF 0.
        ' Afterwards estado reads -10 and saldo_q is back to 1234.50.
        Assert.Equal("0", Host.Field(Host.XMLIn(Request("S", secuencia, "4111111111111111", Host.Field(paid, "AUTORIZACION"), "0")), "retorno"))
        Assert.Equal("-10", CStr(Host.Stored("cob_remesas", "select estado from bv_pagos_tarjeta_occidente where secuencial = " & secuencia)))
        Assert.Equal(1234.5D, CDec(Host.Stored("occidente_ws", "select saldo_q from tarjeta where numero = '4111111111111111'")))
    End Sub

    ' With no answer from the issuer, a number is judged by its check digit (Luhn).
    <Fact>
    Public Sub JudgesACardOfAnotherRangeByItsCheckDigit()
        ' The Luhn sum of 4000000000000000 is 8: the leading 4 is doubled to 8 and every other
        ' digit is 0. Since 8 is not a multiple of 10, the number fails.
        Assert.Equal("TARJETA NO PERTENECE A OCCIDENTE", Host.Field(Host.XMLIn(Request("", "0", "4000000000000000", "", "")), "texto_error"))
        ' For 4000000000000002, the last digit adds 2 to the doubled 4, giving 10. That is a
        ' multiple of 10, so the number passes.
        Assert.Equal("TARJETA VALIDA, PROCEDA CON EL PAGO", Host.Field(Host.XMLIn(Request("", "0", "4000000000000002", "", "")), "Dialogo"))
    End Sub
End Class
