' Jobs on the bank's databases through XMLIn on the running host, with the TDS stand-in and the
' seed rows of stubs/db.
Public Class DatabaseJobTests

    ' W37 card BIN check (801, SqlVISA table JTELLER801).
    <Fact>
    Public Sub AcceptsOnlyAListedCardBin()
        ' Request takes a transaction code, a flag, "0" and then name/value pairs; a listed card
        ' prefix gives retorno "0".
        Dim listed = Host.XMLIn(Host.Request("801", "", "0", "QN16-NO.-DE-RECIBO-TARJETA", "0451234000001111"))
        Assert.Equal("0", Host.Field(listed, "retorno"))
        ' A card outside the table is refused with retorno "1" and its message in texto_error.
        Dim unlisted = Host.XMLIn(Host.Request("801", "", "0", "QN16-NO.-DE-RECIBO-TARJETA", "4999990000001111"))
        Assert.Equal("1", Host.Field(unlisted, "retorno"))
        Assert.Equal("TIPO DE TARJETA NO VÁLIDA PARA ESTA TRANSACCIÓN", Host.Field(unlisted, "texto_error"))
    End Sub

    ' W33 cable subscriber balance (973, cob_remesas..cc_cablevp).
    <Fact>
    Public Sub AnswersACableSubscribersBalance()
        ' Output fields are sent as name pairs with empty values after the input pair, and are
        ' read back by name with Host.Field.
        Dim nodes As String() = {"NOMBRE--20-", "", "APELLIDO", "", "DIRECCION", "", "ZONA-DE-SERVICIO", "", "ULTIMO-MES-PAGADO", "",
                                 "CEROS1", "", "CEROS", "", "MUNICIPIO", "", "TOTAL", ""}
        Dim known = Host.XMLIn(Host.Request("973", "", "0", {"QN10-CORRELATIVO", "1001"}.Concat(nodes).ToArray()))
        Assert.Equal("0", Host.Field(known, "retorno"))
        Assert.Equal("Ana Lucia", Host.Field(known, "NOMBRE--20-"))
        Assert.Equal("185.50", Host.Field(known, "CEROS1"))
        ' NOMBRE--20- comes back as stored, while Dialogo shows the first name upper-cased, the
        ' surname as stored, and CEROS1, 185.50, as the amount.
        Assert.Equal("ANA LUCIA Perez Gomez saldo a pagar es Q.185.50", Host.Field(known, "Dialogo"))
        Dim unknown = Host.XMLIn(Host.Request("973", "", "0", {"QN10-CORRELATIVO", "4444"}.Concat(nodes).ToArray()))
        Assert.Equal("1", Host.Field(unknown, "retorno"))
        Assert.Equal("No Existe correlativo de transaccion", Host.Field(unknown, "texto_error"))
        ' Even when the correlative is not found, TOTAL still comes back formatted as "0.00".
        Assert.Equal("0.00", Host.Field(unknown, "TOTAL"))
    End Sub

    ' W07 FHA loan balance (102 in quetzales, 1102 in dollars; batch exec @w_return = sp_pagfhali ... out).
    <Fact>
    Public Sub AnswersWhatAnFhaLoanOwesInItsCurrency()
        ' Nine output fields, all sent empty, for the figures the procedure returns.
        Dim nodes As String() = {"QN10-CAPITAL", "", "QN10-INTERESES", "", "QN10-RECARGO-MORA", "", "QN10-GASTOS", "", "QN10-OTROS", "",
                                 "QN10-TOTAL-A-PAGAR", "", "QA30-NO.-DE-CUOTA", "", "NOMBRE", "", "SALDO", ""}
        ' Code 102 answers the loan's quetzal figures: capital 1250.00 within a total to pay of
        ' 1587.75, plus the name and the balance.
        Dim quetzales = Host.XMLIn(Host.Request("102", "", "0", {"QN10-NO.-DE-PRESTAMO", "FHA-2001"}.Concat(nodes).ToArray()))
        Assert.Equal("0", Host.Field(quetzales, "retorno"))
        Assert.Equal("1250.00", Host.Field(quetzales, "QN10-CAPITAL"))
        Assert.Equal("1587.75", Host.Field(quetzales, "QN10-TOTAL-A-PAGAR"))
        Assert.Equal("Carlos Mendez Ruiz", Host.Field(quetzales, "NOMBRE"))
        Assert.Equal("84500.00", Host.Field(quetzales, "SALDO"))
        ' The same loan has no dollar balance: the procedure's own message.
        Dim dollars = Host.XMLIn(Host.Request("1102", "", "0", {"QN10-NO.-DE-PRESTAMO", "FHA-2001"}.Concat(nodes).ToArray()))
        Assert.Equal("1", Host.Field(dollars, "retorno"))
        Assert.Equal("No existe el prestamo", Host.Field(dollars, "texto_error"))
    End Sub

    ' W26 debit card to account (935 and 17; procedure cob_atm..sp_atm_tarjeta_caja with return value and outputs).
    <Fact>
    Public Sub FindsTheAccountBehindADebitCard()
        Dim nodes As String() = {"PRODUCTOC", "", "QN10-NO.-DE-CUENTA", "", "NOMBRE", "", "MONEDA", ""}
        ' Codes 935 and 17 run the same lookup; PRODUCTOC "4" and the account number come from the
        ' procedure's outputs.
        Dim known = Host.XMLIn(Host.Request("935", "", "0", {"NO.-TARJETA-DE-DEBITO", "5899001122334455"}.Concat(nodes).ToArray()))
        Assert.Equal("0", Host.Field(known, "retorno"))
        Assert.Equal("4", Host.Field(known, "PRODUCTOC"))
        Assert.Equal("3010045678", Host.Field(known, "QN10-NO.-DE-CUENTA"))
        Assert.Equal("JORGE ALBERTO RAMIREZ CASTILLO", Host.Field(known, "NOMBRE"))
        Dim unknown = Host.XMLIn(Host.Request("17", "", "0", {"NO.-TARJETA-DE-DEBITO", "5899000000000000"}.Concat(nodes).ToArray()))
        Assert.Equal("1", Host.Field(unknown, "retorno"))
        ' The unknown card's message embeds the card number as it was sent.
        Assert.Equal("TARJETA 5899000000000000 NO EXISTE", Host.Field(unknown, "texto_error"))
    End Sub
End Class

Public Class BankDatabaseJobTests

    ''' <summary>
    ''' Turns output field names into name/empty-value pairs: Empty("A", "B") gives {"A", "", "B",
    ''' ""}.
    ''' </summary>
    Private Shared Function Empty(ByVal ParamArray names() As String) As String()
        Return names.SelectMany(Function(n) {n, ""}).ToArray()
    End Function

    ' W12 declared cashier's check (324, 1324; cob_sbancarios..sp_busca_cheque_cliente).
    <Fact>
    Public Sub FindsTheTellersNextCashiersCheckOrSaysWhyNot()
        ' Fourteen output fields, all sent empty, for the check the procedure finds.
        Dim nodes As String() = Empty("NUMERO-SERIE", "NO-CHEQUE", "NOMBRE-CUENTA", "CODIGO-CLIENTE", "LUGAR", "FECHA", "COMISION-CHEQUE-DE-CAJA",
                                      "COMISION-PAGO", "COMISION", "NOMBRE", "NOMBRE2", "OBSERVACIONES", "NOMBRE-SOLICITANTE", "IDENTIFICACION")
        ' The inputs are account type 04, account 3010045678 and check value 1500.00; the reply
        ' gives series CQ-A, number 1501.
        Dim found = Host.XMLIn(Host.Request("324", "", "0", {"QN02-TIPO-CUENTA", "04", "QN10-NO.-DE-CUENTA", "3010045678", "VALOR-CHEQUE-DE-CAJA", "1500.00"}.Concat(nodes).ToArray()))
        Assert.Equal("0", Host.Field(found, "retorno"))
        Assert.Equal("CQ-A", Host.Field(found, "NUMERO-SERIE"))
        Assert.Equal("1501", Host.Field(found, "NO-CHEQUE"))
        Assert.Equal("JORGE ALBERTO RAMIREZ CASTILLO", Host.Field(found, "NOMBRE-CUENTA"))
        Assert.Equal("GUATEMALA", Host.Field(found, "LUGAR"))
        ' One of the procedure's six known messages is shown to the teller, not taken as a failure.
        Dim unknown = Host.XMLIn(Host.Request("1324", "", "0", {"QN02-TIPO-CUENTA", "04", "QN10-NO.-DE-CUENTA", "999", "VALOR-CHEQUE-DE-CAJA", "100"}.Concat(nodes).ToArray()))
        Assert.Equal("0", Host.Field(unknown, "retorno"))
        ' VALIDACION "N" is what marks the refusal, since retorno stays "0".
        Assert.Equal("N", Host.Field(unknown, "VALIDACION"))
        Assert.Equal("[sp_busca_cheque_cliente]  CUENTA NO EXISTE", Host.Field(unknown, "Dialogo"))
    End Sub

    ' W13 deposit promotion (2, 20, 28, 1002, 1020, 1028; cob_remesas..sp_promocion_vigente).
    <Fact>
    Public Sub RegistersADepositsChancesInThePromotion()
        ' A deposit of 1500.00, all in cash with no own or other-bank checks; MENSAJE7 and
        ' MENSAJE8 are outputs.
        Dim deposit As String() = {"TOTAL", "1500.00", "EFECTIVO", "1500.00", "CHEQUE-PROPIO", "0", "CHEQUES-O-BANCOS", "0", "MENSAJE7", "", "MENSAJE8", ""}
        Dim reply = Host.XMLIn(Host.Request("2", "", "0", {"QN10-NO.-DE-CUENTA", "1002003"}.Concat(deposit).ToArray()))
        Assert.Equal("0", Host.Field(reply, "retorno"))
        Assert.Equal("OPORTUNIDADES: 3", Host.Field(reply, "MENSAJE8"))
        ' SECUENCIA from the reply identifies the participation row written for this deposit.
        Dim number As String = Host.Field(reply, "SECUENCIA")
        ' The account is stored zero-padded to ten digits, 1002003 becoming '0001002003', and
        ' CInt(number) lets only a number into the query text.
        Assert.Equal(3, CInt(Host.Stored("cob_remesas", "select pa_oportunidades from pr_participacion where pa_cuenta = '0001002003' and pa_secuencia = " & CInt(number))))
        Dim unknown = Host.XMLIn(Host.Request("20", "", "0", {"QN10-NO.-DE-CUENTA", "7777"}.Concat(deposit).ToArray()))
        Assert.Equal("1", Host.Field(unknown, "retorno"))
        ' Contains rather than Equal, so other text may surround the procedure's message.
        Assert.Contains("[sp_promocion_vigente]  CUENTA NO EXISTE", Host.Field(unknown, "texto_error"))
    End Sub

    ' W20 Lanrorio accounts (901-903, 1901-1903) and loans (904, 1904).
    <Fact>
    Public Sub AnswersLanrorioAccountsAndLoans()
        Dim accountNodes As String() = Empty("NOMBRE", "CEDULA", "SALDO", "QN10-VALOR")
        Dim account = Host.XMLIn(Host.Request("901", "", "0", {"CUENTA-LANRORIO", "456789", "PRODUCTO", "3"}.Concat(accountNodes).ToArray()))
        Assert.Equal("0", Host.Field(account, "retorno"))
        Assert.Equal("PEDRO ANTONIO CHAVEZ Y ASOCIADOS", Host.Field(account, "NOMBRE"))
        Assert.Equal("2100.00", Host.Field(account, "SALDO"))
        ' Account 456790 exists with a zero balance, which code 902 reports as a texto_error
        ' rather than as a balance.
        Dim emptied = Host.XMLIn(Host.Request("902", "", "0", {"CUENTA-LANRORIO", "456790", "PRODUCTO", "3"}.Concat(accountNodes).ToArray()))
        Assert.Equal("Saldo es 0 para esta cuenta", Host.Field(emptied, "texto_error"))
        ' The account that 901 found is reported missing under 1901, so the answer depends on the
        ' code as well as the account.
        Dim unknown = Host.XMLIn(Host.Request("1901", "", "0", {"CUENTA-LANRORIO", "456789", "PRODUCTO", "3"}.Concat(accountNodes).ToArray()))
        Assert.Equal("Cuenta 456789 no existe", Host.Field(unknown, "texto_error"))

        ' Loan replies come as six message lines rather than as named fields.
        Dim loanNodes As String() = Empty("MENSAJE1", "MENSAJE2", "MENSAJE3", "MENSAJE4", "MENSAJE5", "MENSAJE6")
        Dim loan = Host.XMLIn(Host.Request("904", "", "0", {"NO-PRESTAMO-LANRORIO", "77001"}.Concat(loanNodes).ToArray()))
        Assert.Equal("0", Host.Field(loan, "retorno"))
        ' The loan number comes back zero-padded to ten digits: 77001 becomes 0000077001.
        Assert.Equal("PRESTAMO: 0000077001", Host.Field(loan, "MENSAJE1"))
        Assert.Equal("COBROS RAPIDOS S.A.", Host.Field(loan, "MENSAJE5"))
        Dim noLoan = Host.XMLIn(Host.Request("1904", "", "0", {"NO-PRESTAMO-LANRORIO", "77001"}.Concat(loanNodes).ToArray()))
        Assert.Equal("1", Host.Field(noLoan, "retorno"))
        ' StartsWith allows text after the procedure's message.
        Assert.StartsWith("[sp_casa_cobrows]  No existe el prestamo 0000077001", Host.Field(noLoan, "texto_error"))
    End Sub

    ' W27 loans: consult (106, 360) and client data entry (110; lantano..sp_inf_complemento).
    <Fact>
    Public Sub ConsultsALoanAndStoresItsClientData()
        ' Codes 360 and 106 both consult; a loan with complete data gives retorno "0" and a
        ' Dialogo saying so.
        Dim consult = Host.XMLIn(Host.Request("360", "", "0", "QN10-NO.-DE-PRESTAMO", "PR-5001"))
        Assert.Equal("0", Host.Field(consult, "retorno"))
        Assert.Equal("PRESTAMO PR-5001 TIENE DATOS COMPLETOS", Host.Field(consult, "Dialogo"))
        Dim unknown = Host.XMLIn(Host.Request("106", "", "0", "QN10-NO.-DE-PRESTAMO", "PR-9"))
        Assert.Equal("[sp_inf_complemento]  No existe el prestamo PR-9", Host.Field(unknown, "texto_error"))

        ' The array holds name/value pairs in order, so index 6 is the name NO.-DE-CEDULA and
        ' client(7) is its value "A-1 11122".
        Dim client As String() = {"QN10-NO.-DE-PRESTAMO", "PR-5002", "NOMBRES", "OSCAR RENE", "APELLIDOS", "PAZ", "NO.-DE-CEDULA", "A-1 11122", "NIT", "778899-0",
                                  "DIRECCION-CASA-1", "1a calle", "DIRECCION-CASA-2", "zona 5", "DIRECCION-TRABAJO-1", "Av. Reforma", "DIRECCION-TRABAJO-2", "zona 10",
                                  "TELEFONO-1", "5555-1111", "TELEFONO-2", "", "TELEFONO-3", "", "TELEFONO-4", "", "CEDULA-EXTENDIDA-EN", "GUATEMALA"}
        Dim entered = Host.XMLIn(Host.Request("110", "", "0", client))
        Assert.Equal("0", Host.Field(entered, "retorno"))
        Assert.Equal("DATOS DEL PRESTAMO PR-5002 INGRESADOS", Host.Field(entered, "Dialogo"))
        ' The stored row shows NOMBRES and APELLIDOS joined with a space, the two home-address
        ' lines joined into direccion_1, and login 1044, the cajero the default request carries.
        Assert.Equal("OSCAR RENE PAZ|A-1 11122|1a calle zona 5|1044", Host.Stored("lantano", "select nombre || '|' || cedula || '|' || direccion_1 || '|' || login from ca_complemento where prestamo = 'PR-5002'"))
        ' A refusal of the procedure gives its return status as retorno.
        client(7) = ""
        Dim refused = Host.XMLIn(Host.Request("110", "", "0", client))
        Assert.Equal("2", Host.Field(refused, "retorno"))
        Assert.Equal("DEBE INGRESAR LA CEDULA", Host.Field(refused, "texto_error"))
    End Sub

    ' W30 vault opening (305), closing (306) and key recovery (307), within the hours the code allows.
    <Fact>
    Public Sub RequestsVaultOpeningAndClosingAndRecoversTheKeys()
        ' A cashier from 3000 to 3059, taken from the clock's seconds, replaces the default
        ' cajero="1044" in each request below.
        Dim cashier As String = CStr(3000 + Now.Second)
        Dim opening = Host.XMLIn(Host.Request("305", "S", "0", "PRIMER-USUARIO", "jperez", "SEGUNDO-USUARIO", "mlopez", "AUTORIZACION", "", "TIPO-DE-BOVEDA", "N").Replace("cajero=""1044""", "cajero=""" & cashier & """"))
        ' The wrong-user request uses the cashier with a "9" appended, e.g. 3017 becomes 30179, so
        ' it is not the opening's cashier.
        Dim wrongUser = Host.XMLIn(Host.Request("305", "S", "0", "PRIMER-USUARIO", "jperez", "SEGUNDO-USUARIO", "nadie", "AUTORIZACION", "", "TIPO-DE-BOVEDA", "N").Replace("cajero=""1044""", "cajero=""" & cashier & "9"""))
        ' Closing uses the same cashier as the opening.
        Dim closing = Host.XMLIn(Host.Request("306", "S", "0", "CIERRE-BOVEDA", "CH-1-A", "TIPO-DE-BOVEDA", "N").Replace("cajero=""1044""", "cajero=""" & cashier & """"))
        ' All three requests are sent first; which results are expected depends on the local hour,
        ' with 7 through 21 accepted.
        If Now.Hour >= 7 AndAlso Now.Hour < 22 Then
            Assert.Equal("0", Host.Field(opening, "retorno"))
            Dim number As String = Host.Field(opening, "AUTORIZACION")
            ' The opening's AUTORIZACION is the request id; the row for that id and cashier is
            ' pending with both users.
            Assert.Equal("PENDIENTE|jperez|mlopez", Host.Stored("bovedas", "select estado || '|' || usuario1 || '|' || usuario2 from cen_solicitudes where id = " & CInt(number) & " and cajero = '" & cashier & "'"))
            Assert.Equal("El usuario ingresado no es correcto o no existe en la base de datos.", Host.Field(wrongUser, "texto_error"))
            Assert.Equal("0", Host.Field(closing, "retorno"))
        Else
            ' VB does not escape "\n", so the expected text has a literal backslash and n between
            ' the two sentences.
            Assert.Equal("El sistema aún no está en funcionamiento." & "\n" & "Por favor intente mas tarde", Host.Field(opening, "texto_error"))
        End If

        Dim keys As String() = Empty("PRIMER-USUARIO", "CLAVE-USUARIO1", "SEGUNDO-USUARIO", "CLAVE-USUARIO2")
        ' Authorization 7001 is already processed and returns both users' keys; 6999 below is not.
        Dim processed = Host.XMLIn(Host.Request("307", "S", "0", {"AUTORIZACION", "7001", "TIPO-DE-BOVEDA", "N"}.Concat(keys).ToArray()))
        Assert.Equal("0", Host.Field(processed, "retorno"))
        Assert.Equal("4711", Host.Field(processed, "CLAVE-USUARIO1"))
        Assert.Equal("0815", Host.Field(processed, "CLAVE-USUARIO2"))
        Dim pending = Host.XMLIn(Host.Request("307", "S", "0", {"AUTORIZACION", "6999", "TIPO-DE-BOVEDA", "N"}.Concat(keys).ToArray()))
        Assert.Equal("La secuencia es inválida o no ha sido procesada aún.", Host.Field(pending, "texto_error"))
    End Sub

    ' W36 US-dollar cash limit (85, 150, 151, 160, 167, 168, 169, 185; sp_monto_maximo_dolares).
    <Fact>
    Public Sub ValuesUsDollarCashAtTodaysRate()
        Dim nodes As String() = Empty("NOMBRES", "QN10-TIPO-DE-CAMBIO", "NIT", "QN10-VALOR", "ORIGEN-DE-LOS-FONDOS", "ORIGEN-FONDOS--OTROS-")
        Dim account = Host.XMLIn(Host.Request("150", "", "0", {"PRODUCTO", "3", "NO.-DE-CUENTA", "3020011223", "EFECTIVO", "100.00"}.Concat(nodes).ToArray()))
        Assert.Equal("0", Host.Field(account, "retorno"))
        Assert.Equal("SOFIA ISABEL MORALES", Host.Field(account, "NOMBRES"))
        ' QN10-VALOR 775 for 100.00 in cash and TOTAL 1550 for 200 below both match a rate of
        ' 7.75: 100 × 7.75 = 775 and 200 × 7.75 = 1550.
        Assert.Equal(775D, CDec(Host.Field(account, "QN10-VALOR")))
        Assert.StartsWith("Cliente: 70450", Host.Field(account, "Dialogo"))
        ' Codes without an account fill the cash and total.
        Dim noAccount = Host.XMLIn(Host.Request("85", "", "0", {"QN10-VALOR", "200", "EFECTIVO", "", "TOTAL", ""}.Concat(nodes).ToArray()))
        Assert.Equal(1550D, CDec(Host.Field(noAccount, "TOTAL")))
        ' With no account there is no NIT, and "N/A" is filled in.
        Assert.Equal("N/A", Host.Field(noAccount, "NIT"))
        Dim unknown = Host.XMLIn(Host.Request("167", "", "0", {"PRODUCTO", "3", "NO.-DE-CUENTA", "3020000000", "EFECTIVO", "100.00"}.Concat(nodes).ToArray()))
        ' The expected message ends in a space, which Equal requires.
        Assert.Equal("No hay datos para esta cuenta ó no ingreso valor Dólares ", Host.Field(unknown, "texto_error"))
    End Sub

    ' W39 savings passbook posting (22: consult, then post; cob_ahorros..sp_ah_actualiza_ws).
    <Fact>
    Public Sub PostsThePassbooksPendingMovements()
        ' Thirty-five passbook lines, each with an empty LINEA and LINEA1_ pair, give 140 array
        ' entries.
        Dim lines As String() = Enumerable.Range(1, 35).SelectMany(Function(i) {"LINEA" & i, "", "LINEA1_" & i, ""}).ToArray()
        Dim passbook As String() = {"QN10-NO.-DE-CUENTA", "3020011223", "QN10-NO.-DE-LIBRETA", "3", "QN04-NO.-DE-CONTROL", "15",
                                    "QN02-NO.-DE-LINEA", "7", "QN11-SALDO-ANTERIOR", "1200.00"}
        Dim consult = Host.XMLIn(Host.Request("22", "", "0", passbook.Concat(lines).ToArray()))
        Assert.Equal("0", Host.Field(consult, "retorno"))
        Assert.EndsWith("CREDITOS", Host.Field(consult, "LINEA7"))
        Assert.Equal("750.00", Host.Field(consult, "LINEA1_7"))
        Assert.Equal("100.00", Host.Field(consult, "LINEA1_8"))
        ' The same request with "S" as its second argument posts instead of consulting.
        Dim posted = Host.XMLIn(Host.Request("22", "S", "0", passbook.Concat(lines).ToArray()))
        Assert.Equal("0", Host.Field(posted, "retorno"))
        ' The new balance matches 1200.00 + 750.00 − 100.00 = 1850.00, and the control number
        ' moves from 15 to 16.
        Assert.Equal("1850.00|16", Host.Stored("cob_ahorros", "select saldo_libreta || '|' || nctrl from ah_libreta where cuenta = '3020011223'"))
        ' The passbook's control number has moved on, so the old one is refused.
        Dim stale = Host.XMLIn(Host.Request("22", "", "0", passbook.Concat(lines).ToArray()))
        Assert.Equal("1", Host.Field(stale, "retorno"))
        Assert.Equal("NUMERO DE CONTROL NO CORRESPONDE", Host.Field(stale, "texto_error"))
    End Sub
End Class
