' Jobs through the message queues of MQ.MQSERIES and the counterparties that answer them
' (stubs/MqCounterparties): W08 EEGSA electricity bills, W09 Telefónica top-ups and bills, W24
' Claro/Jalleria lines. Each checks the rows the handler keeps in cob_remesas.
Public Class QueueJobTests

    ''' <summary>
    ''' Electricity builds code 69 with payment type 1. Correlativo and factura each go twice, as
    ''' value and copy, and the value is also sent as cash. The output nodes go empty.
    ''' </summary>
    Private Shared Function Electricity(ByVal validacion As String, ByVal secuencia As String, ByVal correlativo As String, ByVal factura As String, ByVal valor As String) As String
        Return Host.Request("69", validacion, secuencia, "QN02-TIPO-DE-PAGO", "1", "QN12-NUMERO-DE-CORRELATIVO", correlativo, "QN12-NUMERO-DE-CORRELATIVO-COPIA", correlativo,
                            "QN12-NUMERO-DE-FACTURA", factura, "QN12-NUMERO-DE-FACTURA-COPIA", factura, "CONTADOR-EEGSA", "0", "QA01-PAGO-LIBRE", "2", "QN10-VALOR", valor,
                            "EFECTIVO", valor, "CHEQUE-PROPIO", "0.00", "CHEQUES-O-BANCOS", "0.00", "NO-CHEQUE-OTROS-BANCOS", ".", "QN10-VALOR-EXENCION", "0.00",
                            "QN15-EXENCION", "0", "SECUENCIAL", "0", "NOMBRE", "", "DIRECCION", "", "FECHA-FACTURA", "", "SALDO-ANTERIOR", "", "CARGO-DEL-MES", "",
                            "SALDO-EEGSA", "", "ESTADO-A-IMPRIMIR", "")
    End Function

    <Fact>
    Public Sub ConsultsPaysAndReversesAnElectricityBill()
        ' A consult sends only the correlativo and gets back the bill number and the balance.
        Dim bill = Host.XMLIn(Electricity("", "0", "1234567", "", ""))
        Assert.Equal("12345678", Host.Field(bill, "QN12-NUMERO-DE-FACTURA"))
        Assert.Equal("150.75", Host.Field(bill, "SALDO-EEGSA"))
        ' This refusal comes in Dialogo, not in texto_error.
        Assert.Equal("EL CORRELATIVO,CONTADOR O FACTURA NO EXISTE EN EEGSA", Host.Field(Host.XMLIn(Electricity("", "0", "7654321", "", "")), "Dialogo"))

        ' Validacion "S" with secuencia "0" pays, using the factura and amount the consult
        ' returned.
        Dim paid = Host.XMLIn(Electricity("S", "0", "1234567", "12345678", "150.75"))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        Dim secuencia As String = Host.Field(paid, "SECUENCIA")
        ' A paid row has estado 10 and keeps the amount as total_operacion.
        Assert.Equal("10|150.75", Host.Stored("cob_remesas", "select estado || '|' || total_operacion from bv_pagos_eegsa where secuencial = " & secuencia))
        ' The same payment again the same day answers the one already made instead of paying twice.
        Assert.Equal(secuencia, Host.Field(Host.XMLIn(Electricity("S", "0", "1234567", "12345678", "150.75")), "SECUENCIA"))
        ' Sending the payment's SECUENCIA as secuencia turns the same request into a reversal.
        Assert.Equal("0", Host.Field(Host.XMLIn(Electricity("S", secuencia, "1234567", "12345678", "150.75")), "retorno"))
        ' The bank's row goes to -10 and the counterparty's payment for the bill goes to R, both
        ' checked in one join.
        Assert.Equal("-10|R", Host.Stored("cob_remesas", "select b.estado || '|' || p.estado from bv_pagos_eegsa b, eegsa_mq.pago p where b.secuencial = " & secuencia & " and p.factura = 12345678"))
    End Sub

    ''' <summary>
    ''' Phone always sends validacion "S", so secuencia "0" pays and a stored SECUENCIA reverses.
    ''' Causa "1" is a top-up and "2" a bill.
    ''' </summary>
    Private Shared Function Phone(ByVal secuencia As String, ByVal causa As String, ByVal telefono As String, ByVal cuenta As String, ByVal correlativo As String, ByVal valor As String, ByVal autorizacion As String) As String
        Return Host.Request("811", "S", secuencia, "QN02-CAUSAS-TELEFONICA", causa, "QN08-NO.-DE-TELEFONO", telefono, "QN10-CORRELATIVO-TELEFONICA", correlativo,
                            "QA10-NO.-CUENTA-TELEFONICA", cuenta, "EFECTIVO", valor, "CHEQUE-PROPIO", "0.00", "CHEQUES-O-BANCOS", "0.00", "QN10-VALOR", valor,
                            "QN16-NUMERO-DE-TARJETA", "0", "QN10-NUMERO-AUTORIZACION", autorizacion, "QN10-VALOR-TELEFONICA", "0", "QA01-PAGO-LIBRE", "0")
    End Function

    ''' <summary>
    ''' PhoneConsult calls ConsultaTelefonica on WebService1.asmx and returns its pipe-joined
    ''' answer.
    ''' </summary>
    Private Shared Function PhoneConsult(ByVal telefono As String, ByVal tipo As String) As String
        Return Host.Invoke("WebService1.asmx", Host.ServiceNamespace, "ConsultaTelefonica", "telefono", telefono, "tipo_telefono", tipo)
    End Function

    ' A top-up raises the line's balance and its reversal takes it back; amounts outside MontosTelefonica are refused.
    <Fact>
    Public Sub TopsUpAndReversesATelefonicaLine()
        Assert.Equal("MONTO DE PREPAGO INVALIDO", Host.Field(Host.XMLIn(Phone("0", "1", "55551234", "0", "0", "15.00", "0")), "texto_error"))
        Dim paid = Host.XMLIn(Phone("0", "1", "55551234", "0", "0", "25.00", "0"))
        Dim secuencia As String = Host.Field(paid, "SECUENCIA")
        Assert.Equal("10", CStr(Host.Stored("cob_remesas", "select estado from bv_pagos_telefonica where secuencial = " & secuencia)))
        ' 37.50 after the 25.00 top-up and 12.50 after the reversal differ by exactly 25.00.
        Assert.Equal("0|55551234|37.50", PhoneConsult("55551234", "1"))
        ' The reversal must carry the authorization the counterparty stored for this secuencia.
        Dim authorization As String = CStr(Host.Stored("services", "select autorizacion from telefonica_mq.recarga where secuencia = " & secuencia))
        Assert.Equal("0", Host.Field(Host.XMLIn(Phone(secuencia, "1", "55551234", "0", "0", "25.00", authorization)), "retorno"))
        Assert.Equal("-10", CStr(Host.Stored("cob_remesas", "select estado from bv_pagos_telefonica where secuencial = " & secuencia)))
        Assert.Equal("0|55551234|12.50", PhoneConsult("55551234", "1"))
    End Sub

    ' A bill found by its line is paid by its account and correlativo.
    <Fact>
    Public Sub PaysATelefonicaBill()
        Assert.Equal("0|22501122|345.80|1201|05/01/2027", PhoneConsult("22501122", "2"))
        ' The bill is paid by account and correlativo with phone "0". Success shows as bill 1201,
        ' from the consult, being marked paid.
        Dim paid = Host.XMLIn(Phone("0", "2", "0", "7700123", "2026120001", "345.80", "0"))
        Assert.Equal("0", Host.Field(paid, "retorno"))
        Assert.Equal(True, Host.Stored("services", "select pagada from telefonica_mq.factura where numero = 1201"))
    End Sub

    ''' <summary>
    ''' Claro builds code 816. Tipo "107" is a postpaid bill and "106" a prepaid top-up, and the
    ''' value goes both as cash and as QN10-VALOR.
    ''' </summary>
    Private Shared Function Claro(ByVal validacion As String, ByVal secuencia As String, ByVal tipo As String, ByVal telefono As String, ByVal valor As String) As String
        Return Host.Request("816", validacion, secuencia, "TIPO-PAGO", tipo, "QN08-NO.-DE-TELEFONO", telefono, "QN10-FACTURA", "0", "SALDO", "0", "NO-CHEQUE", "0",
                            "EFECTIVO", valor, "CHEQUE-PROPIO", "0.00", "CHEQUES-O-BANCOS", "0.00", "QN10-VALOR", valor)
    End Function

    <Fact>
    Public Sub ConsultsPaysAndReversesAClaroPostpaidBill()
        Dim bill = Host.XMLIn(Claro("", "0", "107", "22334455", "0"))
        Assert.Equal("1234567|150.75", Host.Field(bill, "QN10-FACTURA") & "|" & Host.Field(bill, "SALDO"))
        ' A line the bank lists that Claro does not know.
        Assert.Equal("SALDO NO DISPONIBLE ACTUALMENTE", Host.Field(Host.XMLIn(Claro("", "0", "107", "22990000", "0")), "texto_error"))

        Dim paid = Host.XMLIn(Claro("S", "0", "107", "22334455", "150.75"))
        Dim secuencia As String = Host.Field(paid, "SECUENCIA")
        ' A subquery puts the counterparty's paid flag for bill 1234567 next to the bank row's
        ' estado.
        Assert.Equal("10|true", Host.Stored("cob_remesas", "select estado || '|' || (select pagada from claro_mq.factura where numero = 1234567) from bv_pagos_jalleria where secuencial = " & secuencia))
        Assert.Equal("0", Host.Field(Host.XMLIn(Claro("S", secuencia, "107", "22334455", "150.75")), "retorno"))
        Assert.Equal("-10", CStr(Host.Stored("cob_remesas", "select estado from bv_pagos_jalleria where secuencial = " & secuencia)))
    End Sub

    ' A prepaid top-up is reversed by the reference Claro gave it (its success answers retorno 1, as coded).
    <Fact>
    Public Sub TopsUpAndReversesAClaroPrepaidLine()
        Dim paid = Host.XMLIn(Claro("S", "0", "106", "55123456", "25.00"))
        Dim secuencia As String = Host.Field(paid, "SECUENCIA")
        Assert.Equal("0", Host.Field(paid, "retorno"))
        ' 33 after a 25.00 top-up, and 8 after the reversal, which is 33 minus 25.
        Assert.Equal(33D, CDec(Host.Stored("services", "select saldo from claro_mq.linea where telefono = '55123456'")))
        ' The reversal's success text arrives in texto_error.
        Assert.Equal("REVERSA APLICADA CON EXITO", Host.Field(Host.XMLIn(Claro("S", secuencia, "106", "55123456", "25.00")), "texto_error"))
        Assert.Equal("-10", CStr(Host.Stored("cob_remesas", "select estado from bv_pagos_jalleria where secuencial = " & secuencia)))
        Assert.Equal(8D, CDec(Host.Stored("services", "select saldo from claro_mq.linea where telefono = '55123456'")))
    End Sub
End Class
