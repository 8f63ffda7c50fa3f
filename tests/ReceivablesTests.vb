' Job W38: the receivables consults for billers (006 wsCxCA_ConsultaPrevia) on the running host,
' against the billers' rows of stubs/db (cob_remesas, cob_dramerix, lantano).
Public Class ReceivablesTests

    ' Each consult: its code, the nodes it fills (sent empty), the inputs, and a node with the value
    ' the stand-in's rows give it.
    Public Shared ReadOnly Property Consults As IEnumerable(Of Object())
        Get
            ' Each row holds the code, the flat name/value fields, the node to check and its
            ' expected text. Most rows send a cause and its value first. Rows 375, 374, 1373 and
            ' 378 send only their key, and row 362 also sends NUMERO-DE-CUOTAS. The filled names
            ' are pipe-separated and go out empty.
            Return {
                Row("993", "CODIGO-FAMILIA-ALFA--7-|MES-DE-PAGO---INSCRIPCION|QN10-TOTAL-A-PAGAR|CEROS|CEROS1|CEROS2|CEROS3",
                    {"CAUSA--COBRO-X-CTA.-AJENA-BELGA-", "303", "DOCUMENTO", "B-1001"}, "CODIGO-FAMILIA-ALFA--7-", "FAM0042"),
                Row("993", "CODIGO-FAMILIA-ALFA--7-|MES-DE-PAGO---INSCRIPCION|QN10-TOTAL-A-PAGAR|CEROS|CEROS1|CEROS2|CEROS3",
                    {"CAUSA--COBRO-X-CTA.-AJENA-BELGA-", "305", "DOCUMENTO", "C-2001"}, "QN10-TOTAL-A-PAGAR", "980.5"),
                Row("968", "NOMBRE-CONSEJERA|CEROS|CEROS1|CEROS2", {"CAUSA-COSMETICA-222", "222", "CODIGO-CONSEJERA", "CG-77"}, "NOMBRE-CONSEJERA", "BEATRIZ ADRIANA SOTO"),
                Row("334", "NOMBRE-DEL-ALUMNO|GRADO", {"CAUSA-COBRO-X-CTA-AJENA", "370", "CODIGO-DEL-ALUMNO", "ENA-15"}, "GRADO", "TERCERO BASICO"),
                Row("350", "NOMBRE-DEL-ALUMNO|GRADO|MES|MONTO-TOTAL|CEROS", {"CAUSA-COBRO-X-CTA-AJENA-COL.-VIDA-FELIZ", "367", "CODIGO-DEL-ALUMNO", "501"}, "NOMBRE-DEL-ALUMNO", "ANA SOFIA LOPEZ"),
                Row("351", "NOMBRE--20-|IPU|MONTO-TOTAL|NO.-DE-BOLETA|TELEFONO|CEROS2|CEROS3|EFECTIVO|CHEQUE-PROPIO|CHEQUES-O-BANCOS|CHEQUES-DEL-EXTERIOR|TOTAL|EFECTIVO-ELECTRONICO",
                    {"CAUSA-COBRO-X-CTA-AJENA-CARRERA-COBAN", "196", "IPU-IDENTIFICADOR", "IPU-88"}, "IPU", "IPU2026"),
                Row("996", "NOMBRE--20-|APELLIDOS--20-|GRADO|SECCION|ULTIMO-MES-PAGADO|TOTAL|CEROS2|CEROS3",
                    {"CAUSA-COBRO-X-CTA-AJENA-BRESSANI", "385", "CODIGO-DEL-ALUMNO", "BR-310"}, "APELLIDOS--20-", "HERRERA PAIZ"),
                Row("356", "NOMBRE-DEL-ALUMNO|GRADO-Y-CARRERA|MES-A-PAGAR|CURSO-DE-AVIACION|GIRAS-EDUCATIVAS|MORA|MONTO-TOTAL|EFECTIVO|CHEQUE-PROPIO|CHEQUES-O-BANCOS|CHEQUES-DEL-EXTERIOR|TOTAL",
                    {"CAUSA-COBRO-X-CTA-AJENA--WS-", "389", "CODIGO-DEL-ALUMNO", "TA-12"}, "MONTO-TOTAL", "1075.00"),
                Row("357", "NOMBRE-DE-USAURIO|OPERADOR|SALDO-ANTERIOR|CARGOS-DEL-MES|MONTO-TOTAL|CEROS|CEROS4",
                    {"CAUSA-COBRO-X-CTA-AJENA--WS-", "393", "CODIGO-DE-USUARIO", "U-3003"}, "OPERADOR", "TIGO"),
                Row("368", "NOMBRE-DE-LA-EMPRESA|VALOR|CEROS|CEROS1|CEROS2|CEROS3|CEROS4",
                    {"CAUSA-COBROXCTA-AJENA-WS-CLUB-LA-MONTANA", "406", "NO.-DE-ACCION", "ACC-19"}, "VALOR", "560.0000"),
                Row("369", "NOMBRE-DEUDOR|TOTAL|CEROS|CEROS1|CEROS2|CEROS3|CEROS4", {"CAUSA-COBROXCTA-AJENA-WS-FINAN-SN-MIGUEL", "408", "NO.-PRESTAMO", "FSM-700"}, "TOTAL", "1875.2500"),
                Row("370", "NOMBRE-DEUDOR|TOTAL|CEROS|CEROS1|CEROS2|CEROS3|CEROS4", {"CAUSA-COBROXCTA-AJENA-WS-ARRE-INV-SN-MIG", "409", "NO.-PRESTAMO", "ASM-800"}, "TOTAL", "2200.0000"),
                Row("371", "NOMBRE|MONTO|CEROS|CEROS1|CEROS2|CEROS3|CEROS4", {"CAUSA-COBROXCTA-AJENA-WS-MONTANO-OTROS-S", "418", "CODIGO-DE-FAMILIA", "MON-5"}, "MONTO", "150.0000"),
                Row("372", "NOMBRE|MONTO|CEROS|CEROS1|CEROS2|CEROS3|CEROS4", {"CAUSA-COBROXCTA-AJENA-WS-MONTANO-COLEGIA", "419", "CODIGO-DE-FAMILIA", "MON-5"}, "MONTO", "1100.0000"),
                Row("376", "NOMBRE-Y-APELLIDO|JORNADA|GRADO|SECCION|CARRERA-O-NIVEL|MES|VALOR",
                    {"CAUSA-COBROXCTA-AJENA-WS-COL-MIX-IMPERIA", "420", "CODIGO-DEL-ALUMNO", "IMP-44"}, "JORNADA", "MATUTINA"),
                Row("335", "POLIZA|NOMBRE-CLIENTE|NIT|TOTAL|CEROS1|CEROS2|DOCUMENTO", {"CAUSA-COBRO-X-CTA-AJENA", "371", "REQUERIMIENTO", "REQ-500"}, "POLIZA", "POL-9911"),
                Row("362", "CEROS1|CUOTAS-A-PAGAR|NOMBRE-40-|CEROS2|MONTO", {"CAUSAS-ALTAMIRA", "397", "NO.-INMUEBLE", "A-12", "NUMERO-DE-CUOTAS", "2"}, "MONTO", "600"),
                Row("375", "NO.-CUOTA|VALOR-CUOTA|CODIGO-DE-CREDITO|FECHA-VENCIMIENTO|NOMBRE-DEL-CLIENTE|CONCEPTO|TOTAL", {"INMUEBLE", "INM-3"}, "NO.-CUOTA", "14"),
                Row("374", "DPI|VALOR|NOMBRE|CEROS1|CEROS2|CEROS3|CEROS4", {"CONTRATO", "PK-100"}, "NOMBRE", "HILDA MARROQUIN"),
                Row("1373", "DPI|VALOR|NOMBRE|CEROS1|CEROS2|CEROS3|CEROS4", {"CONTRATO", "CA-200"}, "DPI", "1780 55123 0101"),
                Row("378", "NOMBRE|DIRECCION|CUOTA-ANTERIOR|CUOTA-DEL-MES|TOTAL-A-PAGAR|CEROS3|CEROS4", {"CODIGO", "H-61"}, "TOTAL-A-PAGAR", "205.0000")}
        End Get
    End Property

    ''' <summary>
    ''' Row gives the four theory arguments, with inputs first and then each filled name followed by
    ''' "". For example, "NOMBRE-DEL-ALUMNO|GRADO" after {"CAUSA-COBRO-X-CTA-AJENA", "370",
    ''' "CODIGO-DEL-ALUMNO", "ENA-15"} adds NOMBRE-DEL-ALUMNO "" and GRADO "".
    ''' </summary>
    Private Shared Function Row(ByVal code As String, ByVal filled As String, ByVal inputs As String(), ByVal node As String, ByVal expected As String) As Object()
        Return {code, inputs.Concat(filled.Split("|"c).SelectMany(Function(n) {n, ""})).ToArray(), node, expected}
    End Function

    <Theory, MemberData(NameOf(Consults))>
    Public Sub AnswersTheBillersConsult(ByVal code As String, ByVal fields As String(), ByVal node As String, ByVal expected As String)
        ' Every consult goes with an empty validacion and secuencia "0".
        Dim reply = Host.XMLIn(Host.Request(code, "", "0", fields))
        Assert.Equal("0", Host.Field(reply, "retorno"))
        ' Node values may come padded, so they are trimmed before comparing.
        Assert.Equal(expected, Host.Field(reply, node).Trim())
    End Sub

    ' Code 6001 (a search, asked with VALIDACION "S") lists the clients found in Dialogo.
    <Fact>
    Public Sub FindsClientsByCodeAccountOrName()
        ' Search type "N" looks up by first name and first surname given in lower case, with the
        ' code and account left empty.
        Dim search As String() = {"TIPO-DE-BUSQUEDA-F4-", "N", "COD.-CLIENTE", "", "QN10-NO.-CUENTA-DEL-CLIENTE", "",
                                  "PRIMER-NOMBRE", "sofia", "SEGUNDO-NOMBRE", "", "PRIMER-APELLIDO", "morales", "SEGUNDO-APELLIDO", ""}
        Dim reply = Host.XMLIn(Host.Request("6001", "S", "0", search))
        Assert.Equal("0", Host.Field(reply, "retorno"))
        Assert.Contains("DPI: 3011 22334 0101", Host.Field(reply, "Dialogo"))
        ' Index 1 is the search type and index 3 the client code, so this becomes a search by code
        ' 99999.
        search(1) = "C" : search(3) = "99999"
        Assert.StartsWith("No se encontraron coincidencias.", Host.Field(Host.XMLIn(Host.Request("6001", "S", "0", search)), "texto_error"))
    End Sub

    <Fact>
    Public Sub RefusesAWrongCauseAndAnswersAnUnknownKey()
        ' These are the seven output nodes of code 369, each sent empty and reused by both
        ' requests.
        Dim nodes As String() = {"NOMBRE-DEUDOR", "", "TOTAL", "", "CEROS", "", "CEROS1", "", "CEROS2", "", "CEROS3", "", "CEROS4", ""}
        ' Cause value 409 belongs to code 370, so code 369 refuses it with retorno "1".
        Dim wrongCause = Host.XMLIn(Host.Request("369", "", "0", {"CAUSA-COBROXCTA-AJENA-WS-FINAN-SN-MIGUEL", "409", "NO.-PRESTAMO", "FSM-700"}.Concat(nodes).ToArray()))
        Assert.Equal("1", Host.Field(wrongCause, "retorno"))
        Assert.Equal("Causa enviada no valida", Host.Field(wrongCause, "texto_error"))
        ' The right cause (408) with a loan number that has no row still gives retorno "1".
        Dim unknown = Host.XMLIn(Host.Request("369", "", "0", {"CAUSA-COBROXCTA-AJENA-WS-FINAN-SN-MIGUEL", "408", "NO.-PRESTAMO", "FSM-999"}.Concat(nodes).ToArray()))
        Assert.Equal("1", Host.Field(unknown, "retorno"))
        Assert.StartsWith("Numero de préstamo ingresado no existe.", Host.Field(unknown, "texto_error"))
        ' Code 993 with document B-0, which has no row, is refused before any node is filled.
        Dim noDocument = Host.XMLIn(Host.Request("993", "", "0", "CAUSA--COBRO-X-CTA.-AJENA-BELGA-", "303", "DOCUMENTO", "B-0",
                                                  "CODIGO-FAMILIA-ALFA--7-", "", "MES-DE-PAGO---INSCRIPCION", "", "CEROS", "", "CEROS1", "", "CEROS2", "", "CEROS3", ""))
        Assert.StartsWith("No existe documento de pago ingresado.", Host.Field(noDocument, "texto_error"))
    End Sub
End Class
