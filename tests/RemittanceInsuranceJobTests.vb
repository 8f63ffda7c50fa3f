' Job W17: the life and emigrant insurance sold with a remittance (931), its certificate (933) and
' the payer data of Western Union remittances (953), on the remittances database.
Public Class RemittanceInsuranceJobTests

    ''' <summary>
    ''' Builds a 953 payer-data request. Only the flag, sequence, remittance, sender, beneficiary
    ''' first name and first address line vary. The fixed values are the ones later checks rely on:
    ''' APELLIDO MENDEZ, FECHA 5031990, BARRIO EL CENTRO and ANTIGUA GUATEMALA.
    ''' </summary>
    Private Shared Function PayerData(ByVal validacion As String, ByVal secuencia As String, ByVal remittance As String, ByVal sender As String, ByVal name As String, ByVal address As String) As String
        Return Host.Request("953", validacion, secuencia, "NUMERO-REMESA", remittance, "NOMBRE-EX", sender, "TELEFONO-EX", "(213) 555-0100", "DIRECCION1-EX", "455 W 3RD ST",
                            "DIRECCION2-EX", "LOS ANGELES CA", "NOMBRE", name, "APELLIDO", "MENDEZ", "FECHA", "5031990", "TELEFONO-BENEFICARIO", "55512345",
                            "DIRECCION-BENEFICIARIO-1", address, "DIRECCION-BENEFICIARIO-2", "BARRIO EL CENTRO", "CEDULA", "2345678901201",
                            "MUNICIPIO", "ANTIGUA GUATEMALA", "DEPARTAMENTO", "SACATEPEQUEZ")
    End Function

    ''' <summary>
    ''' Builds a 933 certificate request with TOTAL 20 and a chosen cash amount, so any cash other
    ''' than 20 exercises the total check.
    ''' </summary>
    Private Shared Function Certificate(ByVal validacion As String, ByVal secuencia As String, ByVal remittance As String, ByVal agent As String, ByVal cash As String) As String
        Dim fields As New List(Of String) From {"NO.-CERTIFICADO", remittance, "QN02-AGENTE", agent, "CODIGO-EMPLEADO", "E100", "PLAN-DE-CERTIFICADOS", "2",
                                                "QN02-TIPO-PAGO", "1", "TOTAL", "20", "EFECTIVO", cash}
        ' Every other field is sent as "X", so a field that comes back different was filled by the
        ' host.
        For Each name As String In {"NOMBRE-EMPLEADO", "BENEFICIARIO", "PARENTESCO", "NIT", "DIRECCION-1", "DIRECCION-2", "NOMBRE-ASEGURADO", "CEDULA",
                                    "NOMBRE-ASEGURADO-EXEQUIAS", "DIRECCION-BENEFICIARIO-1", "DIRECCION-BENEFICIARIO-2", "MES", "MUNICIPALIDAD", "DEPARTAMENTO",
                                    "ANUAL", "SEMESTRAL", "TRIMESTRAL", "MENSUAL", "QN08-NO.-DE-TELEFONO", "FECHA", "TELEFONO-BENEFICARIO"}
            fields.AddRange({name, "X"})
        Next
        ' Host.Request takes the code, the validation flag and the sequence, then name/value pairs
        ' in order, which is why fields alternates names and values.
        Return Host.Request("933", validacion, secuencia, fields.ToArray())
    End Function

    ' The payer data of a Western Union remittance make its certificate; it can't be reversed while
    ' the insurance stands.
    <Fact>
    Public Sub CertifiesTheInsuranceOfAWesternUnionRemittance()
        ' The first recording answers 0. Sending the same remittance again is refused as already
        ' paid, which proves the first call left a record.
        Assert.Equal("0", Host.Field(Host.XMLIn(PayerData("S", "0", "8800123456", "ROBERTO MENDEZ", "SOFIA", "4 CALLE 5-20 ZONA 1")), "retorno"))
        Assert.Equal("REMESA YA PAGADA", Host.Field(Host.XMLIn(PayerData("S", "0", "8800123456", "ROBERTO MENDEZ", "SOFIA", "4 CALLE 5-20 ZONA 1")), "texto_error"))

        ' An empty flag only consults, so the answer is filled from the payer record stored above.
        Dim insured = Host.XMLIn(Certificate("", "0", "8800123456", "99", "20"))
        ' The insured name is NOMBRE and APELLIDO joined by a space.
        Assert.Equal("SOFIA MENDEZ", Host.Field(insured, "NOMBRE-ASEGURADO"))
        Assert.Equal("03/05/1990", Host.Field(insured, "FECHA"))
        ' Worked example: the two beneficiary address lines joined by a space make 36 characters;
        ' ", " and the municipality follow, and the result is cut at 40, leaving only "AN" of
        ' ANTIGUA GUATEMALA.
        Assert.Equal("4 CALLE 5-20 ZONA 1 BARRIO EL CENTRO, AN", Host.Field(insured, "DIRECCION-1"))
        ' The employee name comes from employee E100 and replaces the "X" sent.
        Assert.Equal("JUAN CARLOS PENA GÓMEZ", Host.Field(insured, "NOMBRE-EMPLEADO"))

        ' Cash 15 against TOTAL 20 is refused; the payment below sends 20.
        Assert.Equal("TOTAL NO CUADRA", Host.Field(Host.XMLIn(Certificate("S", "0", "8800123456", "99", "15")), "texto_error"))
        Dim paid = Host.XMLIn(Certificate("S", "0", "8800123456", "99", "20"))
        ' The payment answers the remittance number as its sequence, and the reversal further down
        ' passes that number back.
        Assert.Equal("8800123456", Host.Field(paid, "SECUENCIA"))
        Assert.Equal("X", Host.Field(paid, "MENSUAL"))
        ' The payment row, joined on remitid to its certificate, holds estado A, pmtid 2 and the
        ' employee code E100 that was sent.
        Assert.Equal("A|2|E100", Host.Stored("remesas", "select p.estado || '|' || c.pmtid || '|' || c.empleado from rm_cert_pago p join rm_certificado c on c.remitid = p.remitid where p.remitid = '8800123456'"))

        ' While the insurance stands, reversing the payer data (sequence 1) is refused, so the
        ' certificate must be reversed first.
        Assert.Equal("EXTORNAR PRIMERO SEGURO DE VIDA Y EMIGRANTE", Host.Field(Host.XMLIn(PayerData("S", "1", "8800123456", "ROBERTO MENDEZ", "SOFIA", "4 CALLE 5-20 ZONA 1")), "texto_error"))
        ' Passing the remittance number as the sequence reverses the certificate payment.
        Assert.Equal("0", Host.Field(Host.XMLIn(Certificate("S", "8800123456", "8800123456", "99", "20")), "retorno"))
        Assert.Equal("0", Host.Field(Host.XMLIn(PayerData("S", "1", "8800123456", "ROBERTO MENDEZ", "SOFIA", "4 CALLE 5-20 ZONA 1")), "retorno"))
        ' After both reversals the payer row stays in the table with estado E.
        Assert.Equal("E", Host.Stored("remesas", "select estado from rm_rem_wu where numero_remesa = '8800123456'"))
    End Sub

    ' A blank screen passes without a record; a half-filled one is refused.
    <Fact>
    Public Sub ChecksThePayerDataBeforeRecordingThem()
        ' Every field is blank except TELEFONO-BENEFICARIO "0". The host answers sequence 1 and
        ' stores nothing.
        Dim blank = Host.XMLIn(Host.Request("953", "S", "0", "NUMERO-REMESA", "8800000001", "NOMBRE-EX", "", "TELEFONO-EX", "", "DIRECCION1-EX", "", "DIRECCION2-EX", "",
                                            "NOMBRE", "", "APELLIDO", "", "FECHA", "", "TELEFONO-BENEFICARIO", "0", "DIRECCION-BENEFICIARIO-1", "",
                                            "DIRECCION-BENEFICIARIO-2", "", "CEDULA", "", "MUNICIPIO", "", "DEPARTAMENTO", ""))
        Assert.Equal("1", Host.Field(blank, "SECUENCIA"))
        Assert.Equal(0L, Host.Stored("remesas", "select count(*) from rm_rem_wu where numero_remesa = '8800000001'"))
        ' Only the beneficiary first name is missing, and that alone triggers the refusal.
        Dim half = Host.XMLIn(PayerData("S", "0", "8800000002", "ROBERTO MENDEZ", "", "4 CALLE 5-20 ZONA 1"))
        Assert.Equal("Datos incompletos para generar certificado de remesa", Host.Field(half, "texto_error"))
        ' A beneficiary under 18, of a remittance paid at any branch of the agro network (agent 1).
        Assert.Equal("EDAD DEL BENEFICIARIO MENOR A 18 AÑOS", Host.Field(Host.XMLIn(Certificate("", "0", "7002", "1", "20")), "texto_error"))
    End Sub

    ''' <summary>
    ''' Tests branch remittance insurance (931) with agent 5, plan 1 and TOTAL 60: a consult fills
    ''' in the names, an unknown employee is refused, a payment is made once, then reversed.
    ''' </summary>
    <Fact>
    Public Sub SellsAndReversesTheInsuranceOfABranchRemittance()
        Dim consult = Host.XMLIn(Host.Request("931", "", "0", "NO.-CERTIFICADO", "7001", "QN02-AGENTE", "5", "CODIGO-EMPLEADO", "E200", "NOMBRE-EMPLEADO", "",
                                              "BENEFICIARIO", "", "PLAN-DE-CERTIFICADOS", "1", "QN02-TIPO-PAGO", "1", "TOTAL", "60"))
        ' Both names come back filled, although the request sent them empty.
        Assert.Equal("PEDRO ALVARADO", Host.Field(consult, "BENEFICIARIO"))
        Assert.Equal("LUISA FERNANDA MORALES", Host.Field(consult, "NOMBRE-EMPLEADO"))
        Dim unknown = Host.XMLIn(Host.Request("931", "", "0", "NO.-CERTIFICADO", "7001", "QN02-AGENTE", "5", "CODIGO-EMPLEADO", "E999", "NOMBRE-EMPLEADO", "",
                                              "BENEFICIARIO", "", "PLAN-DE-CERTIFICADOS", "1", "QN02-TIPO-PAGO", "1", "TOTAL", "60"))
        Assert.Equal("EMPLEADO NO EXISTE", Host.Field(unknown, "texto_error"))

        ' pay differs from the consult only in the "S" flag and takes the sequence: "0" pays, and
        ' a returned sequence reverses.
        Dim pay As Func(Of String, String) = Function(secuencia) Host.Request("931", "S", secuencia, "NO.-CERTIFICADO", "7001", "QN02-AGENTE", "5", "CODIGO-EMPLEADO", "E200",
                                                                          "NOMBRE-EMPLEADO", "", "BENEFICIARIO", "", "PLAN-DE-CERTIFICADOS", "1", "QN02-TIPO-PAGO", "1", "TOTAL", "60")
        ' The first payment answers sequence 1234.
        Assert.Equal("1234", Host.Field(Host.XMLIn(pay("0")), "SECUENCIA"))
        ' A second payment with sequence 0 is refused, so only one payment per certificate is
        ' accepted.
        Assert.Equal("SEGURO YA PAGADO", Host.Field(Host.XMLIn(pay("0")), "texto_error"))
        Assert.Equal("0", Host.Field(Host.XMLIn(pay("1234")), "retorno"))
        ' The reversal keeps the payment row, with estado R and the value 60.00.
        Assert.Equal("R|60.00", Host.Stored("remesas", "select estado || '|' || valor from rm_cert_pago where remitid = '7001'"))
    End Sub
End Class
