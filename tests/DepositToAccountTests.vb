Imports System.Xml

' Job P2: part 007's wsDepositoCuenta on the host (/DepCtaRM), with the remitter, the accounts and
' the limits of stubs/db/cob_remesas.sql and bd_wu.sql, and the mail server stand-in.
Public Class DepositToAccountTests

    ' A request of remitter 101 for a deposit of USD 100.00 (Q770.00) to account 1010077889; the
    ' reply's root.
    Private Shared Function Deposit(ByVal remittance As String, ByVal currency As String, Optional ByVal tail As String = "<message></message>") As XmlNode
        ' Only the remittance id, the origin currency and what follows the client node change
        ' between calls. The default tail sends an empty message node, and a tail of "" leaves
        ' that node out. The amounts agree with the rate: 100.00 × 7.70 = 770.00. identification
        ' and response-code go out empty for the host to fill.
        Dim request As String = "<Transaction code=""002"" typemessage=""IN""><authenticate><user>remesadorus</user><pass>Rm#2026us</pass></authenticate>" &
            "<payer><channel>WEB</channel><cashier>CAJA01</cashier><subsidiary>MIAMI</subsidiary><agentid>101</agentid><origincountry>USA</origincountry>" &
            "<idremittance>" & remittance & "</idremittance><origin-city>MIAMI</origin-city><origin-state>FL</origin-state><origin-currency>" & currency & "</origin-currency>" &
            "<sen-f-name>CARLOS</sen-f-name><sen-s-name>JOSE</sen-s-name><sen-f-lastname>PEREZ</sen-f-lastname><sen-s-lastname>LOPEZ</sen-s-lastname><sen-married-name></sen-married-name></payer>" &
            "<client><account-number>1010077889</account-number><amount-to-pay>770.00</amount-to-pay><amount-origin>100.00</amount-origin><exchange-rate>7.70</exchange-rate>" &
            "<identification></identification><account-name>LUCIA FERNANDA GIRON</account-name><account-type>MONETARIA</account-type>" &
            "<ben-city-dest>GUATEMALA</ben-city-dest><ben-state-dest>GUATEMALA</ben-state-dest></client><response-code></response-code>" & tail & "</Transaction>"
        Dim reply As New XmlDocument()
        ' Invoke returns the text of wm_Pago_CuentaResult, which is itself an XML document, so it
        ' is parsed a second time. Returning the root lets callers index its children by name.
        reply.LoadXml(Invoke("DepCtaRM/wsDepositoCuenta.asmx", "http://tempuri.org/", "wm_Pago_Cuenta", "xmlIn", request))
        Return reply.DocumentElement
    End Function

    Private Shared Function NewRemittance() As String
        ' Fifteen clock digits, down to the millisecond, give each run its own remittance id. The
        ' database checks below filter on that id, so they do not count rows left by earlier runs.
        Return "US-" & Now.ToString("yyMMddHHmmssfff")
    End Function

    <Fact>
    Public Sub P2_DepositsAUsRemittanceIntoTheAccount()
        Dim remittance As String = NewRemittance()
        Dim reply As XmlNode = Deposit(remittance, "USD")
        Assert.Equal("0", reply("response-code").InnerText)
        ' The identification was sent empty, and the reply carries it filled in for the account
        ' deposited into.
        Assert.Equal("3012456780108", reply("client")("identification").InnerText)
        ' The stored amount is the quetzal amount to pay, 770, not the 100 in dollars.
        Assert.Equal(770D, CDec(Stored("cob_remesas", "select monto from rm_deposito_cuenta where id_remesa = '" & remittance & "'")))
        ' The request is logged, and its reply stored on the same log row.
        Assert.Equal(1, CInt(Stored("cob_remesas", "select count(*) from rm_bitacora_cws where id_remesa = '" & remittance & "' and xml_sal like '%<response-code>0</response-code>%'")))
    End Sub

    <Fact>
    Public Sub P2_OriginCurrencyMustBeDollars()
        Dim remittance As String = NewRemittance()
        Assert.Equal("22", Deposit(remittance, "MXN")("response-code").InnerText)
        ' A refused currency must leave no deposit row behind.
        Assert.Equal(0, CInt(Stored("cob_remesas", "select count(*) from rm_deposito_cuenta where id_remesa = '" & remittance & "'")))
    End Sub

    <Fact>
    Public Sub P2_AMissingNodeAnswers999AndMailsSupport()
        Dim mail As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../run/mail")
        ' A missing mail folder counts as zero files before the call.
        Dim before As Integer = If(Directory.Exists(mail), Directory.GetFiles(mail).Length, 0)
        Assert.Equal("999", Deposit(NewRemittance(), "USD", "")("response-code").InnerText)
        ' The mail read is the last file in name order. The count check after it requires that
        ' exactly one file was added.
        Dim sent As String = Directory.GetFiles(mail).OrderBy(Function(f) f).Last()
        Assert.Equal(before + 1, Directory.GetFiles(mail).Length)
        Assert.Contains("Subject: Error - Deposito a Cuenta Remesas Multimarca", File.ReadAllText(sent))
    End Sub
End Class
