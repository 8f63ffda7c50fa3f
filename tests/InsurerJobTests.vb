' Jobs on the insurer: W18 premiums (934/1934 by collection notice on its Oracle package, 984/1984 by
' policy through its pages; pay and reverse) and the WebMethod strConsultaSegurosDaldevio; W19 claims
' on phone policies (985).
Public Class InsurerJobTests

    Private Shared Function Notice(ByVal validacion As String, ByVal secuencia As String, ByVal control As String) As String
        ' VALIDACION "" only consults, and "S" acts. SECUENCIA "0" pays, while a receipt number in
        ' it reverses that receipt. The payment adds up: cash 1000.50 + own cheque 500 + other
        ' banks 0 = 1500.50, the VALOR.
        Return Host.Request("934", validacion, secuencia, "NO.-CONTROL", control, "NOMBRE", "JUAN PEREZ LOPEZ DE ", "CUOTA", "", "FECHA-VENCIMIENTO", "", "NO.-FACTURA", "",
                            "EFECTIVO", "1000.50", "CHEQUE-PROPIO", "500", "CHEQUES-O-BANCOS", "0", "NUMERO-DE-CHEQUE", "0", "CODIGO-DE-BANCO", "999", "VALOR", "1500.50")
    End Function

    <Fact>
    Public Sub ConsultsPaysAndReversesAPremiumNotice()
        Dim consult = Host.XMLIn(Notice("", "0", "1001"))
        ' The consult fills the instalment, due date, invoice and value, and the value comes back
        ' as 1500.5 without a trailing zero.
        Assert.Equal("3|12/31/2026|55001|1500.5", String.Join("|", {"CUOTA", "FECHA-VENCIMIENTO", "NO.-FACTURA", "VALOR"}.Select(Function(n) Host.Field(consult, n))))
        ' Control 1002 is already paid, so its consult is refused.
        Assert.Equal("AVISO DE COBRO YA PAGADO", Host.Field(Host.XMLIn(Notice("", "0", "1002")), "texto_error"))

        Dim paid = Host.XMLIn(Notice("S", "0", "1001"))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        ' The reply's SECUENCIA carries the receipt number, which is the key of the insurer's
        ' payment row.
        Dim receipt As String = Host.Field(paid, "SECUENCIA")
        ' The payment row's efectivo holds the full 1500.50, not the 1000.50 sent as EFECTIVO.
        Assert.Equal("PAG|1500.50", Host.Stored("asep", "select f.estado || '|' || c.efectivo from pr_cobro_banco.factura f join pr_cobro_banco.cobro c on c.idefact = f.idefact where c.numreling = " & receipt))
        ' A request with "S" and a receipt, and no fields, reverses that receipt. A second try is
        ' refused, and the invoice is back to pending.
        Assert.Equal("0", Host.Field(Host.XMLIn(Host.Request("934", "S", receipt)), "retorno"))
        Assert.Equal("RECIBO YA EXTORNADO", Host.Field(Host.XMLIn(Host.Request("934", "S", receipt)), "texto_error"))
        Assert.Equal("PEN", Host.Stored("asep", "select estado from pr_cobro_banco.factura where idefact = 1001"))
    End Sub

    ' A cheque of another bank needs its number and bank; a policy is written product-policy.
    <Fact>
    Public Sub ChecksThePaymentBeforeCallingTheInsurer()
        Dim cheque = Host.XMLIn(Host.Request("934", "S", "0", "NO.-CONTROL", "1001", "NOMBRE", "X", "EFECTIVO", "0", "CHEQUE-PROPIO", "0", "CHEQUES-O-BANCOS", "1500.50",
                                             "NUMERO-DE-CHEQUE", "0", "CODIGO-DE-BANCO", "999", "VALOR", "1500.50"))
        ' Money in CHEQUES-O-BANCOS with cheque number 0 is refused before the insurer is called.
        Assert.Equal("Por favor ingrese el numero de cheque y codigo de banco.", Host.Field(cheque, "texto_error"))
        Dim policy = Host.XMLIn(Host.Request("984", "", "0", "RAMO", "AUTOA100", "POLIZA", "1", "Moneda", "Q", "AVISODECOBRO", "", "VALOR", ""))
        ' The branch AUTOA100 has no hyphen, so code 984 refuses it before any lookup.
        Assert.Equal("DEBE SEPARAR POLIZA CON GUION", Host.Field(policy, "texto_error"))
    End Sub

    <Fact>
    Public Sub PaysThePendingNoticeOfAPolicy()
        ' The holder as the insurer's page writes it, in the program's encoding.
        Dim holder = Host.XMLIn(Host.Request("1984", "C", "0", "RAMO", "VIDA-v200", "POLIZA", "0", "Moneda", "US", "Tipo", "N", "NOMBRE", ""))
        ' The accented characters must come through intact.
        Assert.Equal("Ana Peña Ávila", Host.Field(holder, "NOMBRE"))
        Dim consult = Host.XMLIn(Host.Request("1984", "", "0", "RAMO", "VIDA-v200", "POLIZA", "0", "Moneda", "US", "AVISODECOBRO", "", "VALOR", ""))
        ' A consult with an empty VALIDACION finds the pending notice and its value.
        Assert.Equal("2001|250.75", Host.Field(consult, "AVISODECOBRO") & "|" & Host.Field(consult, "VALOR"))
        ' The payment writes retorno before it knows the result: the request carries the node.
        Dim paid = Host.XMLIn(Host.Request("1984", "S", "0", "RAMO", "VIDA-v200", "POLIZA", "0", "Moneda", "US", "AVISODECOBRO", "2001", "VALOR", "250.75", "retorno", "", "texto_error", ""))
        ' The payment row records cash desk 94 and cashier 9999, not the agencia 1 and cajero 1044
        ' of the request.
        Assert.Equal("ACT|94|9999", Host.Stored("asep", "select estado || '|' || codcaja || '|' || codcajero from pr_cobro_banco.cobro where numreling = " & Host.Field(paid, "SECUENCIA")))
    End Sub

    <Fact>
    Public Sub ChecksThePasskeyOfTheNoticeConsult()
        ' The result is "False" or "True" run together with the text that follows, with no
        ' separator.
        Assert.Equal("FalseInvalid passkey", Host.Invoke("WebService1.asmx", Host.ServiceNamespace, "strConsultaSegurosDaldevio", "strNoControl", "1001", "strMoneda", "Q", "strPassKey", "x"))
        ' A matching passkey gives "True" followed directly by the name, the instalment and the
        ' due date.
        Assert.StartsWith("TrueJUAN PEREZ LOPEZ DE 312/31/2026", Host.Invoke("WebService1.asmx", Host.ServiceNamespace, "strConsultaSegurosDaldevio", "strNoControl", "1001", "strMoneda", "Q", "strPassKey", "<PASSKEY>"))
    End Sub

    ''' <summary>
    ''' These are name, value pairs in an even count. The holder's data, the claim number and the
    ''' amounts go out empty for the host to fill.
    ''' </summary>
    Private Shared ReadOnly Claim As String() = {"NO-CELULAR", "55551234", "FECHA-OCURRENCIA", "15032026", "DIAGNOSTICO", "PANTALLA DAÑADA", "VALOR-RECLAMABLE", "1500.00",
        "QA10-NIT", "1234567-8", "SERIE-DE-FACTURA", "A", "NO.-FACTURA", "1001", "VALOR-FACTURA", "1120.00", "IVA--F4-AYUDA-", "S", "NOMBRES", "", "APELLIDOS", "",
        "FECHA-DE-NACIMIENTO", "", "SEXO", "", "RECLAMO", "", "TOTAL", "", "VALOR-NETO", "", "IVA-NO-CUBIERTO", "", "IVA-CUBIERTO", ""}

    ' W19: a phone policy's consult, then its claim created and settled in one step.
    <Fact>
    Public Sub ClaimsOnAPhonePolicy()
        Dim consult = Host.XMLIn(Host.Request("985", "", "0", Claim))
        Assert.Equal("JUAN CARLOS|20071985|1500.00", Host.Field(consult, "NOMBRES") & "|" & Host.Field(consult, "FECHA-DE-NACIMIENTO") & "|" & Host.Field(consult, "VALOR-RECLAMABLE"))
        ' The same claim with another phone number is refused because that number has no policy.
        Dim unknown = Host.XMLIn(Host.Request("985", "", "0", Claim.Select(Function(v) If(v = "55551234", "55550000", v)).ToArray()))
        Assert.Equal("CONSULTA NO ACEPTADA. CELULAR 55550000 NO TIENE POLIZA", Host.Field(unknown, "texto_error"))

        Dim settled = Host.XMLIn(Host.Request("985", "S", "0", Claim))
        ' The settled total is the invoice, 1120.00, split into net 1000.00 plus 120.00 of covered
        ' IVA.
        Assert.Equal("1120.00|Q 1,000.00|Q 120.00", Host.Field(settled, "TOTAL") & "|" & Host.Field(settled, "VALOR-NETO") & "|" & Host.Field(settled, "IVA-CUBIERTO"))
        Assert.Equal("true|PANTALLA DAÑADA", Host.Stored("services", "select finiquitado || '|' || diagnostico from seguro_celular.reclamo where siniestro = " & Host.Field(settled, "RECLAMO")))
        ' After the settlement the claimable amount drops by the invoice: 1500.00 − 1120.00 =
        ' 380.00.
        Assert.Equal("380.00", Host.Field(Host.XMLIn(Host.Request("985", "", "0", Claim)), "VALOR-RECLAMABLE"))
    End Sub
End Class
