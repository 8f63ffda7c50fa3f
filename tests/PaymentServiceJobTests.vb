' Jobs on a counterparty's payment service and the bank's databases (2): W22 the partner bank
' DrameVan, W31 employer receipts of LORLETIX, W34 Meltario's property tax and W41 DeclaraGuate forms.
Public Class PaymentServiceJobTests

    ' W22: a consult keeps the account's movements in cob_ahorros (the last one closes them); an
    ' unknown account is refused; a disbursement not yet validated is answered without the partner.
    <Fact>
    Public Sub ForwardsToThePartnerBankAndKeepsTheMovements()
        ' Code 3020 sends the account with empty TOTAL and MENSAJE1 nodes, which the reply fills.
        Dim consult = Host.XMLIn(Host.Request("3020", "", "0", "QN10-NO.-DE-CUENTA", "1200345678", "TOTAL", "", "MENSAJE1", ""))
        Assert.Equal("AGROEXPORTADORA SANTA ROSA SALDO: 18250.00", Host.Field(consult, "MENSAJE1"))
        ' The reply's root element keeps the request's code in its code attribute.
        Assert.Equal("3020", consult.DocumentElement.GetAttribute("code"))
        ' string_agg joins each kept movement as mnemonic:posting type:correlativo, ordered by
        ' correlativo. The expected text therefore pins three movements, their order 0, 1, 2 and
        ' their types.
        Assert.Equal("DEP:I:0|CHQ:I:1|TRF:S:2", Host.Stored("cob_ahorros", "select string_agg(pc_mnemonico || ':' || pc_tipo_posteo || ':' || pc_correlativo, '|' order by pc_correlativo) from ah_posteos_dramevan where pc_cta_banco = '1200345678'"))
        Dim unknown = Host.XMLIn(Host.Request("3020", "", "0", "QN10-NO.-DE-CUENTA", "1299999999", "TOTAL", "", "MENSAJE1", ""))
        Assert.Equal("CUENTA 1299999999 NO EXISTE", Host.Field(unknown, "texto_error"))
        ' Code 3024 carries a TOTAL of 500. Success is read from retorno "0", not from MENSAJE1.
        Dim disbursement = Host.XMLIn(Host.Request("3024", "", "0", "QN10-NO.-DE-CUENTA", "1200345678", "TOTAL", "500", "MENSAJE1", ""))
        Assert.Equal("0", Host.Field(disbursement, "retorno"))
        ' A count of zero for the partner's operation codes 3720 and 3750 is how the test sees
        ' that the partner was not involved.
        Assert.Equal(0L, Host.Stored("services", "select count(*) from dramevan.operacion where codigo in ('3720', '3750')"))
    End Sub

    ''' <summary>
    ''' Receipt builds a code 964 request. The receipt data are fixed (value 3480.25, number
    ''' 2026110045), while the cash, own-cheque, bank and cheque values come from the caller. reply
    ''' is read as name/value pairs from an earlier answer.
    ''' </summary>
    Private Shared Function Receipt(ByVal code As String, ByVal validacion As String, ByVal secuencia As String, ByVal cash As String, ByVal ownCheque As String, ByVal bank As String,
                                    ByVal chequeNumber As String, ByVal ParamArray reply() As String) As String
        Dim fields As New List(Of String) From {"EFECTIVO", cash, "CHEQUE-PROPIO", ownCheque, "CHEQUES-O-BANCOS", "0", "QN10-VALOR", "3480.25", "QN11-VALOR", "",
            "COD-RECIBO", "RP", "NUM-RECIBO", "2026110045", "FECHA-VENCIMIENTO", "31122026", "FIRMA-ELECTRONICA", "A1B2C3D4E5", "TIPO-DE-CHEQUE", "EF",
            "CODIGO-DE-BANCO", bank, "NUMERO-DE-CHEQUE", chequeNumber, "NOMBRE-PATRONO", ""}
        ' Each of the four echoed names takes the element after it in reply, or "" when it is
        ' absent, so a consult sends all four empty. For example, reply {"NO-TRANSACCION", "77"}
        ' sends NO-TRANSACCION 77 and the other three empty.
        For Each name As String In {"NO-TRANSACCION", "NO-OPERACION", "MARCA-CAJA", "FECHA"}
            Dim i As Integer = Array.IndexOf(reply, name)
            fields.AddRange({name, If(i >= 0, reply(i + 1), "")})
        Next
        ' The fields list alternates name and value, and Request takes it after the code,
        ' validacion and secuencia.
        Return Host.Request(code, validacion, secuencia, fields.ToArray())
    End Function

    ' W31: consult, pay and reverse an employer receipt online; the payment rules come first.
    <Fact>
    Public Sub PaysAndReversesAnEmployerReceipt()
        ' 3000 cash plus a 480.25 own cheque adds up to the receipt's 3480.25 and is still
        ' refused. The rule is about mixing, not about the sum.
        Assert.Equal("No se permiten pagos mixtos.", Host.Field(Host.XMLIn(Receipt("964", "", "0", "3000", "480.25", "44", "0")), "texto_error"))
        ' An own cheque for the full amount fails only because of bank 12.
        Assert.Equal("Si es un cheque propio el código de banco debe ser Daldevio", Host.Field(Host.XMLIn(Receipt("964", "", "0", "0", "3480.25", "12", "7001")), "texto_error"))

        ' Cash only, bank 999 and cheque "0" make a valid consult. The employer name comes back
        ' padded, so it is trimmed.
        Dim consult = Host.XMLIn(Receipt("964", "", "0", "3480.25", "0", "999", "0"))
        Assert.Equal("FINCA EL PARAISO S.A.", Host.Field(consult, "NOMBRE-PATRONO").Trim())
        ' Cash leaves the check number empty, as the refusal of a check number asks.
        Assert.Equal("FINCA EL PARAISO S.A.", Host.Field(Host.XMLIn(Receipt("964", "", "0", "3480.25", "0", "999", "")), "NOMBRE-PATRONO").Trim())
        ' The consult's transaction and operation numbers travel with the payment as reply pairs.
        Dim requested As String() = {"NO-TRANSACCION", Host.Field(consult, "NO-TRANSACCION"), "NO-OPERACION", Host.Field(consult, "NO-OPERACION")}
        ' Validacion "S" with secuencia "0" pays, and the reply's SECUENCIA then names the stored
        ' operation.
        Dim paid = Host.XMLIn(Receipt("964", "S", "0", "3480.25", "0", "999", "", requested))
        Assert.Equal("PAGO REALIZADO CON EXITO", Host.Field(paid, "Dialogo"))
        ' The operation's id is the payment's SECUENCIA. Its state and the receipt's paid flag are
        ' joined into one compared string.
        Assert.Equal("C|true", Host.Stored("services", "select o.estado || '|' || r.pagado from lorletix_ws.operacion o join lorletix_ws.recibo r on r.numero = o.numero where o.id = " & Host.Field(paid, "SECUENCIA")))

        ' The reversal resends the payment with secuencia set to the paid SECUENCIA, plus
        ' MARCA-CAJA and FECHA from the payment reply.
        Dim reversal = Host.XMLIn(Receipt("964", "S", Host.Field(paid, "SECUENCIA"), "3480.25", "0", "999", "0", requested.Concat({"MARCA-CAJA", Host.Field(paid, "MARCA-CAJA"), "FECHA", Host.Field(paid, "FECHA")}).ToArray()))
        Assert.Equal("REVERSA REALIZADA CON ÉXITO", Host.Field(reversal, "Dialogo"))
        Assert.Equal(False, Host.Stored("services", "select pagado from lorletix_ws.recibo where numero = '2026110045'"))
    End Sub

    ''' <summary>
    ''' PropertyTax builds code 972 with finca 1523, folio 88 and libro 412E fixed. Tipo "2" finds
    ''' the property by them, while tipo "1" needs the account.
    ''' </summary>
    Private Shared Function PropertyTax(ByVal validacion As String, ByVal secuencia As String, ByVal tipo As String, ByVal account As String, ByVal fine As String, ByVal total As String, ByVal secuencial As String) As String
        Return Host.Request("972", validacion, secuencia, "TIPO-CONSULTA--IUSI-MELTARIO-", tipo, "TIPO-PAGO-IUSI", "IU", "CUENTA", account, "FINCA", "1523", "FOLIO", "88", "LIBRO", "412E",
                            "VALOR-MULTA", fine, "TOTAL", total, "SECUENCIAL", secuencial, "QN10-TOTAL-A-PAGAR", "", "QN10-VALOR", "", "VALORQ", "", "CEROS", "")
    End Function

    ' W34: a property found by finca, folio and libro is paid by its consult's secuencial and reversed.
    <Fact>
    Public Sub PaysAndReversesThePropertyTax()
        ' A consult by finca, folio and libro sends no account and gets back account 40512 and
        ' 718.00 to pay.
        Dim consult = Host.XMLIn(PropertyTax("", "0", "2", "", "", "", ""))
        Assert.Equal("40512", Host.Field(consult, "CUENTA"))
        Assert.Equal("718.00", Host.Field(consult, "QN10-TOTAL-A-PAGAR"))
        Assert.Equal("Por favor, ingrese el número de cuenta.", Host.Field(Host.XMLIn(PropertyTax("", "0", "1", "", "", "", "")), "texto_error"))

        ' The payment sends the account, the 25.00 fine, the 718.00 total and the consult's
        ' SECUENCIAL. Afterwards the property shows 0 overdue and a fine of 0.00.
        Dim paid = Host.XMLIn(PropertyTax("S", "0", "1", "40512", "25.00", "718.00", Host.Field(consult, "SECUENCIAL")))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        Assert.Equal("0|0.00", Host.Stored("services", "select atrasadas || '|' || multa from iusi.inmueble where cuenta = 40512"))
        ' The same request with the paid SECUENCIA reverses it, putting back 2 overdue periods and
        ' the 25.00 fine.
        Assert.Equal("0", Host.Field(Host.XMLIn(PropertyTax("S", Host.Field(paid, "SECUENCIA"), "1", "40512", "25.00", "718.00", Host.Field(consult, "SECUENCIAL"))), "retorno"))
        Assert.Equal("2|25.00", Host.Stored("services", "select atrasadas || '|' || multa from iusi.inmueble where cuenta = 40512"))
    End Sub

    ''' <summary>
    ''' TaxForm builds code 174 and always sends secuencia "0". An empty validacion consults and "S"
    ''' pays. The deadline is written as day, month and year without separators.
    ''' </summary>
    Private Shared Function TaxForm(ByVal validacion As String, ByVal secuencial As String, ByVal form As String, ByVal contingency As String, ByVal amount As String, ByVal plan As String, ByVal deadline As String) As String
        Return Host.Request("174", validacion, "0", "SECUENCIAL", secuencial, "ONLINE-OFFLINE", "", "NUMERO-FORMULARIO", form, "NUMERO-CONTINGENCIA", contingency,
                            "MARCA-DE-CAJA", "", "PLAN", plan, "FECHA-MAXIMA-RECEP", deadline, "QN10-VALOR", amount, "CAUSA", "")
    End Function

    ' W41: a plan C form is consulted and paid; the bank's log keeps it, and a paid form is not taken again.
    <Fact>
    Public Sub TakesADeclaraGuateFormOnce()
        Dim consult = Host.XMLIn(TaxForm("", "", "1420504112", "C-77120", "", "", ""))
        ' The four nodes are joined so that one assertion checks value, plan, deadline and causa.
        Assert.Equal("640.00|2|31122027|76", String.Join("|", {"QN10-VALOR", "PLAN", "FECHA-MAXIMA-RECEP", "CAUSA"}.Select(Function(n) Host.Field(consult, n))))
        Dim paid = Host.XMLIn(TaxForm("S", Host.Field(consult, "SECUENCIAL"), "1420504112", "C-77120", "640.00", "2", "31122027"))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        ' The payment's MARCA-DE-CAJA is the transaction number stored in the log row of the
        ' consult's SECUENCIAL, with estado 0.
        Assert.Equal("0|" & Host.Field(paid, "MARCA-DE-CAJA"), Host.Stored("claro", "select estado || '|' || notransaccion from dgcontroltransacciones_v2 where secuencial = " & Host.Field(consult, "SECUENCIAL")))
        ' The same consult that succeeded before the payment is refused once the form is paid.
        Assert.Equal("El formulario ya está Pagado. No es posible recibir el pago", Host.Field(Host.XMLIn(TaxForm("", "", "1420504112", "C-77120", "", "", "")), "texto_error"))
        ' For an unknown form the remote text is passed on after a "Respuesta SAT: " header and a
        ' line break.
        Assert.Equal("Respuesta SAT: " & vbCrLf & "El formulario 1420509999 no existe", Host.Field(Host.XMLIn(TaxForm("", "", "1420509999", "0", "", "", "")), "texto_error"))
        ' A payment carrying the deadline 01012020 is refused as expired.
        Assert.Equal("El formulario ya está caducado. No es posible recibir el pago", Host.Field(Host.XMLIn(TaxForm("S", "1", "1420503987", "0", "1275.50", "1", "01012020")), "texto_error"))
    End Sub
End Class
