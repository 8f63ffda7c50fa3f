' Jobs that go to a counterparty's web service (stand-ins in stubs/services), through XMLIn on the
' running host.
Public Class ServiceJobTests

    Private Shared Function FromAgency(ByVal request As String, ByVal agencia As String) As String
        ' Host.Request writes agencia="1", and this swaps in another agency. If that text is
        ' absent, Replace returns the request unchanged.
        Return request.Replace("agencia=""1""", "agencia=""" & agencia & """")
    End Function

    ' W01: the card codes of agency 16 (tellers in ESB_Cajero_TC) go to the ESB bus and its answer
    ' comes back; the same code from another agency is handled locally.
    <Fact>
    Public Sub HandsTheConfiguredAgencyOverToTheEsb()
        ' The same request text is sent twice: once as agency 16 and once as written.
        Dim consult As String = Host.Request("815", "", "0", "QN16-NO.-DE-RECIBO-TARJETA", "4111222233334444", "NOMBRE", "")
        Dim viaEsb = Host.XMLIn(FromAgency(consult, "16"))
        Assert.Equal("0", Host.Field(viaEsb, "retorno"))
        Assert.Equal("MIRIAM LETICIA OCHOA", Host.Field(viaEsb, "NOMBRE"))
        Assert.Equal("3250.75", Host.Field(viaEsb, "QN11-SALDO-ANTERIOR"))
        Dim local = Host.XMLIn(consult)
        Assert.NotEqual("MIRIAM LETICIA OCHOA", Host.Field(local, "NOMBRE"))
        ' ChildNodes(1) is the second top-level node of the answer. The local path adds no
        ' QN11-SALDO-ANTERIOR element, so the lookup gives Nothing.
        Assert.Null(local.ChildNodes(1)("QN11-SALDO-ANTERIOR"))
    End Sub

    ' W02: a code listed in ExisteESB goes to the broker as its XML/Tran####.txt message.
    <Fact>
    Public Sub RunsAGenericEsbTransactionFromItsTemplate()
        ' A known account answers with its name and balance.
        Dim known = Host.XMLIn(Host.Request("4001", "", "0", "QN10-NO.-DE-CUENTA", "3010045678", "NOMBRE", "", "SALDO", ""))
        Assert.Equal("0", Host.Field(known, "retorno"))
        Assert.Equal("JORGE ALBERTO RAMIREZ CASTILLO", Host.Field(known, "NOMBRE"))
        Assert.Equal("15420.30", Host.Field(known, "SALDO"))
        Dim unknown = Host.XMLIn(Host.Request("4001", "", "0", "QN10-NO.-DE-CUENTA", "999", "NOMBRE", "", "SALDO", ""))
        ' The broker's refusal comes back after the prefix "Transacción no operada por: ".
        Assert.Equal("Transacción no operada por: CUENTA NO EXISTE", Host.Field(unknown, "texto_error"))
    End Sub

    ' W06: single-insurance policy holder (924).
    <Fact>
    Public Sub NamesAPolicyHolder()
        ' The positions matter: policy(7) is the value of QA10-POLIZA, which is changed below.
        Dim policy As String() = {"QN03-RAMO", "1", "QN02-SUBRAMO", "2", "QN03-OFICINA", "5", "QA10-POLIZA", "123", "QN02-MODULO", "1", "NOMBRE", ""}
        Dim known = Host.XMLIn(Host.Request("924", "", "0", policy))
        Assert.Equal("RODRIGO ANTONIO FUENTES", Host.Field(known, "NOMBRE"))
        policy(7) = "124"
        Dim unknown = Host.XMLIn(Host.Request("924", "", "0", policy))
        Assert.Equal("No existe la poliza", Host.Field(unknown, "texto_error"))
        ' Worked example: each part is padded to its field width. Ramo 1 becomes 001, subramo 2
        ' becomes 02, oficina 5 becomes 005, policy 124 becomes 0000000124 and module 1 becomes
        ' 01, giving 00102005000000012401.
        Assert.Equal("No existe la poliza 00102005000000012401", Host.Field(unknown, "Dialogo"))
    End Sub

    ' W15: Tigo postpaid consult, pay and reverse (805; 826 for corporate lines, whose numbers start with 1).
    <Fact>
    Public Sub ConsultsPaysAndReversesATigoBill()
        Dim consult = Host.XMLIn(Host.Request("805", "", "0", "QN08-NO.-DE-TELEFONO", "55123456", "CAUSA", "103", "NOMBRE", "", "QN10-VALOR", ""))
        Assert.Equal("COMERCIAL LA ESPERANZA", Host.Field(consult, "NOMBRE"))
        Dim paid = Host.XMLIn(Host.Request("805", "S", "0", "QN08-NO.-DE-TELEFONO", "55123456", "CAUSA", "103", "NOMBRE", "", "QN10-VALOR", "100.00"))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        ' SECUENCIA is the id of the pago row in the tigo schema, reused as the reversal sequence
        ' and in the query below.
        Dim payment As String = Host.Field(paid, "SECUENCIA")
        ' Paying 100.00 leaves 312.50.
        Assert.Equal(312.5D, CDec(Host.Stored("tigo", "select saldo from cuenta where clave = '55123456'")))
        Dim reversed = Host.XMLIn(Host.Request("805", "S", payment, "QN08-NO.-DE-TELEFONO", "55123456", "CAUSA", "103", "NOMBRE", "", "QN10-VALOR", "100.00"))
        Assert.Equal("0", Host.Field(reversed, "retorno"))
        ' The reversal keeps the pago row, marked R, and the balance is again 412.50, which is
        ' 312.50 plus the 100 paid.
        Assert.Equal("R|412.50", Host.Stored("tigo", "select estado || '|' || (select saldo from cuenta where clave = '55123456') from pago where id = " & CInt(payment)))

        ' A number starting with 1 is a corporate line and is consulted through 826.
        Dim corporate = Host.XMLIn(Host.Request("826", "", "0", "QN08-NO.-DE-TELEFONO", "12345678", "NOMBRE", "", "QN10-VALOR", ""))
        Assert.StartsWith("Servicio: 12345678", Host.Field(corporate, "Dialogo"))
        ' The same corporate number sent to 805 is refused.
        Dim rejected = Host.XMLIn(Host.Request("805", "", "0", "QN08-NO.-DE-TELEFONO", "12345678", "CAUSA", "103", "NOMBRE", ""))
        Assert.Equal("NUMERO NO VALIDO PARA ESTA TRANSACCION", Host.Field(rejected, "texto_error"))
    End Sub

    ' W23: supply-market credit line consult and pay (107, 1107): a payment goes to arrears, interest, then capital.
    <Fact>
    Public Sub ConsultsAndPaysACreditLine()
        ' The answer fields are sent empty, after the account pair of each consult.
        Dim nodes As String() = {"MONEDA", "", "NOMBRE", "", "SALDO", "", "INTERESES", "", "MORA", "", "OTROS", ""}
        Dim consult = Host.XMLIn(Host.Request("107", "", "0", {"QN10-NO.-DE-CUENTA", "70501"}.Concat(nodes).ToArray()))
        Assert.Equal("ABARROTERIA SAN JOSE", Host.Field(consult, "NOMBRE"))
        Assert.Equal("450.00", Host.Field(consult, "INTERESES"))
        ' 600 in cash, with capital and interest left for the host to fill.
        Dim paid = Host.XMLIn(Host.Request("107", "S", "0", "QN10-NO.-DE-CUENTA", "70501", "EFECTIVO", "600", "CHEQUE-PROPIO", "0", "CHEQUES-O-BANCOS", "0",
                                           "MONEDA", "0", "QN10-CAPITAL", "", "INTERESES", ""))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        ' Of the 600 paid, 100 reaches capital once arrears, the 450 of interest and other charges
        ' are covered, so those other charges took 50.
        Assert.Equal(100D, CDec(Host.Field(paid, "QN10-CAPITAL")))
        ' The stored account is padded to ten digits, 70501 becoming 0000070501; the error text
        ' below shows the same padding.
        Assert.Equal(24900D, CDec(Host.Stored("abastos", "select saldo from linea_credito where cuenta = '0000070501'")))
        Dim unknown = Host.XMLIn(Host.Request("1107", "", "0", {"QN10-NO.-DE-CUENTA", "99999"}.Concat(nodes).ToArray()))
        Assert.Equal("LINEA DE CREDITO 0000099999 NO EXISTE", Host.Field(unknown, "texto_error"))
    End Sub

    ' W28: third-party payment (937-939); the two card holder numbers must agree.
    <Fact>
    Public Sub PaysAThirdPartyWhenTheCarnetsAgree()
        ' The consult (937) with matching carnets returns the holder.
        Dim consult = Host.XMLIn(Host.Request("937", "", "0", "CARNET", "CN-1001", "CARNET2", "CN-1001"))
        Assert.Equal("ESTUARDO PINEDA", Host.Field(consult, "NOMBRE"))
        Dim paid = Host.XMLIn(Host.Request("938", "S", "0", "CARNET", "CN-1001", "CARNET2", "CN-1001", "QN10-VALOR", "250.00"))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        ' The 250.00 payment through 938 leaves the account at 1250.
        Assert.Equal(1250D, CDec(Host.Stored("pagotercero", "select saldo from cuenta where clave = 'CN-1001'")))
        Dim mismatch = Host.XMLIn(Host.Request("939", "", "7", "CARNET", "CN-1001", "CARNET2", "CN-1002"))
        ' The expected message keeps its CR LF line break.
        Assert.Equal("CARNET NO COINCIDE." & vbCrLf & "Favor verifique.", Host.Field(mismatch, "texto_error"))
    End Sub

    ' W29: tax payment instruction by card (635-638, 642, 16xx).
    <Fact>
    Public Sub ConsultsAndPaysATaxInstruction()
        ' 635 consults the instruction and 1636 pays it; 642 is another consult code.
        Dim consult = Host.XMLIn(Host.Request("635", "", "0", "NUMERO-INSTRUCCION", "SFN-2026-0001"))
        Assert.Equal("DISTRIBUIDORA EL PORVENIR", Host.Field(consult, "NOMBRE"))
        Dim paid = Host.XMLIn(Host.Request("1636", "S", "0", "NUMERO-INSTRUCCION", "SFN-2026-0001", "QN10-VALOR", "8450.00"))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        ' The pago row keeps the code used, 1636, and after paying 8450.00 the instruction balance
        ' is 0.00.
        Assert.Equal("1636|0.00", Host.Stored("sfn", "select codigo || '|' || (select saldo from cuenta where clave = 'SFN-2026-0001') from pago where id = " & CInt(Host.Field(paid, "SECUENCIA"))))
        Dim unknown = Host.XMLIn(Host.Request("642", "", "0", "NUMERO-INSTRUCCION", "SFN-0"))
        Assert.Equal("INSTRUCCION SFN-0 NO EXISTE", Host.Field(unknown, "texto_error"))
    End Sub

    ' W32: WU rate calculator (971, 975).
    <Fact>
    Public Sub CalculatesWhatARemittanceCosts()
        ' For 200 sent to MX, the 971 quote gives a commission of 8.00, a total of 208.00 and
        ' 3450.00 to be received.
        Dim mexico = Host.XMLIn(Host.Request("971", "", "0", "PAIS", "MX", "QN10-VALOR", "200"))
        Assert.Equal("8.00", Host.Field(mexico, "COMISION"))
        Assert.Equal("208.00", Host.Field(mexico, "TOTAL"))
        Assert.Equal("3450.00", Host.Field(mexico, "MONTO-A-RECIBIR"))
        ' 975 refuses a country code it does not offer.
        Dim nowhere = Host.XMLIn(Host.Request("975", "", "0", "PAIS", "ZZ", "QN10-VALOR", "200"))
        Assert.Equal("PAIS ZZ NO DISPONIBLE", Host.Field(nowhere, "texto_error"))
    End Sub
End Class

' Jobs W40-W49: billers consulted, paid and reversed with a jTeller document (stubs/services/Billers.vb).
Public Class BillerJobTests

    ' Code, the node that names the account, the known account, its schema and its balance.
    Public Shared ReadOnly Property Billers As IEnumerable(Of Object())
        Get
            ' Each row holds a code, the node carrying the key, a known key, the schema whose
            ' cuenta table holds it, and its starting balance. The theory runs once per row.
            Return {
                New Object() {"329", "CODIGO-CLIENTE", "SYV-310", "syvodex", 730D},
                New Object() {"345", "NO.-FORMULARIO", "F-2026-4410", "lorletix", 6120D},
                New Object() {"183", "NIS", "2045517", "ualdezo", 238.4D},
                New Object() {"359", "CODIGO", "CLX-88", "calladex", 199.99D},
                New Object() {"888", "QN16-NO.-DE-RECIBO-TARJETA", "5412750012345678", "procesatran", 1540D},
                New Object() {"825", "QN10-NO.-DE-CUENTA", "7700123", "qualalia", 3300D},
                New Object() {"379", "NO.-POLIZA", "DS-900", "delegacion", 850D}}
        End Get
    End Property

    <Theory, MemberData(NameOf(Billers))>
    Public Sub ConsultsPaysAndReversesABill(ByVal code As String, ByVal keyNode As String, ByVal key As String, ByVal schema As String, ByVal balance As Decimal)
        ' This is a function, so each call reads the balance as it stands: after the payment and
        ' again after the reversal.
        Dim balanceNow = Function() CDec(Host.Stored(schema, "select saldo from cuenta where clave = '" & key & "'"))
        Dim consult = Host.XMLIn(Host.Request(code, "", "0", keyNode, key))
        Assert.Equal("0", Host.Field(consult, "retorno"))
        ' The consult sends only the key pair, and QN10-VALOR comes back equal to the stored
        ' balance.
        Assert.Equal(balance, CDec(Host.Field(consult, "QN10-VALOR")))
        Dim paid = Host.XMLIn(Host.Request(code, "S", "0", keyNode, key, "QN10-VALOR", "40.00"))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        ' Paying 40.00 lowers the stored balance by exactly 40.
        Assert.Equal(balance - 40D, balanceNow())
        ' Passing the payment's SECUENCIA as the sequence turns the same request into its
        ' reversal.
        Dim reversed = Host.XMLIn(Host.Request(code, "S", Host.Field(paid, "SECUENCIA"), keyNode, key, "QN10-VALOR", "40.00"))
        Assert.Equal("0", Host.Field(reversed, "retorno"))
        Assert.Equal(balance, balanceNow())
        ' An unknown key answers retorno 1 with a message ending in that key.
        Dim unknown = Host.XMLIn(Host.Request(code, "", "0", keyNode, "NADA-1"))
        Assert.Equal("1", Host.Field(unknown, "retorno"))
        Assert.EndsWith(" NADA-1 NO EXISTE", Host.Field(unknown, "texto_error"))
    End Sub

    ' Code 351 consults through wsCxCA (ReceivablesTests); its payment and reversal go to the delegacion service.
    <Fact>
    Public Sub PaysAndReversesThroughCode351()
        ' DS-900 is the key of the 379 row, held in the delegacion schema.
        Dim paid = Host.XMLIn(Host.Request("351", "S", "0", "NO.-POLIZA", "DS-900", "QN10-VALOR", "40.00"))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        Assert.Equal("0", Host.Field(Host.XMLIn(Host.Request("351", "S", Host.Field(paid, "SECUENCIA"), "NO.-POLIZA", "DS-900", "QN10-VALOR", "40.00")), "retorno"))
    End Sub

    ' W44 TIGO top-up (343): the consult answers nothing, the top-up adds credit.
    <Fact>
    Public Sub TopsUpATigoPrepaidLine()
        ' XMLInText returns the raw answer, which for this consult is empty.
        Assert.Equal("", Host.XMLInText(Host.Request("343", "", "0", "QN08-NO.-DE-TELEFONO", "40112233", "QN10-VALOR", "25")))
        Dim topUp = Host.XMLIn(Host.Request("343", "S", "0", "QN08-NO.-DE-TELEFONO", "40112233", "QN10-VALOR", "25"))
        Assert.Equal("0", Host.Field(topUp, "retorno"))
        ' After a top-up of 25, the prepaid balance is 30.
        Assert.Equal(30D, CDec(Host.Stored("tigo", "select saldo from prepago where telefono = '40112233'")))
        ' 55123456 is the postpaid line from the Tigo bill test, so it is refused for top-up.
        Dim notPrepaid = Host.XMLIn(Host.Request("343", "S", "0", "QN08-NO.-DE-TELEFONO", "55123456", "QN10-VALOR", "25"))
        Assert.Equal("NUMERO 55123456 NO ES PREPAGO TIGO", Host.Field(notPrepaid, "texto_error"))
    End Sub

    ' W45 WU cash: send (353, 358) and pay out (352) a money transfer.
    <Fact>
    Public Sub SendsAndPaysOutAMoneyTransfer()
        ' The 353 quote for 100 to MX gives a commission of 6.50.
        Dim quote = Host.XMLIn(Host.Request("353", "", "0", "PAIS", "MX", "QN10-VALOR", "100"))
        Assert.Equal("6.50", Host.Field(quote, "COMISION"))
        Dim sent = Host.XMLIn(Host.Request("358", "S", "0", "PAIS", "MX", "QN10-VALOR", "100", "REMITENTE", "ANA PEREZ", "BENEFICIARIO", "LUIS PEREZ"))
        ' The MTCN answered by the send is the key for the payout.
        Dim mtcn As String = Host.Field(sent, "MTCN")
        Dim toPay = Host.XMLIn(Host.Request("352", "", "0", "MTCN", mtcn))
        Assert.Equal("LUIS PEREZ", Host.Field(toPay, "BENEFICIARIO"))
        Dim paid = Host.XMLIn(Host.Request("352", "S", "0", "MTCN", mtcn))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        ' The mtcn is concatenated without quotes, so the query compares it unquoted.
        Assert.Equal("P", Host.Stored("wu", "select estado from envio where mtcn = " & mtcn))
        Dim again = Host.XMLIn(Host.Request("352", "", "0", "MTCN", mtcn))
        ' A consult after the payout is refused as already paid.
        Assert.Equal("MTCN " & mtcn & " YA FUE PAGADO", Host.Field(again, "texto_error"))
    End Sub
End Class
