' Jobs on remittances: W10 payout of a remittance of the network (979: consult, pay, reverse) through
' wsRm, the payment client and the bank's remittance database, and W11 the single-customer register (980).
Public Class RemittanceJobTests

    ''' <summary>
    ''' Builds a 979 payout request: fixed header pairs first, then the caller's pairs, then every
    ''' remaining answer field as an empty pair.
    ''' </summary>
    Private Shared Function Payout(ByVal validacion As String, ByVal secuencia As String, ByVal remittance As String, ByVal ParamArray fields() As String) As String
        ' CLIENTE-UNICO is always 10000011, the customer that the DPI consult in
        ' RegistersASingleCustomer finds.
        Dim all As New List(Of String) From {"QN12-NUMERO-DE-REMESA", remittance, "TIPO-DE-DOCUMENTO-O-NUMERO-DE-REGISTRO", "", "CLIENTE-UNICO", "10000011",
                                             "DOCUMENTO", "", "FECHA", "0"}
        all.AddRange(fields)
        For Each name As String In {"MUNICIPALIDAD", "SEXO", "PAGADA-A", "DIRECCION-Y-TELEFONO-DEL-BENEFICIARIO", "PARENTESCO-RELACION-CLIENTE", "CEDULA", "TASA",
                                    "REMITENTE", "BENEFICIARIO", "PROCEDENCIA", "MONEDA", "AGENCIA-ORIGEN", "SORTEO", "VALOR-DOLARES-REMESA", "IDEXTERNO",
                                    "VALORQ", "VALORD", "RECIBO", "MENSAJE1", "MENSAJE2", "MENSAJE3", "MENSAJE4", "MENSAJE5", "MENSAJE6"}
            ' Contains scans values as well as names, so a field the caller already sent is not
            ' added twice.
            If Not all.Contains(name) Then all.AddRange({name, ""})
        Next
        Return Host.Request("979", validacion, secuencia, all.ToArray())
    End Function

    <Fact>
    Public Sub PaysOutARemittanceOfTheNetwork()
        ' An empty flag with sequence 0 only consults.
        Dim consult = Host.XMLIn(Payout("", "0", "5000000001"))
        Assert.Equal("CARLOS ENRIQUE LOPEZ GARCIA|900.0000", Host.Field(consult, "BENEFICIARIO") & "|" & Host.Field(consult, "VALORQ"))
        Assert.Equal("ERROR, REMESA NO EXISTE", Host.Field(Host.XMLIn(Payout("", "0", "5999999999")), "texto_error"))

        ' The consult's IDEXTERNO is the local remittance id. The payment answers it as SECUENCIA,
        ' and the reversal passes it back as the sequence.
        Dim local As String = Host.Field(consult, "IDEXTERNO")
        ' VALORQ repeats the consulted 900.0000.
        Dim payment As String() = {"IDEXTERNO", local, "MONEDA", "2", "VALORQ", "900.0000", "VALORD", "0", "CEDULA", "1234567890101", "PAGADA-A", "CARLOS ENRIQUE LOPEZ GARCIA",
                                   "RECIBO", "123456", "MUNICIPALIDAD", "GUATEMALA", "SEXO", "1", "PARENTESCO-RELACION-CLIENTE", "HIJO"}
        Dim paid = Host.XMLIn(Payout("S", "0", "5000000001", payment))
        Assert.Equal(local, Host.Field(paid, "SECUENCIA"))
        ' After payment, the local row in rm_remitances holds R and the network row in
        ' remesas_red.remesa holds P.
        Assert.Equal("R|P", Host.Stored("remesas", "select r.status || '|' || n.status from rm_remitances r, remesas_red.remesa n where r.remitid = '" & local & "' and n.tx_identifier = '5000000001'"))
        ' A consult after the payment is refused as already paid.
        Assert.Equal("La remesa 5000000001 ya fue pagada", Host.Field(Host.XMLIn(Payout("", "0", "5000000001")), "texto_error"))

        ' Flag S with the local id as the sequence reverses the payout.
        Assert.Equal("0", Host.Field(Host.XMLIn(Payout("S", local, "5000000001", payment)), "retorno"))
        ' The reversal leaves both rows in place, now holding A and D.
        Assert.Equal("A|D", Host.Stored("remesas", "select r.status || '|' || n.status from rm_remitances r, remesas_red.remesa n where r.remitid = '" & local & "' and n.tx_identifier = '5000000001'"))
    End Sub

    ''' <summary>
    ''' Builds a 980 customer request, always with sequence 0 and document type A*DPI; only the DPI,
    ''' birth date and extra pairs vary.
    ''' </summary>
    Private Shared Function Customer(ByVal validacion As String, ByVal dpi As String, ByVal born As String, ByVal ParamArray fields() As String) As String
        Dim all As New List(Of String) From {"CLIENTE-UNICO", "0", "TIPO-DE-DOCUMENTO-O-NUMERO-DE-REGISTRO", "A*DPI", "NUMERO-DE-DOCUMENTO", "0",
                                             "FECHA-DE-NACIMIENTO", born, "DOCUMENTO-PERSONAL-DE-IDENTIFICACION", dpi, "PASAPORTE", ""}
        all.AddRange(fields)
        For Each name As String In {"PRIMER-NOMBRE", "SEGUNDO-NOMBRE", "PRIMER-APELLIDO", "SEGUNDO-APELLIDO", "APELLIDO-DE-CASADA", "NACIONALIDAD", "DIRECCION",
                                    "QN08-NO.-DE-TELEFONO", "MUNICIPIOS"}
            ' As in Payout, only the names still missing are padded with empty values.
            If Not all.Contains(name) Then all.AddRange({name, ""})
        Next
        Return Host.Request("980", validacion, "0", all.ToArray())
    End Function

    ' W11: a client found by DPI, a new one registered (its code with the check digit), and a DPI whose check digit fails.
    <Fact>
    Public Sub RegistersASingleCustomer()
        ' A consult by a known DPI returns the existing code 10000011.
        Dim found = Host.XMLIn(Customer("", "1234567890101", "15051985"))
        Assert.Equal("10000011|CARLOS", Host.Field(found, "CLIENTE-UNICO") & "|" & Host.Field(found, "PRIMER-NOMBRE"))

        Dim person As String() = {"PRIMER-NOMBRE", "ANA", "SEGUNDO-NOMBRE", "MARIA", "PRIMER-APELLIDO", "PEREZ", "SEGUNDO-APELLIDO", "RUIZ", "NACIONALIDAD", "GUATEMALTECA",
                                  "DIRECCION", "3 CALLE 4-5 ZONA 2", "QN08-NO.-DE-TELEFONO", "55512345", "MUNICIPIOS", "0108"}
        ' Flag S with an unregistered DPI registers a new customer, whose names are then stored in
        ' remesas_ext.
        Dim registered = Host.XMLIn(Customer("S", "2748221130108", "01011990", person))
        Assert.Equal("10000021", Host.Field(registered, "CLIENTE-UNICO"))
        Assert.Equal("ANA|PEREZ", Host.Stored("remesas_ext", "select nombre1 || '|' || apellido1 from rm_cliente_unico where codigo = '10000021'"))
        ' This DPI differs from the registered one only in its ninth digit, which makes the check
        ' fail; the expected message keeps its trailing space.
        Assert.Equal("Numero de CUI invalido ", Host.Field(Host.XMLIn(Customer("S", "2748221120108", "01011990", person)), "texto_error"))
    End Sub
End Class
