Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Configuration

''' <summary>
''' Exposes the class as an ASMX web service. Its WebMethod functions take the teller XML plus a
''' causa code and return the modified XML as a string.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://pagosenlinea.example/")> _
Public Class wsEegsa

    ''' <summary>
    ''' Shared error text written by ConsultaLocalSaldo and ConsultaPagoLocal. Each query clears it
    ''' at the start and fills it with [ERROR][message] on failure. Being Shared, it holds a single
    ''' value for all requests in the process, so it reflects whichever query ran last.
    ''' </summary>
    Private Shared MsgGlobal As String = ""
    ''' <summary>
    ''' Validates the payment fields in the teller XML and checks today's local rows for the same
    ''' invoice and agency, which may replay, reject or hold a repeat. It then inserts a row with
    ''' estado 20, puts a 292-prefixed payment message on the queue and polls for the reply. The
    ''' first three and the last four characters of the reply decide the estado written back to the
    ''' row and the status nodes added to the XML. causa 1 and 7 carry a correlativo and have their
    ''' own invoice-length rules; any other causa sends correlativo 0.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function PagoEegsa(ByVal jTellerXml As String, ByVal causa As String) As String

        Dim connString As String
        Dim sqlcnEegsa As Sybase.Data.AseClient.AseConnection
        Dim Actualizacion As String
        Dim rsEEGSABV As Sybase.Data.AseClient.AseDataReader
        Dim NoPagoLibre, NoCheque As String
        Dim Agencia As String
        Dim cajero As String

        Dim secuencia As String
        Dim tmp_reversa As String
        Dim tmp_tmp_comando As String
        Dim CualDatoVa As String
        Dim UpdateTabla As String
        Dim Datos As String
        Dim UpdateCampos As String
        Dim newcmdEegsaBv As Sybase.Data.AseClient.AseCommand
        Dim xmlDoc As System.Xml.XmlDocument
        Dim xmlDocNode As System.Xml.XmlNode
        Dim correlativo, contador, factura, Nombre, Direccion As String
        Dim SaldoAnterior, CargoMes, Saldo As String
        Dim Exencion As String
        Dim TipoPago As String
        Dim efectivo As String
        Dim cheques_banco As String
        Dim cheques_otros_bancos As String
        Dim ValorExen As String
        Dim valor As String
        Dim fecha As String
        Dim NoExencion As String
        Dim Estado As Int32
        Dim Resultado As String
        Dim destinatariohost As New MQ.MQSERIES
        Dim secuencial As Integer
        Dim secuencialint As Long
        Dim putMessageID As String
        Dim putMessageCommand As String
        Dim putMessageData As String
        Dim respBVData As String
        Dim jTellerXMLRespuesta As String
        Dim jTellerParamListLen As Long
        Dim validacion As String
        Dim horario As String

        ' Reserves the sequence number before any validation, so a request rejected early still
        ' consumes one. The same number becomes the row's secuencial and the id passed to both
        ' PutMessage and GetMessage.
        secuencial = destinatariohost.ObtenerSecuencial(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "EEGSA")

        ' The connection is opened only just before the insert path, so none of the validation
        ' returns touch the database; the Finally block still closes it on every path.
        sqlcnEegsa = New Sybase.Data.AseClient.AseConnection(ConfigurationSettings.AppSettings.Get("ConexionEEGSA"))
        Dim cmdEegsaBv As New Sybase.Data.AseClient.AseCommand

        Dim Comando As String
        Dim Factura65bv As String
        Dim Factura65bvcopy As String
        Dim Exencionbv As String
        Dim MontoRecuperacion As String
        Dim SecuencialRecuperacion As Long
        Dim FechaRecuperacion As String
        Dim Mensaje As String
        Dim MensajeLlamada As String

        xmlDoc = New System.Xml.XmlDocument
        ' Parsing happens before the Try, so malformed XML raises straight to the caller instead
        ' of being turned into an error node.
        xmlDoc.LoadXml(jTellerXml)
        Dim comando_newcmdEegsaBv As String

        ' horario is the day stamp (year, month, day) that names the daily monitor log file used
        ' by every log call in this method.
        horario = FechaANSI(Now, False)

        ' The request element is taken as the second top-level node of the document. Every field
        ' read and write below goes through this node.
        xmlDocNode = xmlDoc.ChildNodes.Item(1)


        cmdEegsaBv.Connection = sqlcnEegsa


        Try

            ' Compares the trimmed text with the literal 0.00, so a zero written another way, such
            ' as 0 or 0.0, is not caught by this check.
            If Trim(xmlDocNode.Item("QN10-VALOR").InnerXml) = "0.00" Then
                jTellerCommon.addJTellerNodes(xmlDoc, 1, "DEBE INGRESAR VALOR A PAGAR", "N", "0")
                Return xmlDoc.OuterXml
            End If

            correlativo = xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO").InnerXml.Trim()
            factura = Trim(xmlDocNode.Item("QN12-NUMERO-DE-FACTURA").InnerXml)
            ' Seeds the correlativo copy field with the trimmed value, ahead of the double-entry
            ' comparison further down.
            xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO-COPIA").InnerXml = correlativo

            ' Resets the customer and balance fields, so values from the query step reach the
            ' reply only if a later branch fills them again.
            SaldoAnterior = "0.00"
            CargoMes = "0.00"
            Saldo = "0.00"
            xmlDocNode.Item("NOMBRE").InnerXml = " "
            xmlDocNode.Item("DIRECCION").InnerXml = " "
            xmlDocNode.Item("SALDO-ANTERIOR").InnerXml = "0.00"
            xmlDocNode.Item("CARGO-DEL-MES").InnerXml = "0.00"
            xmlDocNode.Item("SALDO-EEGSA").InnerXml = "0.00"
            xmlDocNode.Item("CONTADOR-EEGSA").InnerXml = " "
            xmlDocNode.Item("FECHA-FACTURA").InnerXml = " "

            ' factura is a string compared with the number 0, so VB compares numerically: 0, 000
            ' and 0000000 all end here, with PAGO-LIBRE set to 2.
            If factura = 0 Then
                common.llenarNodosParaEvitarNull(xmlDoc)
                jTellerCommon.addJTellerNodes(xmlDoc, "1", "DEBE INGRESAR NUMERO DE FACTURA", "N", "*")
                xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = 2
                Return xmlDoc.InnerXml
            End If

            ' causa 1 rejects invoices shorter than 7 characters, and causa 7 rejects those longer
            ' than 7. Each rejection fills the null-guard nodes and sets PAGO-LIBRE to 2 before
            ' returning.
            If (Len(factura) < 1 And causa = 1) Then
                common.llenarNodosParaEvitarNull(xmlDoc)
                jTellerCommon.addJTellerNodes(xmlDoc, "1", "NUMERO DE FACTURA NO CORRESPONDE A FACTURA DE ENERGIA", "N", "*")
                xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = 2
                Return xmlDoc.InnerXml
            End If

            If (Len(factura) < 7 And causa = 1) Then
                common.llenarNodosParaEvitarNull(xmlDoc)
                jTellerCommon.addJTellerNodes(xmlDoc, "1", "NUMERO DE FACTURA NO CORRESPONDE A FACTURA DE ENERGIA", "N", "*")
                xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = 2
                Return xmlDoc.InnerXml
            End If


            If (Len(factura) > 7 And causa = 7) Then
                common.llenarNodosParaEvitarNull(xmlDoc)
                jTellerCommon.addJTellerNodes(xmlDoc, "1", "NUMERO DE FACTURA NO CORRESPONDE A FACTURA DE RECONEXION", "N", "*")
                xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = 2
                Return xmlDoc.InnerXml
            End If

            ' Unless the code attribute is 69, the invoice typed now must equal
            ' QN12-NUMERO-DE-FACTURA-COPIA. consultaEegsa filled that copy while blanking the
            ' visible field, so the teller has to key the invoice twice. For causa 1 or 7 the
            ' correlativo is also compared with its copy, which this method set a few lines above.
            If Trim(xmlDoc.ChildNodes.Item(1).Attributes("code").InnerText) <> 69 Then
                If xmlDocNode.Item("QN12-NUMERO-DE-FACTURA-COPIA").InnerXml <> xmlDocNode.Item("QN12-NUMERO-DE-FACTURA").InnerXml Then
                    jTellerCommon.addJTellerNodes(xmlDoc, 1, "LOS DATOS DE FACTURA NO COINCIDEN AL SER DIGITADOS DE NUEVO", "N", "0")
                    Return xmlDoc.OuterXml
                ElseIf ((causa = 1 Or causa = 7) And xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO-COPIA").InnerXml <> xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO").InnerXml) Then
                    jTellerCommon.addJTellerNodes(xmlDoc, 1, "LOS DATOS DE CORRELATIVO NO COINCIDEN AL SER DIGITADOS DE NUEVO", "N", "0")
                    Return xmlDoc.OuterXml
                End If
            Else
                ' Code 69 skips the double-entry checks. The null guard fills missing nodes, and
                ' the correlativo and its copy are forced to the same value.
                common.llenarNodosParaEvitarNull(xmlDoc)
                xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO").InnerXml = correlativo
                xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO-COPIA").InnerXml = correlativo
                xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = 2
            End If

            ' Empty numeric fields get 0 and empty text fields get a single space, the same
            ' placeholders used when the fields were reset above.
            If xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = "" Then
                xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = "0"
            End If

            If xmlDocNode.Item("CONTADOR-EEGSA").InnerXml = "" Then
                xmlDocNode.Item("CONTADOR-EEGSA").InnerXml = "0"
            End If

            If xmlDocNode.Item("NOMBRE").InnerXml = "" Then
                xmlDocNode.Item("NOMBRE").InnerXml = " "
            End If

            If xmlDocNode.Item("DIRECCION").InnerXml = "" Then
                xmlDocNode.Item("DIRECCION").InnerXml = " "
            End If

            If xmlDocNode.Item("FECHA-FACTURA").InnerXml = "" Then
                xmlDocNode.Item("FECHA-FACTURA").InnerXml = " "
            End If

            ' Estado holds the numeric code attribute. For code 78 the invoice length is
            ' tightened: exactly 8 characters for causa 1, and 6 or 7 characters for causa 7,
            ' because that check rejects 5 or fewer and 8 or more.
            Estado = xmlDoc.ChildNodes.Item(1).Attributes("code").InnerText
            If (Estado = 78) Then
                If (causa = 1 And Not factura.Trim.Length = 8) Then
                    jTellerCommon.addJTellerNodes(xmlDoc, 1, "INGRESE EL NÚMERO DE REFERENCIA BANCOS EN LA CASILLA NÚMERO DE FACTURA, LONGITUD INCORRECTA", "N", "0")
                    Return xmlDoc.OuterXml
                End If
                If (causa = 7 And (factura.Trim.Length <= 5 Or factura.Trim.Length >= 8)) Then
                    jTellerCommon.addJTellerNodes(xmlDoc, 1, "INGRESE EL NÚMERO DE REFERENCIA BANCOS EN LA CASILLA NÚMERO DE FACTURA, LONGITUD INCORRECTA", "N", "0")
                    Return xmlDoc.OuterXml
                End If
            End If
            TipoPago = Trim(xmlDocNode.Item("QN02-TIPO-DE-PAGO").InnerXml)
            efectivo = Trim(xmlDocNode.Item("EFECTIVO").InnerXml)
            cheques_banco = Trim(xmlDocNode.Item("CHEQUE-PROPIO").InnerXml)

            cheques_otros_bancos = Trim(xmlDocNode.Item("CHEQUES-O-BANCOS").InnerXml)
            NoCheque = Trim(xmlDocNode.Item("NO-CHEQUE-OTROS-BANCOS").InnerXml)

            ValorExen = Trim(xmlDocNode.Item("QN10-VALOR-EXENCION").InnerXml)
            NoExencion = Trim(xmlDocNode.Item("QN15-EXENCION").InnerXml)
            ' Only causa 1 and 7 carry a correlativo. Every other causa sends 0, which relleno
            ' later pads to ten zeros in the wire message.
            If (causa = 1 Or causa = 7) Then
                correlativo = Trim(xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO").InnerXml)
            Else
                correlativo = "0"
            End If
            valor = Trim(xmlDocNode.Item("QN10-VALOR").InnerXml)

            Agencia = xmlDoc.ChildNodes.Item(1).Attributes("agencia").InnerText
            ' The cashier id is cut to its first 4 characters, to fit the 4-character field in the
            ' payment message and the CDec-converted cajero column.
            cajero = Mid(xmlDoc.ChildNodes.Item(1).Attributes("cajero").InnerText, 1, 4)
            Dim vResults() As String
            vResults = Split(ManejoPagoLibre(Agencia, cajero, factura, correlativo, "", "C"), ";")
            NoPagoLibre = vResults(0)
            xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = NoPagoLibre

            fecha = Trim(xmlDocNode.Item("FECHA-FACTURA").InnerXml)
            Nombre = Trim(xmlDocNode.Item("NOMBRE").InnerXml)
            Direccion = Trim(xmlDocNode.Item("DIRECCION").InnerXml)
            ' Assigning 0.0 to a String stores its text form. The insert below therefore records
            ' saldo_anterior as 0 for a fresh payment; the real balance is written only by the
            ' update after the reply.
            SaldoAnterior = 0.0
            CargoMes = Trim(xmlDocNode.Item("CARGO-DEL-MES").InnerXml)
            Saldo = Trim(xmlDocNode.Item("SALDO-EEGSA").InnerXml)

            validacion = Trim(xmlDocNode.Item("VALIDACION").InnerXml)

            ' The exemption is later subtracted from cash, so it may not exceed it. For example,
            ' efectivo 100.00 with exemption 120.00 is rejected here.
            If CDbl(ValorExen) > CDbl(efectivo) Then
                jTellerCommon.addJTellerNodes(xmlDoc, 1, "VALOR DE EXENCION IVA MAYOR QUE VALOR DE EFECTIVO", "N", "0")
                Return xmlDoc.OuterXml
            End If
            ' NoExencion is compared with 0 as text, while ValorExen > 0 compares numerically. Any
            ' exemption amount therefore needs an exemption number.
            If ((NoExencion = "0") And (ValorExen > 0)) Then
                jTellerCommon.addJTellerNodes(xmlDoc, 1, "DEBE INGRESAR NÚMERO DE EXCENCIÓN CUANDO INGRESA UN VALOR", "N", "0")
                Return xmlDoc.OuterXml
            End If

            ' consultaEegsa puts '.' in NO-CHEQUE-OTROS-BANCOS. A payment with other-bank cheques
            ' is refused while that placeholder, or an empty value, is still there.
            If cheques_otros_bancos <> 0 Then
                If (Trim(NoCheque) = ".") Or (Trim(NoCheque) = "") Then
                    jTellerCommon.addJTellerNodes(xmlDoc, 1, "POR FAVOR INGRESE EL NÚMERO DE CHEQUE DE OTRO BANCO.", "N", "0")
                    Return xmlDoc.OuterXml
                End If
            End If

            Dim rechequelyr As String = ""

            ' rechequelyr becomes the last argument of addJTellerNodes on success. The value 0
            ' means no extra note; otherwise it carries the warning for own-bank or other-bank
            ' cheques of 25,000.00 or more.
            If (CDec(cheques_banco) >= 25000 Or CDec(cheques_otros_bancos) >= 25000) Then
                rechequelyr = "Para pagos con cheques mayores o iguales a Q. 25,000.00, para la Empresa Eléctrica únicamente se debe aceptar cheques de caja."
            Else
                rechequelyr = "0"
            End If

            ' causa 7 always gets the offline-application note, appended after the cheque note
            ' when there is one.
            If causa = "7" Then
                If rechequelyr = "0" Then
                    rechequelyr = "Transaccion aplicada fuera de linea."
                Else
                    rechequelyr = rechequelyr + " Transaccion aplicada fuera de linea."
                End If
            End If

            Dim rowLocal As DataRow
            Dim MsgLocal As String = ""
            Dim mntstate As String

            ' Fetches today's unreversed rows for this invoice and agency with estado 10, 20 or 0.
            ' The lookup also increments each row's producto counter, which feeds the conteo test
            ' below, and any exception it rethrows lands in this method's Catch.
            Dim dtLocalPago As DataTable = ConsultaPagoLocal(factura, Agencia)


            If dtLocalPago.Rows.Count > 0 Then
                ' Rows are checked in table order, and the first row that matches a branch decides
                ' the outcome. Rows matching no branch are skipped.
                For Each rowLocal In dtLocalPago.Rows
                    MsgLocal = rowLocal("mensaje_respuesta_pago")
                    ' This method writes estado 10 on confirmation and in the ERROR fallback
                    ' below. If every amount matches, the earlier answer is replayed from the
                    ' stored reply instead of sending again. Stored efectivo is net of the
                    ' exemption, hence the subtraction in the comparison.
                    If (rowLocal("estado")) = 10 Then
                        If rowLocal("total_operacion") = CDbl(valor) _
                            AndAlso rowLocal("efectivo") = CDec(efectivo) - CDec(ValorExen) _
                            AndAlso rowLocal("cheques_banco") = CDbl(cheques_banco) _
                            AndAlso rowLocal("cheques_otros_bancos") = CDbl(cheques_otros_bancos) _
                            AndAlso rowLocal("exencion_iva") = CDbl(ValorExen) Then
                            ' Uses the same offsets as a live reply: contador at 14 (10
                            ' characters), name at 44 (35), address at 79 (40), and three 13-digit
                            ' amounts in cents at 119, 132 and 145. For example, 0000000012550
                            ' divided by 100 gives 125.5.
                            Nombre = Mid(MsgLocal, 44, 35)
                            Direccion = Mid(MsgLocal, 79, 40)
                            contador = Mid(MsgLocal, 14, 10)
                            SaldoAnterior = CDbl(Mid(MsgLocal, 119, 13)) / 100
                            CargoMes = CDbl(Mid(MsgLocal, 132, 13)) / 100
                            Saldo = CDbl(Mid(MsgLocal, 145, 13)) / 100

                            ' Name and address are written as CDATA sections through InnerXml, so
                            ' characters such as & or < in them do not break the document.
                            xmlDocNode.Item("NOMBRE").InnerXml = "<![CDATA[ " & Nombre & "]]>"
                            xmlDocNode.Item("DIRECCION").InnerXml = "<![CDATA[ " & Direccion & "]]>"
                            xmlDocNode.Item("CONTADOR-EEGSA").InnerXml = contador

                            xmlDocNode.Item("SALDO-ANTERIOR").InnerXml = SaldoAnterior
                            xmlDocNode.Item("CARGO-DEL-MES").InnerXml = CargoMes
                            xmlDocNode.Item("SALDO-EEGSA").InnerXml = Saldo
                            xmlDocNode.Item("FECHA-FACTURA").InnerXml = " "
                            xmlDocNode.Item("SECUENCIA").InnerXml = Trim(rowLocal("secuencial"))
                            log(System.Configuration.ConfigurationSettings.AppSettings.Get("PathlogMonitorEEGSA") & horario & ".txt", Now() & "- [RECUPERACION] - No. Factura: " & factura & " - Secuencial:" & Trim(rowLocal("secuencial")))
                            jTellerCommon.addJTellerNodes(xmlDoc, 0, "", "S", rechequelyr)
                            Return xmlDoc.InnerXml
                        Else
                            mntstate = ""
                            ' Any amount difference against a confirmed row is refused. The
                            ' message shows the previously recorded total formatted with n2, which
                            ' gives grouping separators and two decimals.
                            mntstate = String.Format("YA EXISTE UNA SOLICITUD DE PAGO CON OTROS VALORES DE OPERACIÓN. EL MONTO TOTAL A OPERAR ES: {0:n2}", rowLocal("total_operacion"))
                            log(System.Configuration.ConfigurationSettings.AppSettings.Get("PathlogMonitorEEGSA") & horario & ".txt", Now() & "- [ERROR] - No. Factura: " & factura & " - Mensaje: " & mntstate)
                            jTellerCommon.addJTellerNodes(xmlDoc, 1, mntstate, "N", "0")
                            Return xmlDoc.OuterXml
                        End If
                        'Pago ya operado del mismo cajero y de la misma agencia
                    ElseIf ((rowLocal("estado") = 0) And Not Trim(rowLocal("fecha_pago_formateado")) = "") Then

                        ' Reached for a row with estado 0 and a non-empty fecha_pago_formateado.
                        ' The invoice counts as already paid and the request is refused.
                        log(System.Configuration.ConfigurationSettings.AppSettings.Get("PathlogMonitorEEGSA") & horario & ".txt", Now() & "- [ERROR PAGO] - No. Factura: " & factura & " - PAGO YA OPERADO ANTERIORMENTE")

                        jTellerCommon.addJTellerNodes(xmlDoc, 1, "PAGO YA OPERADO ANTERIORMENTE.", "N", "0")
                        Return xmlDoc.OuterXml
                        'Pago enviado anteriormente con el mismo cajero y la misma agencia
                    ElseIf rowLocal("estado") = 20 And rowLocal("conteo") < 7 Then
                        ' estado 20 is the value written at insert, so the row is a payment still
                        ' waiting for a reply. conteo is the producto count read before
                        ' ConsultaPagoLocal incremented it, so the row blocks the request while
                        ' fewer than 7 earlier lookups were counted. After that the row no longer
                        ' matches, and unless another row decides, a new payment is sent. The
                        ' two-second sleep makes each blocked attempt take at least that long.
                        log(System.Configuration.ConfigurationSettings.AppSettings.Get("PathlogMonitorEEGSA") & horario & ".txt", Now() & "- [ERROR PAGO] - No. Factura: " & factura & " - NO EXISTE RESPUESTA DE EEGSA, FAVOR INTENTE NUEVAMENTE")
                        System.Threading.Thread.Sleep(2000)
                        jTellerCommon.addJTellerNodes(xmlDoc, 1, "NO EXISTE RESPUESTA DE EEGSA, FAVOR INTENTE NUEVAMENTE.", "N", "0")
                        Return xmlDoc.OuterXml
                    End If
                Next
            End If
            'Validamos los datos

            efectivo = CStr(CDbl(efectivo) - CDbl(ValorExen))
            Dim dif As Double

            ' efectivo was just reduced by the exemption, and that net value is both sent and
            ' stored. The total must equal net cash plus exemption plus both cheque amounts,
            ' rounded to cents. For example, valor 150.00 with efectivo 100.00, exemption 10.00
            ' and own cheque 50.00 gives net cash 90.00, and 90 + 10 + 50 + 0 = 150, so the
            ' payment proceeds.
            If (Math.Round(CDbl(valor), 2) <> Math.Round(CDbl(efectivo) + CDbl(ValorExen) + CDbl(cheques_banco) + CDbl(cheques_otros_bancos), 2)) Then
                jTellerCommon.addJTellerNodes(xmlDoc, 1, "EL DETALLE DEL PAGO NO CUADRA CON EL TOTAL INGRESADO.", "N", "0")
                Return xmlDoc.OuterXml
            End If

            'Enviamos el pago a EEGSA

            putMessageData = "292" _
                          + relleno(12 - Len(Trim(factura)), "0") _
                          + Trim(factura) _
                            + "0" _
                            + Trim(TipoPago) _
                          + "44" _
                          + relleno(4 - Len(Trim(Agencia)), "0") + Trim(Agencia) _
                          + relleno(4 - Len(Trim(cajero)), "0") + Trim(cajero) _
                          + FechaANSI(Now, True)

            ' The message begun above is fixed-width: 292, the invoice zero-padded to 12, 0, the
            ' payment type, 44, agency and cashier zero-padded to 4 each, and a 14-digit
            ' timestamp. Next come net cash, own-bank cheques, other-bank cheques and the
            ' exemption, each in cents and zero-padded to 13. For instance, 125.50 becomes 12550
            ' and then 0000000012550.
            putMessageData = putMessageData + relleno(13 - Len(CantidadSinDecimales(Trim(efectivo))), "0") _
                                + CantidadSinDecimales(Trim(efectivo))
            putMessageData = putMessageData + relleno(13 - Len(CantidadSinDecimales(Trim(cheques_banco))), "0") _
                            + CantidadSinDecimales(Trim(cheques_banco))
            putMessageData = putMessageData + relleno(13 - Len(CantidadSinDecimales(Trim(cheques_otros_bancos))), "0") _
                            + CantidadSinDecimales(Trim(cheques_otros_bancos))

            putMessageData = putMessageData + relleno(13 - Len(CantidadSinDecimales(Trim(ValorExen))), "0") _
                            + CantidadSinDecimales(Trim(ValorExen))

            ' The exemption number is right-aligned in 15 spaces and the cheque number is
            ' zero-padded to 12. relleno adds nothing for a zero or negative count, so a value
            ' longer than its field widens the message instead of being cut.
            putMessageData = putMessageData + Space(15 - Len(Trim(NoExencion))) + Trim(NoExencion) _
                            + relleno(12 - Len(Trim(NoCheque)), "0") + Trim(NoCheque)

            ' Closes with the total in cents padded to 13, then NoPagoLibre without padding, then
            ' the correlativo padded to 10. The length of NoPagoLibre therefore shifts the
            ' position of the correlativo field.
            putMessageData = putMessageData + relleno(13 - Len(CantidadSinDecimales(Trim(valor))), "0") _
                          + CantidadSinDecimales(Trim(valor)) _
                          + Trim(NoPagoLibre) _
                          + relleno(10 - Len(Trim(correlativo)), "0") + Trim(correlativo)

            ' Single quotes are removed from the name before it is stored with the row.
            Nombre = Replace(Nombre, "'", "")
            ' SECUENCIAL, distinct from SECUENCIA, names a row from an earlier attempt. When it is
            ' non-zero, no message is sent: that row is marked estado 77 with the retry text, and
            ' success is returned with the cheque note. CLng requires the node to hold a number.
            SecuencialRecuperacion = CLng(xmlDocNode.Item("SECUENCIAL").InnerXml)


            ' Opening here, after all validation, means the rejections above never open this
            ' connection.
            sqlcnEegsa.Open()
            'checar si es envio del log a la tabla.
            If SecuencialRecuperacion <> 0 Then
                'Verificar no pago libre recuperado
                cmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = 77,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = 'PROCESADO POR REINTENTO' where secuencial = " _
                                                & CStr(SecuencialRecuperacion)
                cmdEegsaBv.ExecuteNonQuery()
                jTellerCommon.addJTellerNodes(xmlDoc, 0, "", "S", rechequelyr)
                Return xmlDoc.InnerXml
            End If


            ' The row is inserted with estado 20 and the full wire message before anything is
            ' queued. A request interrupted after the put therefore still leaves a pending row
            ' that ConsultaPagoLocal finds on the next attempt. Consultation, payment and send
            ' times all come from the server clock, and no_cheque is stored as 0.
            putMessageCommand = "insert into cob_remesas..bv_pagos_eegsa" _
                                + "(secuencial,correlativo,no_factura,fecha_factura,nombre,direccion,saldo_anterior,cargos_mes,saldo,tipo_documento,agencia,cajero,fecha_consulta,fecha_pago,efectivo,cheques_banco,cheques_otros_bancos,exencion_iva,no_exencion,no_cheque,total_operacion,estado,pago_libre,fecha_envio_pago,mensaje_envio_pago)" _
                                + " values(@secuencial,@correlativo," _
                                    + "@no_factura," _
                                    + "@fecha_factura," _
                                    + "@nombre," _
                                    + "@direccion," _
                                    + "@saldo_anterior," _
                                    + "@cargos_mes," _
                                    + "@saldo," _
                                    + "@tipo_documento," _
                                    + "@agencia," _
                                    + "@cajero," _
                                    + "getdate()" + "," _
                                    + "getdate()" + "," _
                                    + "@efectivo," _
                                    + "@cheques_banco," _
                                    + "@cheques_otros_bancos," _
                                    + "@exencion_iva," _
                                    + "@no_exencion" + "," _
                                    + "0" + "," _
                                    + "@total_operacion," _
                                    + "20" + "," _
                                    + "@pago_libre," _
                                    + "getdate()" + "," _
                                    + "@mensaje_envio_pago)"

            cmdEegsaBv.CommandText = putMessageCommand
            ' Numeric columns are bound through CDec, so a non-numeric correlativo, agency or
            ' cashier raises here and ends in the Catch block before anything is queued.
            cmdEegsaBv.Parameters.Add("@secuencial", secuencial)
            cmdEegsaBv.Parameters.Add("@correlativo", CDec(correlativo))
            cmdEegsaBv.Parameters.Add("@no_factura", CDec(factura))
            cmdEegsaBv.Parameters.Add("@fecha_factura", fecha)
            cmdEegsaBv.Parameters.Add("@nombre", Nombre)
            cmdEegsaBv.Parameters.Add("@direccion", Direccion)
            cmdEegsaBv.Parameters.Add("@saldo_anterior", CDec(SaldoAnterior))
            cmdEegsaBv.Parameters.Add("@cargos_mes", CDec(CargoMes))
            cmdEegsaBv.Parameters.Add("@saldo", CDec(Saldo))
            cmdEegsaBv.Parameters.Add("@tipo_documento", CDec(TipoPago))
            cmdEegsaBv.Parameters.Add("@agencia", CDec(Agencia))
            cmdEegsaBv.Parameters.Add("@cajero", CDec(cajero))
            cmdEegsaBv.Parameters.Add("@efectivo", CDec(efectivo))
            cmdEegsaBv.Parameters.Add("@cheques_banco", CDec(cheques_banco))
            cmdEegsaBv.Parameters.Add("@cheques_otros_bancos", CDec(cheques_otros_bancos))
            cmdEegsaBv.Parameters.Add("@exencion_iva", CDec(ValorExen))
            cmdEegsaBv.Parameters.Add("@no_exencion", NoExencion)
            cmdEegsaBv.Parameters.Add("@total_operacion", CDec(valor))
            cmdEegsaBv.Parameters.Add("@pago_libre", CDec(NoPagoLibre))
            cmdEegsaBv.Parameters.Add("@mensaje_envio_pago", putMessageData)
            cmdEegsaBv.ExecuteNonQuery()
            ' The parameters are cleared because the same command object is reused for the estado
            ' update after the reply.
            cmdEegsaBv.Parameters.Clear()

            ' PutMessage returns the text 1 on success. The sequence number is passed as the id
            ' here and again to GetMessage when polling.
            putMessageID = destinatariohost.PutMessage(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), ("EEGSA"), Trim(secuencial), putMessageData)

            If putMessageID = "1" Then
                Dim conterr As Integer = 0
                respBVData = "-1"
                ' Polls up to NoIntentosEEGSA times, sleeping TiempoEsperaEEGSA seconds before
                ' each read, while the reply is still the initial -1 or starts with ERROR. With 5
                ' tries and 3 seconds the request can wait 15 seconds. With 0 tries the loop never
                ' runs and respBVData stays -1.
                Do While conterr < CDbl(System.Configuration.ConfigurationSettings.AppSettings.Get("NoIntentosEEGSA")) And (respBVData = "-1" Or Mid(respBVData, 1, 5) = "ERROR")
                    System.Threading.Thread.Sleep(CDbl(System.Configuration.ConfigurationSettings.AppSettings.Get("TiempoEsperaEEGSA")) * 1000)

                    ' jTellerParamListLen is passed to the queue helper's GetMessage and then used
                    ' as the length for Mid. The checks further down also use it to locate the
                    ' last four characters, which hold the result code.
                    respBVData = Mid(destinatariohost.GetMessage(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), ("EEGSA"), CStr(secuencial), jTellerParamListLen), 1, jTellerParamListLen)
                    conterr += 1
                Loop

                Dim myThreadq As System.Threading.Thread = Nothing
                log(System.Configuration.ConfigurationSettings.AppSettings.Get("PathlogMonitorEEGSA") & horario & ".txt", Now() & " - secuencial: " & Trim(secuencial) & " - resultado: " & respBVData)

                ' SECUENCIA carries the sequence number back to the teller, and ReversionEegsa
                ' reads it to find the row and tag its reversal message. Branches that fail reset
                ' it to a space.
                xmlDocNode.Item("SECUENCIA").InnerXml = Trim(secuencial)
                'Si la BV no genera time-out
                If Mid(respBVData, 1, 3).Trim() <> "1" And Mid(respBVData, 1, 5) <> "ERROR" And respBVData <> "-1" Then
                    If NoPagoLibre = "1" Then

                        ' vResults(1) holds name, address, contador, previous balance, month
                        ' charges and balance as six '/'-separated parts, the same layout
                        ' MontoRecuperacion builds below.
                        Dim arrDatosVolver() As String = vResults(1).Split("/")

                        Nombre = arrDatosVolver(0)
                        Direccion = arrDatosVolver(1)
                        contador = arrDatosVolver(2)
                        SaldoAnterior = arrDatosVolver(3)
                        CargoMes = arrDatosVolver(4)
                        Saldo = arrDatosVolver(5)
                    Else
                        ' Uses the same offsets and the same cents-to-units division as the local
                        ' replay above.
                        Nombre = Mid(respBVData, 44, 35)
                        Direccion = Mid(respBVData, 79, 40)
                        contador = Mid(respBVData, 14, 10)
                        SaldoAnterior = CDbl(Mid(respBVData, 119, 13)) / 100
                        CargoMes = CDbl(Mid(respBVData, 132, 13)) / 100
                        Saldo = CDbl(Mid(respBVData, 145, 13)) / 100
                    End If

                    ' Slashes are stripped from name and address, so splitting this string on '/'
                    ' later yields exactly six parts.
                    MontoRecuperacion = String.Format("{0}/{1}/{2}/{3}/{4}/{5}", Nombre.Replace("/", ""), Direccion.Replace("/", ""), contador, SaldoAnterior, CargoMes, Saldo)

                    xmlDocNode.Item("NOMBRE").InnerXml = "<![CDATA[ " & Nombre & "]]>"
                    xmlDocNode.Item("DIRECCION").InnerXml = "<![CDATA[ " & Direccion & "]]>"
                    xmlDocNode.Item("CONTADOR-EEGSA").InnerXml = contador
                    xmlDocNode.Item("SALDO-ANTERIOR").InnerXml = SaldoAnterior
                    xmlDocNode.Item("CARGO-DEL-MES").InnerXml = CargoMes
                    xmlDocNode.Item("SALDO-EEGSA").InnerXml = Saldo
                    xmlDocNode.Item("FECHA-FACTURA").InnerXml = " "

                Else
                    ' Without a usable reply the customer fields are emptied. The update branches
                    ' that use UpdateTabla then store empty text and zero balances.
                    Nombre = ""
                    Direccion = ""
                    contador = ""
                    SaldoAnterior = "0.00"
                    CargoMes = "0.00"
                    Saldo = "0.00"
                    xmlDocNode.Item("NOMBRE").InnerXml = " "
                    xmlDocNode.Item("DIRECCION").InnerXml = " "
                    xmlDocNode.Item("SALDO-ANTERIOR").InnerXml = "0.00"
                    xmlDocNode.Item("CARGO-DEL-MES").InnerXml = "0.00"
                    xmlDocNode.Item("SALDO-EEGSA").InnerXml = "0.00"
                    xmlDocNode.Item("CONTADOR-EEGSA").InnerXml = " "
                    xmlDocNode.Item("FECHA-FACTURA").InnerXml = " "
                End If

                ' UpdateTabla is the SET fragment for the customer data. Every update that
                ' includes it must be followed by AgregarParametrosTabla, so that its six
                ' placeholders are bound.
                UpdateTabla = "contador = @contador,nombre=@nombre,direccion=@direccion, saldo_anterior = @saldo_anterior, cargos_mes = @cargos_mes, saldo = @saldo,"
                ' For a pago libre, the store is called in mode P once the put has succeeded,
                ' whatever reply came back.
                If NoPagoLibre = "1" Then
                    ManejoPagoLibre(Agencia, cajero, factura, correlativo, "", "P")
                End If

                ' A reply whose first three characters trim to 1 is treated as no queue
                ' connection. The row gets estado 99 and the teller gets an error.
                If Mid(respBVData, 1, 3).Trim() = "1" Then

                    cmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = 99,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = 'NO EXISTE CONEXIÓN MQ' where secuencial = " _
                                            & secuencial
                    cmdEegsaBv.ExecuteNonQuery()
                    jTellerCommon.addJTellerNodes(xmlDoc, 1, "NO HAY CONEXIÓN CON EEGSA", "N", "0")

                    If CBool(ConfigurationSettings.AppSettings.Get("EnviaCorreoEEGSA")) Then
                        ' The notification mail is sent only when EnviaCorreoEEGSA parses as true,
                        ' and it includes the raw reply.
                        SendMail("CONEXION EEGSA", "Problema de comunicacion con EEGSA, por favor verifique." & vbCrLf & respBVData)
                    End If

                    'Si la BV confirma el pago
                ElseIf ((Mid(respBVData, 1, 3) = "293" And Mid(respBVData, jTellerParamListLen - 3, 4) = "0000")) Then
                    ' Confirmation requires the prefix 293 and last four characters of 0000. The
                    ' row gets estado 10 with the customer data and the raw reply, with single
                    ' quotes removed; the local replay check above later reads that stored text.
                    cmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET " + UpdateTabla + " estado = 10,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje where secuencial = " _
                                            & secuencial
                    AgregarParametrosTabla(cmdEegsaBv, contador, Nombre, Direccion.Replace("'", Chr(34)), SaldoAnterior, CargoMes, Saldo)
                    cmdEegsaBv.Parameters.Add("@mensaje", respBVData.Replace("'", ""))
                    cmdEegsaBv.ExecuteNonQuery()
                    jTellerCommon.addJTellerNodes(xmlDoc, 0, "", "S", rechequelyr)
                ElseIf respBVData = "-1" Then
                    ' No reply after all polls. The row stays at estado 20 and SECUENCIA is
                    ' cleared, so the pending-row check holds the next attempts until the count
                    ' reaches 7.
                    xmlDocNode.Item("SECUENCIA").InnerXml = " "
                    jTellerCommon.addJTellerNodes(xmlDoc, 1, "NO EXISTE RESPUESTA DE EEGSA, FAVOR INTENTE NUEVAMENTE.", "N", "0")
                Else
                    ' An ERROR reply after all retries. For any payment type other than 7, a 304
                    ' message is queued, built with the payment layout except that NoPagoLibre is
                    ' left out. The row is then marked estado 10 and ESTADO-A-IMPRIMIR gets the
                    ' OFF text, so the teller sees success.
                    If (Mid(respBVData, 1, 5) = "ERROR") Then
                        If (TipoPago <> 7) Then
                            tmp_tmp_comando = "304" + _
                            relleno(12 - Len(Trim(factura)), "0") + _
                            Trim(factura) + _
                                "0" + _
                                Trim(TipoPago) + _
                            "44" + _
                            relleno(4 - Len(Trim(Agencia)), "0") + Trim(Agencia) + _
                            relleno(4 - Len(Trim(cajero)), "0") + Trim(cajero) + _
                                FechaANSI(Now, True)


                            tmp_tmp_comando = tmp_tmp_comando + relleno(13 - Len(CantidadSinDecimales(Trim(efectivo))), "0") + _
                                            CantidadSinDecimales(Trim(efectivo))
                            tmp_tmp_comando = tmp_tmp_comando + relleno(13 - Len(CantidadSinDecimales(Trim(cheques_banco))), "0") + _
                                                CantidadSinDecimales(Trim(cheques_banco))
                            tmp_tmp_comando = tmp_tmp_comando + relleno(13 - Len(CantidadSinDecimales(Trim(cheques_otros_bancos))), "0") + _
                                                CantidadSinDecimales(Trim(cheques_otros_bancos))

                            tmp_tmp_comando = tmp_tmp_comando + relleno(13 - Len(CantidadSinDecimales(Trim(ValorExen))), "0") + _
                                CantidadSinDecimales(Trim(ValorExen))
                            tmp_tmp_comando = tmp_tmp_comando + Space(15 - Len(Trim(NoExencion))) + Trim(NoExencion) + _
                                relleno(12 - Len(Trim(NoCheque)), "0") + Trim(NoCheque)

                            tmp_tmp_comando = tmp_tmp_comando + relleno(13 - Len(CantidadSinDecimales(Trim(valor))), "0") + CantidadSinDecimales(Trim(valor)) + _
                                relleno(10 - Len(Trim(correlativo)), "0") + Trim(correlativo)

                            ' tmp_reversa holds the PutMessage status, not a reply, and that
                            ' status is what gets stored as mensaje_respuesta_pago.
                            tmp_reversa = destinatariohost.PutMessage(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), ("EEGSA"), Trim(secuencial), tmp_tmp_comando)

                            ' The row gets estado 10 even though no confirmation arrived. The
                            ' customer fields, emptied in this branch, are bound through
                            ' AgregarParametrosTabla.
                            cmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = 10," + UpdateTabla + "fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje where secuencial = " + CStr(secuencial)
                            AgregarParametrosTabla(cmdEegsaBv, contador, Nombre, Direccion.Replace("'", Chr(34)), SaldoAnterior, CargoMes, Saldo)
                            cmdEegsaBv.Parameters.Add("@mensaje", tmp_reversa.Replace("'", ""))
                            cmdEegsaBv.ExecuteNonQuery()

                            xmlDocNode.Item("ESTADO-A-IMPRIMIR").InnerXml = "EEGSA: OFF"
                            jTellerCommon.addJTellerNodes(xmlDoc, 0, "", "S", rechequelyr)
                        Else

                            ' For payment type 7, the 294 message is queued instead, with the same
                            ' layout ReversionEegsa sends: invoice, 0, type and total in cents.
                            tmp_tmp_comando = "294" + _
                            relleno(12 - Len(Trim(factura)), "0") + _
                            Trim(factura) + _
                                "0" + _
                                Trim(TipoPago)

                            tmp_tmp_comando = tmp_tmp_comando + relleno(13 - Len(CantidadSinDecimales(Trim(valor))), "0") + CantidadSinDecimales(Trim(valor))
                            tmp_reversa = destinatariohost.PutMessage(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), ("EEGSA"), Trim(secuencial), tmp_tmp_comando)

                            ' The row gets estado -2 with the put status as its message, and the
                            ' teller is told there is no connection.
                            cmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = -2,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje where secuencial = " _
                                                    & secuencial
                            cmdEegsaBv.Parameters.Add("@mensaje", tmp_reversa.Replace("'", ""))

                            cmdEegsaBv.ExecuteNonQuery()
                            jTellerCommon.addJTellerNodes(xmlDoc, 1, "NO HAY CONEXIÓN CON EEGSA", "N", "0")
                        End If
                    ElseIf Mid(respBVData, jTellerParamListLen - 3, 4) = "0013" Then
                        'mala con reversa.
                        cmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = 5," + UpdateTabla + "fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje where secuencial = " _
                                            & secuencial
                        AgregarParametrosTabla(cmdEegsaBv, contador, Nombre, Direccion.Replace("'", Chr(34)), SaldoAnterior, CargoMes, Saldo)
                        cmdEegsaBv.Parameters.Add("@mensaje", respBVData)
                        cmdEegsaBv.ExecuteNonQuery()

                        xmlDocNode.Item("SECUENCIA").InnerXml = " "

                        If causa = "1" Then
                            ManejoPagoLibre(Agencia, cajero, factura, correlativo, MontoRecuperacion, "I")

                            jTellerCommon.addJTellerNodes(xmlDoc, 1, "FACTURA NO EXISTE, INGRESE EL NÚMERO DE REFERENCIA BANCOS EN LA CASILLA NÚMERO DE FACTURA. INGRESE NUEVAMENTE LOS DATOS CORRECTOS.", "N", "0")
                        ElseIf causa = "3" Or causa = "4" Or causa = "5" Or causa = "6" Then
                            jTellerCommon.addJTellerNodes(xmlDoc, 1, "FUERA DE RANGO", "N", "0")
                        Else
                            jTellerCommon.addJTellerNodes(xmlDoc, 1, "FACTURA NO EXISTE, INGRESE EL NÚMERO DE REFERENCIA BANCOS EN LA CASILLA NÚMERO DE FACTURA.", "N", "0")
                        End If
                        If causa <> "1" Then
                            ManejoPagoLibre(Agencia, cajero, factura, correlativo, MontoRecuperacion, "I")
                            jTellerCommon.addJTellerNodes(xmlDoc, 1, "FACTURA NO EXISTE. INGRESE NUEVAMENTE LOS DATOS CORRECTOS.", "N", "0")
                        End If

                    ElseIf Mid(respBVData, jTellerParamListLen - 3, 4) = "0015" Then
                        'mala con reversa.
                        cmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = 5,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje where secuencial = " _
                                            & secuencial
                        ' Codes 0015, 0025 and 0075 set estado 5 and store the raw reply without
                        ' customer data, each with its own teller message.
                        cmdEegsaBv.Parameters.Add("@mensaje", respBVData)
                        cmdEegsaBv.ExecuteNonQuery()
                        xmlDocNode.Item("SECUENCIA").InnerXml = " "
                        jTellerCommon.addJTellerNodes(xmlDoc, 1, "FACTURA NO CORRESPONDE A CONTRATO INGRESADO", "N", "0")
                    ElseIf Mid(respBVData, jTellerParamListLen - 3, 4) = "0025" Then
                        cmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = 5,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje where secuencial = " _
                                            & secuencial
                        cmdEegsaBv.Parameters.Add("@mensaje", respBVData)
                        cmdEegsaBv.ExecuteNonQuery()
                        xmlDocNode.Item("SECUENCIA").InnerXml = " "
                        jTellerCommon.addJTellerNodes(xmlDoc, 1, "CHEQUE RECHAZADO ACEPTAR UNICAMENTE EFECTIVO O CHEQUE DE CAJA", "N", "0")
                    ElseIf Mid(respBVData, jTellerParamListLen - 3, 4) = "0050" Then
                        cmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET " + UpdateTabla + " estado = 5,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje where secuencial = " _
                                        & secuencial
                        ' Code 0050 means the amount differs: estado 5 with the customer data. For
                        ' causa 1 the recovery string is stored in mode I, so the next attempt's
                        ' mode C lookup can come back as pago libre.
                        AgregarParametrosTabla(cmdEegsaBv, contador, Nombre, Direccion.Replace("'", Chr(34)), SaldoAnterior, CargoMes, Saldo)
                        cmdEegsaBv.Parameters.Add("@mensaje", respBVData)
                        cmdEegsaBv.ExecuteNonQuery()
                        xmlDocNode.Item("SECUENCIA").InnerXml = " "

                        If causa = "1" Then
                            ManejoPagoLibre(Agencia, cajero, factura, correlativo, MontoRecuperacion, "I")
                            Dim auxMen As String
                            auxMen = ""
                            ' The current saldo is shown right-aligned in 10 characters under the
                            ' mismatch message.
                            auxMen = auxMen & "SALDO ACTUAL: " & Saldo.PadLeft(10)
                            jTellerCommon.addJTellerNodes(xmlDoc, 1, "MONTO NO COINCIDE CON REGISTRADO EN EEGSA. SI LO VUELVE A PROCESAR SE ENVIARÁ COMO PAGO LIBRE" & vbCrLf & auxMen, "N", "0")
                        Else
                            jTellerCommon.addJTellerNodes(xmlDoc, 1, "MONTO NO COINCIDE CON REGISTRADO EN EEGSA.", "N", "0")
                        End If

                    ElseIf Mid(respBVData, jTellerParamListLen - 3, 4) = "0075" Then
                        cmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = 5,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje where secuencial = " _
                                            & secuencial
                        cmdEegsaBv.Parameters.Add("@mensaje", respBVData)
                        cmdEegsaBv.ExecuteNonQuery()
                        xmlDocNode.Item("SECUENCIA").InnerXml = " "
                        jTellerCommon.addJTellerNodes(xmlDoc, 1, "PAGO FUERA DE HORARIO", "N", "0")
                    End If
                End If

            Else
                ' PutMessage did not return 1, so nothing was queued, but the row inserted above
                ' stays at estado 20.
                xmlDocNode.Item("SECUENCIA").InnerXml = " "
                jTellerCommon.addJTellerNodes(xmlDoc, 1, "ERROR EN ENVIO DE PAGO A EEGSA", "N", "0")
            End If

            ' Every handled outcome returns here. A reply code not matched above adds no status
            ' node and leaves the row at estado 20.
            Return xmlDoc.OuterXml
        Catch ex As Exception
            ' Any exception, including conversion and database failures, clears SECUENCIA and logs
            ' the sequence and last reply to the daily file and the BU log. The exception text is
            ' returned as the status.
            xmlDocNode.Item("SECUENCIA").InnerXml = " "
            log(System.Configuration.ConfigurationSettings.AppSettings.Get("PathlogMonitorEEGSA") & horario & ".txt", Now() & " ERROR: - secuencial: " & Trim(secuencial) & " - resultado: " & respBVData)

            common.writeToBULog("Error pago EEGSA, message:" & ex.Message & ". StacTrace: " & ex.StackTrace)
            jTellerCommon.addJTellerNodes(xmlDoc, "1", ex.Message, "N", "0")
            Return xmlDoc.OuterXml
        Finally
            ' Runs for every return inside the Try, including the early validation returns.
            sqlcnEegsa.Close()
            cmdEegsaBv.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Undoes a payment made by PagoEegsa. It reads SECUENCIA and the invoice fields from the XML,
    ''' marks the row estado -20, and puts a 294 message tagged with the original sequence number.
    ''' It then polls for the reply and sets the row's final estado from it. Only a 295 reply with
    ''' 0000 in characters 4 to 7 counts as success (estado -10); the other decoded outcomes write
    ''' estado 0 with the reply or put status. causa 7 changes only the message shown for code 0013.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function ReversionEegsa(ByVal jTellerXml As String, ByVal causa As String) As String

        Dim sqlcnEegsa As Sybase.Data.AseClient.AseConnection
        Dim xmlDoc As System.Xml.XmlDocument
        Dim xmlDocNode As System.Xml.XmlNode
        Dim createdate As String
        Dim tmp_tmp_comando As String
        Dim reversa As String
        Dim secuencial As Integer
        Dim secuencia As String

        Dim putMessageData As String
        Dim respBVData As String
        Dim newcmdEegsaBv As Sybase.Data.AseClient.AseCommand
        Dim factura, TipoPago, valor, horario, validacion As String
        Dim jTellerParamListLen As Long
        Dim destinatariohost As New MQ.MQSERIES

        horario = FechaANSI(Now, False)

        sqlcnEegsa = New Sybase.Data.AseClient.AseConnection(ConfigurationSettings.AppSettings.Get("ConexionEEGSA"))

        newcmdEegsaBv = New Sybase.Data.AseClient.AseCommand
        xmlDoc = New System.Xml.XmlDocument
        xmlDoc.LoadXml(jTellerXml)

        Dim tmp_tmp_respuesta As String
        xmlDocNode = xmlDoc.ChildNodes.Item(1)


        newcmdEegsaBv.Connection = sqlcnEegsa

        Try

            ' Fills empty fields with the same placeholders PagoEegsa uses, and resets
            ' SALDO-ANTERIOR to 0.00 in the reply.
            If xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = "" Then
                xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = "0"
            End If

            If xmlDocNode.Item("CONTADOR-EEGSA").InnerXml = "" Then
                xmlDocNode.Item("CONTADOR-EEGSA").InnerXml = "0"
            End If

            If xmlDocNode.Item("NOMBRE").InnerXml = "" Then
                xmlDocNode.Item("NOMBRE").InnerXml = " "
            End If

            If xmlDocNode.Item("DIRECCION").InnerXml = "" Then
                xmlDocNode.Item("DIRECCION").InnerXml = " "
            End If

            If xmlDocNode.Item("FECHA-FACTURA").InnerXml = "" Then
                xmlDocNode.Item("FECHA-FACTURA").InnerXml = " "
            End If
            xmlDocNode.Item("SALDO-ANTERIOR").InnerXml = "0.00"

            ' SECUENCIA comes from the payment response. Assigning it to an Integer converts the
            ' text, so the blank that PagoEegsa leaves after a failed payment raises here and ends
            ' in the Catch block.
            secuencial = Trim(xmlDocNode.Item("SECUENCIA").InnerXml)
            factura = Trim(xmlDocNode.Item("QN12-NUMERO-DE-FACTURA").InnerXml)
            TipoPago = Trim(xmlDocNode.Item("QN02-TIPO-DE-PAGO").InnerXml)
            valor = Trim(xmlDocNode.Item("QN10-VALOR").InnerXml)
            validacion = Trim(xmlDocNode.Item("VALIDACION").InnerXml)

            ' The reversal message is 294, the invoice zero-padded to 12, 0, the payment type, and
            ' the total in cents padded to 13. For example, invoice 1234567, type 1 and 125.50
            ' give 294 + 000001234567 + 0 + 1 + 0000000012550.
            reversa = "294" + relleno(12 - Len(Trim(factura)), "0") + Trim(factura) + _
                            "0" + Trim(TipoPago)

            reversa = reversa + relleno(13 - Len(CantidadSinDecimales(Trim(valor))), "0") + _
            CantidadSinDecimales(Trim(valor))

            sqlcnEegsa.Open()
            ' The row is marked estado -20 with the reversal text before queuing. Setting
            ' mensaje_envio_reversa also hides the row from ConsultaPagoLocal and
            ' ConsultaLocalSaldo, which read only rows where it is null, whatever the reversal's
            ' outcome.
            newcmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = -20,fecha_envio_reversa = GETDATE(),mensaje_envio_reversa = @mensaje where secuencial = " _
                                + CStr(secuencial)
            newcmdEegsaBv.Parameters.Add("@mensaje", reversa)
            newcmdEegsaBv.ExecuteNonQuery()
            newcmdEegsaBv.Parameters.Clear()

            ' Uses the payment's own sequence number as the message id, so the reply is polled
            ' under that same id.
            putMessageData = destinatariohost.PutMessage(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), ("EEGSA"), Trim(secuencial), reversa)

            If putMessageData = "1" Then
                Dim conterr As Integer = 0
                respBVData = "-1"
                ' Same polling rule as the payment: up to NoIntentosEEGSA reads, TiempoEsperaEEGSA
                ' seconds apart, while the reply is -1 or starts with ERROR.
                Do While conterr < CDbl(System.Configuration.ConfigurationSettings.AppSettings.Get("NoIntentosEEGSA")) And (respBVData = "-1" Or (Mid(respBVData, 1, 5) = "ERROR"))
                    System.Threading.Thread.Sleep(CDbl(System.Configuration.ConfigurationSettings.AppSettings.Get("TiempoEsperaEEGSA")) * 1000)

                    respBVData = Mid(destinatariohost.GetMessage(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), ("EEGSA"), CStr(secuencial), jTellerParamListLen), 1, jTellerParamListLen)

                    conterr += 1
                Loop
                Dim myThreadq As System.Threading.Thread = Nothing
                'Respuesta BV tmp_reversa
                If (Mid(respBVData, 1, 5) <> "ERROR") And Mid(respBVData, 1, 3) = "295" Then
                    ' Only replies starting with 295 are decoded, and their result code is in
                    ' characters 4 to 7, unlike the payment reply, where it is the last four
                    ' characters. 0000 sets estado -10 with the raw reply and reports success.
                    If Mid(respBVData, 4, 4) = "0000" Then
                        newcmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = -10,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje where secuencial = " _
                                            & CStr(secuencial)
                        newcmdEegsaBv.Parameters.Add("@mensaje", respBVData)
                        newcmdEegsaBv.ExecuteNonQuery()
                        jTellerCommon.addJTellerNodes(xmlDoc, 0, "", "S", "0")
                    ElseIf Mid(respBVData, 4, 4) = "0013" And Not causa = 7 Then
                        ' Code 0013 means the host did not find the payment. The row returns to
                        ' estado 0, and causa 7 gets a different message from the other causas.
                        newcmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje where secuencial = " _
                                            & CStr(secuencial)
                        newcmdEegsaBv.Parameters.Add("@mensaje", respBVData)
                        newcmdEegsaBv.ExecuteNonQuery()
                        jTellerCommon.addJTellerNodes(xmlDoc, 1, "DATOS DE REVERSION NO ENCONTRADOS", "N", "0")
                    ElseIf (Mid(respBVData, 4, 4) = "0013" And causa = 7) Then
                        newcmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje where secuencial = " _
                                            & CStr(secuencial)
                        newcmdEegsaBv.Parameters.Add("@mensaje", respBVData)
                        newcmdEegsaBv.ExecuteNonQuery()
                        jTellerCommon.addJTellerNodes(xmlDoc, 1, "YA NO PUEDE ANULAR ESTA OPERACIÓN,  DEBE LLAMAR INMEDIATAMENTE A EEGSA 2420-4000 EXT. 2148 Ó 2141 PARA DETENER LA RECONEXIÓN Y ANULACIÓN DEL PAGO", "N", "0")
                    ElseIf (Mid(respBVData, 4, 4) = "0050") Then
                        ' Code 0050 is an amount mismatch. Like every rejection here, it puts the
                        ' row back to estado 0 with the raw reply.
                        newcmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje where secuencial = " _
                                            & CStr(secuencial)
                        newcmdEegsaBv.Parameters.Add("@mensaje", respBVData)
                        newcmdEegsaBv.ExecuteNonQuery()
                        jTellerCommon.addJTellerNodes(xmlDoc, 1, "MONTO NO COINCIDE EN REVERSION", "N", "0")
                    Else
                        newcmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje where secuencial = " _
                                            & CStr(secuencial)
                        newcmdEegsaBv.Parameters.Add("@mensaje", respBVData)
                        newcmdEegsaBv.ExecuteNonQuery()
                        jTellerCommon.addJTellerNodes(xmlDoc, 1, "REVERSION NO ACEPTADA EN EEGSA", "N", "0")
                    End If
                ElseIf Mid(respBVData, 1, 5) = "ERROR" Then
                    'No hay conexión.
                    newcmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje where secuencial = " _
                                        & CStr(secuencial)
                    ' An ERROR reply after the retries also sets estado 0. A reply that is -1 or
                    ' has any other prefix matches neither branch, so the row stays at -20 and no
                    ' status node is added.
                    newcmdEegsaBv.Parameters.Add("@mensaje", respBVData)
                    newcmdEegsaBv.ExecuteNonQuery()
                    jTellerCommon.addJTellerNodes(xmlDoc, 1, "ERROR EN RECEPCION DE REVERSION A EEGSA", "N", "0")
                End If
            Else
                ' A put failure sets estado 0 and stores the put status text as the reversal
                ' reply.
                newcmdEegsaBv.CommandText = "UPDATE cob_remesas..bv_pagos_eegsa SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje where secuencial = " _
                                        & CStr(secuencial)
                newcmdEegsaBv.Parameters.Add("@mensaje", putMessageData)
                newcmdEegsaBv.ExecuteNonQuery()
                jTellerCommon.addJTellerNodes(xmlDoc, 1, "ERROR EN ENVIO DE REVERSION A EEGSA", "N", "0")
            End If

            Return xmlDoc.OuterXml
        Catch ex As Exception
            ' Errors clear SECUENCIA and return the exception text; this method logs nothing on
            ' failure.
            xmlDocNode.Item("SECUENCIA").InnerXml = " "
            jTellerCommon.addJTellerNodes(xmlDoc, "1", ex.Message, "N", "0")
            Return xmlDoc.OuterXml
        Finally
            sqlcnEegsa.Close()
            newcmdEegsaBv.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Looks up an invoice on the remote host before payment. For causa 1 it sends a 290 query by
    ''' correlativo or contador. For causa 7 it first checks, with a correlativo query, that no
    ''' energy balance is open, then sends a 296 query by invoice. It parses the reply into the
    ''' customer and balance fields and builds a summary text. It also prepares the XML for
    ''' PagoEegsa: invoice and correlativo are copied into the -COPIA fields and the visible ones
    ''' blanked unless the code is 69, the other-bank cheque number gets '.', and SECUENCIA gets 0.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function consultaEegsa(ByVal jTellerXml As String, ByVal causa As String) As String
        Dim idx As Integer = 0
        Dim jTellerParamListLen As Long
        Dim jTellerParamListLen64 As Long
        Dim sqlcnBV As String = ""
        Dim tmp_tmp_comando As String
        Dim reversa As String
        Dim createdate As String
        Dim secuencial As Integer
        Dim respBVData As String
        Dim secuencia As String
        Dim secuencia64 As String
        Dim correlativo, factura, contador, efectivo, cheques, cheques_otros, val_exen, postergar_rec, no_exen As String
        Dim NoExencion, ValorExen As String
        Dim TipoPago, TipoEstado As String
        Dim Exencion As String
        Dim secuencial64 As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlDocNode As System.Xml.XmlNode
        Dim xmlDocNode65 As System.Xml.XmlNode
        Dim nombre As String
        Dim validacion As String
        Dim destinatariohost As New MQ.MQSERIES
        Dim Respuestabvcobro As String
        Dim RowTotal As String
        Dim resp As Integer
        Dim tempDataBV As String
        Dim code As String
        Dim agencia As Integer
        Dim cajero, horario As String
        Dim tmp_tmp_respuesta As String
        Dim HayError, NoEncontroFactura, FacturaEegsa As String
        Try

            horario = FechaANSI(Now, False)
            ' Unlike the other WebMethods, parsing happens inside the Try, so bad XML is reported
            ' through the Catch block.
            xmlDoc.LoadXml(jTellerXml)
            xmlDocNode = xmlDoc.ChildNodes.Item(1)

            Dim status_rec As Boolean = False
            Dim ValorIngresado As String = "0"
            Dim FacturaProceso As String

            correlativo = Trim(xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO").InnerXml)
            contador = Trim(xmlDocNode.Item("CONTADOR-EEGSA").InnerXml)
            factura = Trim(xmlDocNode.Item("QN12-NUMERO-DE-FACTURA").InnerXml)

            ' agencia is converted with CInt, so a non-numeric agency attribute lands in the Catch
            ' block.
            agencia = CInt(xmlDoc.ChildNodes.Item(1).Attributes("agencia").InnerText)
            cajero = Mid(xmlDoc.ChildNodes.Item(1).Attributes("cajero").InnerText, 1, 4)

            ' Agency 9999 may query by correlativo or by contador, but not both; 0 means not
            ' given.
            If agencia = 9999 AndAlso ((Not correlativo = "0") And (Not contador = "0")) Then
                common.llenarNodosParaEvitarNull(xmlDoc)
                jTellerCommon.addJTellerNodes(xmlDoc, "1", "DEBE INGRESAR SOLO UNA OPCION, CONTADOR O CORRELATIVO", "N", "")
                xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = "2"
                Return xmlDoc.InnerXml

            End If
            ' The typed invoice is kept in the -COPIA field, and the visible field becomes 0
            ' unless the code is 69. PagoEegsa's double-entry check then compares the re-typed
            ' invoice with this copy.
            xmlDocNode.Item("QN12-NUMERO-DE-FACTURA-COPIA").InnerXml = factura
            xmlDocNode.Item("QN12-NUMERO-DE-FACTURA").InnerXml = IIf(Trim(xmlDoc.ChildNodes.Item(1).Attributes("code").InnerText) = 69, factura, "0")

            ' An empty invoice becomes the placeholder 11111111, which passes the invoice checks
            ' below.
            If factura = "" Then
                'NO FACTURA
                factura = "11111111"
                status_rec = True
            End If

            ' The '.' placeholder makes PagoEegsa ask for a real cheque number whenever other-bank
            ' cheques are entered.
            xmlDocNode.Item("NO-CHEQUE-OTROS-BANCOS").InnerXml = "."

            ' SECUENCIA 0 means no payment yet. PagoEegsa overwrites it with the real sequence
            ' number.
            xmlDoc.ChildNodes.Item(1).Item("SECUENCIA").InnerXml = "0"

            ValorIngresado = xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml
            ' Only causa 1 and 7 are looked up. Any other causa returns at once: with code 69 as
            ' error status 998, otherwise as success with the correlativo fields zeroed. Both
            ' paths set PAGO-LIBRE to 2.
            If (causa <> 1) And (causa <> 7) Then
                If Trim(xmlDoc.ChildNodes.Item(1).Attributes("code").InnerText) <> 69 Then
                    common.llenarNodosParaEvitarNull(xmlDoc)
                    xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO").InnerXml = "0"
                    xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO-COPIA").InnerXml = "0"
                    jTellerCommon.addJTellerNodes(xmlDoc, "0", "", "S", "0")
                    xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = 2

                Else
                    common.llenarNodosParaEvitarNull(xmlDoc)
                    jTellerCommon.addJTellerNodes(xmlDoc, "998", "DEBE INGRESAR EL TIPO DE PAGO", "N", "DEBE INGRESAR EL TIPO DE PAGO")
                    xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = 2
                End If
                Return xmlDoc.InnerXml
            Else
                xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO-COPIA").InnerXml = correlativo
                xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO").InnerXml = IIf(Trim(xmlDoc.ChildNodes.Item(1).Attributes("code").InnerText) = 69, correlativo, "0")
            End If

            ' Here the invoice is compared as text, so only the exact string 0 is rejected.
            If factura = "0" Then
                'NO FACTURA
                common.llenarNodosParaEvitarNull(xmlDoc)
                jTellerCommon.addJTellerNodes(xmlDoc, "1", "", "N", "DEBE INGRESAR NUMERO DE FACTURA")
                xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = 2
                Return xmlDoc.InnerXml
            End If

            If (Len(factura) < 1 And causa = 1) Then
                common.llenarNodosParaEvitarNull(xmlDoc)
                jTellerCommon.addJTellerNodes(xmlDoc, "1", "", "N", "NUMERO DE FACTURA NO CORRESPONDE A FACTURA DE ENERGIA")
                xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = 2
                Return xmlDoc.InnerXml
            End If

            If (Len(factura) > 7 And causa = 7) Then
                common.llenarNodosParaEvitarNull(xmlDoc)
                jTellerCommon.addJTellerNodes(xmlDoc, "1", "", "N", "NUMERO DE FACTURA NO CORRESPONDE A FACTURA DE RECONEXION")
                xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = 2
                Return xmlDoc.InnerXml
            End If

            Dim Monto As String
            Dim respBVDate As String = ""
            Dim respCorData As String = ""
            Dim sqlConsultaEEGSA, RowNombre, RowDireccion As String

            ' The query uses the CONS_EEGSA sequence, which is separate from the one PagoEegsa
            ' takes.
            secuencial = destinatariohost.ObtenerSecuencial(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "CONS_EEGSA")

            ' causa 1 builds 290 + correlativo zero-padded to 10 + ten zeros. When correlativo is
            ' 0, it builds 290 + ten zeros + contador right-aligned in 10 spaces. causa 7 builds
            ' 296 + invoice zero-padded to 12. For correlativo 12345 the message is 290 +
            ' 0000012345 + 0000000000.
            If (causa = 1) Then
                If Not correlativo = "0" Then
                    sqlConsultaEEGSA = "290" + correlativo.Trim().PadLeft(10, "0") + "0".PadLeft(10, "0")
                Else
                    sqlConsultaEEGSA = "290" + "0".PadLeft(10, "0") + contador.Trim().PadLeft(10)
                End If
            ElseIf causa = 7 Then
                sqlConsultaEEGSA = "296" + factura.Trim().PadLeft(12, "0")
            End If

            ' For causa 7, a preliminary 290 query by correlativo runs under its own sequence
            ' number. Its reply is kept in tmp_tmp_respuesta for the correlativo comparison
            ' further down.
            If causa = 7 Then
                resp = destinatariohost.ObtenerSecuencial(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "CONS_EEGSA")
                tempDataBV = "290" & correlativo.Trim().PadLeft(10, "0") + "0".PadLeft(10, "0")
                respBVDate = destinatariohost.PutMessage(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), ("EEGSA"), CStr(resp), tempDataBV)

                If respBVDate = "1" Then
                    'Recibimos.---------------------------------------------------------------------------------------
                    Dim conterr1 As Integer = 0
                    tmp_tmp_respuesta = "-1"
                    Do While conterr1 < CDbl(System.Configuration.ConfigurationSettings.AppSettings.Get("NoIntentosEEGSA")) And (tmp_tmp_respuesta = "-1" Or (Mid(tmp_tmp_respuesta, 1, 5) = "ERROR"))
                        System.Threading.Thread.Sleep(CDbl(System.Configuration.ConfigurationSettings.AppSettings.Get("TiempoEsperaEEGSA")) * 1000)

                        tmp_tmp_respuesta = Mid(destinatariohost.GetMessage(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), ("EEGSA"), CStr(resp), jTellerParamListLen64), 1, jTellerParamListLen64)

                        conterr1 += 1
                    Loop
                    '------------------------------------------------------------------------------------------------------

                    Dim myThreadq2 As System.Threading.Thread = Nothing
                    Dim estadoresp64 As String = "0"
                    Dim TipoEstadoResp64 As String = "00"

                    ' Reads the 13-character balance at position 145. The first 11 characters go
                    ' through Val and CInt, and characters 12 and 13 are kept as decimals, so
                    ' 0000000012550 gives 125 and 50, that is 125.50.
                    If Not Mid(tmp_tmp_respuesta, 1, 5) = "ERROR" And tmp_tmp_respuesta <> "-1" Then
                        estadoresp64 = Mid(tmp_tmp_respuesta, 145, 13)
                        TipoEstadoResp64 = Mid(estadoresp64, 12, 2)
                        estadoresp64 = CInt(Val(Mid(estadoresp64, 1, 11)))
                    Else
                        jTellerCommon.addJTellerNodes(xmlDoc, 1, "ERROR EN ENVIO DE CONSULTA A EEGSA", "N", "0")
                        Return xmlDoc.InnerXml
                    End If

                    'Respuesta saldo con correlativo y contador ingresados.
                    If (Len(tmp_tmp_respuesta) > 0 And Not Mid(tmp_tmp_respuesta, 1, 5) = "ERROR" And Not estadoresp64 & "." & TipoEstadoResp64 = "0.00") Then
                        'Si hay saldo en 64.
                        If (Not Mid(tmp_tmp_respuesta, 11, 13).Replace(",", Nothing).Trim() = "0000000000000") Then
                            ' A balance other than 0.00, where the 13 characters from position 11
                            ' are not all zeros, means an energy invoice is still open, so the
                            ' reconnection payment is refused.
                            jTellerCommon.addJTellerNodes(xmlDoc, 1, "Cancele saldo de factura de energía antes de intentar realizar el pago de reconexión", "", "")
                            Return xmlDoc.InnerXml
                        End If
                    End If
                Else
                    jTellerCommon.addJTellerNodes(xmlDoc, 1, "ERROR EN ENVIO DE CONSULTA A EEGSA", "N", "0")
                    Return xmlDoc.InnerXml
                End If
            End If


            ' Sends the main query under the sequence number taken above.
            respBVDate = destinatariohost.PutMessage(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), ("EEGSA"), CStr(secuencial), sqlConsultaEEGSA)
            Dim myThreadq As System.Threading.Thread
            If respBVDate = "1" Then
                'Recibimos.---------------------------------------------------------------------------------------
                Dim conterr As Integer = 0
                respCorData = "-1"
                ' Same polling rule as the other operations: up to NoIntentosEEGSA reads,
                ' TiempoEsperaEEGSA seconds apart, while the reply is -1 or starts with ERROR.
                Do While conterr < CDbl(System.Configuration.ConfigurationSettings.AppSettings.Get("NoIntentosEEGSA")) And (respCorData = "-1" Or (Mid(respCorData, 1, 5) = "ERROR"))
                    System.Threading.Thread.Sleep(CDbl(System.Configuration.ConfigurationSettings.AppSettings.Get("TiempoEsperaEEGSA")) * 1000)

                    respCorData = Mid(destinatariohost.GetMessage(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), ("EEGSA"), CStr(secuencial), jTellerParamListLen), 1, jTellerParamListLen)

                    conterr += 1
                Loop
                '------------------------------------------------------------------------------------------------------

                myThreadq = Nothing

                Dim hora As String
                hora = FechaANSI(Now, False)
                ' Logs both the message sent and the reply received to the daily monitor file.
                log(System.Configuration.ConfigurationSettings.AppSettings.Get("PathlogMonitorEEGSA") & hora & ".txt", Now() & " - secuencial: " & Trim(secuencial) & " - envío: [" & sqlConsultaEEGSA & "] - respuesta: [" & respCorData & "]")
                ' -1 remains when no poll replaced the initial value, and that case mails without
                ' checking EnviaCorreoEEGSA. The 0, -2 and -3 cases match the short codes returned
                ' by the GetMessage function below.
                Select Case respCorData
                    Case "-1"
                        'error conexion.
                        SendMail("CONSULTA EEGSA", "SISTEMA NO DISPONIBLE POR: " & respCorData)
                        common.llenarNodosParaEvitarNull(xmlDoc)

                        jTellerCommon.addJTellerNodes(xmlDoc, "1", "", "N", "SISTEMA NO DISPONIBLE ACTUALMENTE")

                    Case "0"
                        common.llenarNodosParaEvitarNull(xmlDoc)
                        jTellerCommon.addJTellerNodes(xmlDoc, "1", "", "N", "DATOS NO ENCONTRADOS EN EEGSA")
                    Case "-2"
                        common.llenarNodosParaEvitarNull(xmlDoc)
                        jTellerCommon.addJTellerNodes(xmlDoc, "1", "", "N", "FACTURA DE RECONEXION YA PAGADA")
                    Case "-3"
                        common.llenarNodosParaEvitarNull(xmlDoc)
                        jTellerCommon.addJTellerNodes(xmlDoc, "1", "", "N", "PAGO DE RECONEXION FUERA DE HORARIO")
                    Case Else
                        If Mid(respCorData, 1, 5) = "ERROR" Then
                            common.llenarNodosParaEvitarNull(xmlDoc)
                            jTellerCommon.addJTellerNodes(xmlDoc, "1", "", "N", "SISTEMA NO DISPONIBLE ACTUALMENTE")
                            Exit Select
                        End If
                        ' code is read only when the reply is at least 89 characters long.
                        ' Otherwise it stays unset and the 0013 test fails.
                        If Len(respCorData) >= 89 Then
                            code = Mid(respCorData, 89, 4)
                        End If
                        If code = "0013" Then
                            HayError = "EL CORRELATIVO,CONTADOR O FACTURA NO EXISTE EN EEGSA"
                            jTellerCommon.addJTellerNodes(xmlDoc, "1", "", "N", HayError)

                        ElseIf causa = 7 Then
                            ' For causa 7, characters 4 to 13 of this reply must equal those of
                            ' the preliminary reply. This ties the reconnection invoice to the
                            ' correlativo that was entered.
                            If Not Mid(respCorData, 4, 10) = Mid(tmp_tmp_respuesta, 4, 10) Then
                                NoEncontroFactura = "FACTURA NO CORRESPONDE A CORRELATIVO INGRESADO"
                                jTellerCommon.addJTellerNodes(xmlDoc, "1", "", "N", NoEncontroFactura)
                                Return xmlDoc.InnerXml
                            End If

                            ' Reconnection reply layout: balance as 11 integer characters at 76
                            ' plus 2 decimals at 87, name at 41 (35), correlativo at 4 (10),
                            ' contador at 14 (10), and invoice at 29 (12). quita_ceros strips the
                            ' leading zeros.
                            xmlDocNode.Item("SALDO-EEGSA").InnerXml = quita_ceros(Trim(Mid(respCorData, 76, 11) + "." + Mid(respCorData, 87, 2)))
                            RowNombre = Mid(respCorData, 41, 35)
                            ' Ampersands and single quotes are removed from the name before it
                            ' goes into InnerXml, where a bare & would be rejected as invalid
                            ' markup.
                            xmlDocNode.Item("NOMBRE").InnerXml = Replace(RowNombre, "&", "")
                            xmlDocNode.Item("NOMBRE").InnerXml = Replace(xmlDocNode.Item("NOMBRE").InnerXml, "'", "")
                            xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO").InnerXml = quita_ceros(Mid(respCorData, 4, 10))
                            xmlDocNode.Item("CONTADOR-EEGSA").InnerXml = Mid(respCorData, 14, 10)
                            xmlDocNode.Item("QN12-NUMERO-DE-FACTURA").InnerXml = quita_ceros(Mid(respCorData, 29, 12))

                            FacturaEegsa = "Nombre: " + xmlDocNode.Item("NOMBRE").InnerXml + vbCrLf
                            FacturaEegsa = FacturaEegsa + "Saldo de reconexión: " + xmlDocNode.Item("SALDO-EEGSA").InnerXml + vbCrLf
                            FacturaEegsa = FacturaEegsa + "Numero de correlativo: " + xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO").InnerXml + vbCrLf
                            FacturaEegsa = FacturaEegsa + "Contador: " + xmlDocNode.Item("CONTADOR-EEGSA").InnerXml + vbCrLf
                            FacturaEegsa = FacturaEegsa + "Numero de factura: " + xmlDocNode.Item("QN12-NUMERO-DE-FACTURA").InnerXml + vbCrLf

                            xmlDocNode.Item("DIRECCION").InnerXml = " "
                            xmlDocNode.Item("FECHA-FACTURA").InnerXml = " "
                            jTellerCommon.addJTellerNodes(xmlDoc, "0", "", "S", FacturaEegsa)
                        ElseIf causa = 1 Then
                            Dim sqlConsultaEEGSA2(12) As String
                            ' Agency 9999, when querying by contador, gets the correlativo filled
                            ' in from the reply.
                            If (agencia = 9999 And correlativo = "0") Then
                                xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO").InnerXml = quita_ceros(Trim(Mid(respCorData, 4, 10)))
                            End If
                            xmlDocNode.Item("CONTADOR-EEGSA").InnerXml = Trim(Mid(respCorData, 14, 10))
                            If xmlDocNode.Item("CONTADOR-EEGSA").InnerXml = "" Then
                                xmlDocNode.Item("CONTADOR-EEGSA").InnerXml = " "
                            End If
                            RowNombre = Trim(Mid(respCorData, 44, 35))
                            xmlDocNode.Item("NOMBRE").InnerXml = Replace(RowNombre, "&", "")
                            xmlDocNode.Item("NOMBRE").InnerXml = Replace(xmlDocNode.Item("NOMBRE").InnerXml, "'", "")
                            ' An address that is empty once & is removed is shown as *.
                            If Trim(Mid(respCorData, 79, 40)).Replace("&", "").Length = 0 Then
                                xmlDocNode.Item("DIRECCION").InnerXml = "*"
                            Else
                                xmlDocNode.Item("DIRECCION").InnerXml = Trim(Mid(respCorData, 79, 40)).Replace("&", "")
                            End If
                            xmlDocNode.Item("QN12-NUMERO-DE-FACTURA").InnerXml = quita_ceros(Trim(Mid(respCorData, 24, 12)))
                            ' The invoice date arrives as year at 36, month at 40 and day at 42,
                            ' and is shown as day/month/year.
                            xmlDocNode.Item("FECHA-FACTURA").InnerXml = Trim(Mid(respCorData, 42, 2) & "/" & Mid(respCorData, 40, 2) _
                            & "/" & Mid(respCorData, 36, 4))
                            ' Each balance is 11 integer characters and 2 decimal characters
                            ' joined with a point. quita_ceros then strips the leading zeros, so
                            ' 00000000125 and 50 give 125.50.
                            xmlDocNode.Item("SALDO-ANTERIOR").InnerXml = quita_ceros(Trim(Mid(respCorData, 119, 11) + "." + Mid(respCorData, 130, 2)))
                            xmlDocNode.Item("CARGO-DEL-MES").InnerXml = quita_ceros(Trim(Mid(respCorData, 132, 11) + "." + Mid(respCorData, 143, 2)))
                            xmlDocNode.Item("SALDO-EEGSA").InnerXml = quita_ceros(Trim(Mid(respCorData, 145, 11) + "." + Mid(respCorData, 156, 2)))

                            ' FacturaEegsa is the multi-line summary passed to the teller as the
                            ' status text.
                            FacturaEegsa = "Nombre: " + Trim(xmlDocNode.Item("NOMBRE").InnerXml) + vbCrLf
                            FacturaEegsa = FacturaEegsa + "Correlativo: " + xmlDocNode.Item("QN12-NUMERO-DE-CORRELATIVO").InnerXml + vbCrLf
                            FacturaEegsa = FacturaEegsa + "Contador: " + xmlDocNode.Item("CONTADOR-EEGSA").InnerXml + vbCrLf
                            FacturaEegsa = FacturaEegsa + "Numero de factura: " + quita_ceros(Trim(Mid(respCorData, 24, 12))) + vbCrLf
                            FacturaEegsa = FacturaEegsa + "Direccion: " + xmlDocNode.Item("DIRECCION").InnerXml + vbCrLf
                            FacturaEegsa = FacturaEegsa + "Saldo anterior: " + xmlDocNode.Item("SALDO-ANTERIOR").InnerXml + vbCrLf
                            FacturaEegsa = FacturaEegsa + "Cargos del mes: " + xmlDocNode.Item("CARGO-DEL-MES").InnerXml + vbCrLf
                            FacturaEegsa = FacturaEegsa + "Total a pagar: " + xmlDocNode.Item("SALDO-EEGSA").InnerXml + vbCrLf

                            jTellerCommon.addJTellerNodes(xmlDoc, "0", "", "S", FacturaEegsa)

                        End If
                End Select

                ' PAGO-LIBRE is set to 2 for every reply that gets this far.
                xmlDocNode.Item("QA01-PAGO-LIBRE").InnerXml = 2

                ' Releasing the node reference leaves xmlDoc intact, and xmlDoc is still
                ' serialized below.
                xmlDocNode = Nothing
            Else
                jTellerCommon.addJTellerNodes(xmlDoc, 1, "ERROR EN ENVIO DE CONSULTA A EEGSA", "N", "0")
            End If

            Return xmlDoc.InnerXml
        Catch ex As Exception
            ' Errors are reported in the XML, and the original request is written to the BU log
            ' together with the exception.
            jTellerCommon.addJTellerNodes(xmlDoc, "1", "Error, threw: " + ex.Message, "N", "0")
            common.writeToBULog("********ERROR EEGSA******" & vbCrLf & jTellerXml & ex.Message & vbCrLf & ex.StackTrace)
            Return xmlDoc.InnerXml
        Finally
            xmlDoc = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sends a consultation through PutMessageConsulta, then polls the GetMessage function below
    ''' with the same retry count and wait as the WebMethods. When the put fails, PutMessageConsulta
    ''' returns its error text instead of a sequence number, and that text is then used as the id.
    ''' Exceptions come back as their message text.
    ''' </summary>
    Private Shared Function sendMQEegsa(ByVal correlativo As String, ByVal contador As String, ByVal factura As String, ByVal causa As String)
        Try
            Dim resp As String
            Dim secuencial As String
            Dim conterr As Integer

            secuencial = PutMessageConsulta(correlativo, contador, factura, causa)

            conterr = 0
            resp = "-1"
            ' Only -1 keeps this loop polling, because GetMessage already maps ERROR replies to
            ' -1.
            Do While conterr < CDbl(System.Configuration.ConfigurationSettings.AppSettings.Get("NoIntentosEEGSA")) And resp = "-1"
                System.Threading.Thread.Sleep(CDbl(System.Configuration.ConfigurationSettings.AppSettings.Get("TiempoEsperaEEGSA")) * 1000)
                resp = GetMessage(secuencial)
                conterr += 1
            Loop

            Dim myThreadh As System.Threading.Thread = Nothing
            Return resp
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Appends source to a StringBuilder times times, with the capacity sized for the result. A
    ''' count of 0 gives an empty string; a negative count makes the requested capacity negative,
    ''' which the StringBuilder constructor rejects.
    ''' </summary>
    Private Shared Function Replicate(ByVal [source] As String, ByVal times As Integer) As String
        Dim index As Integer
        Dim result As New System.Text.StringBuilder([source].Length * times)

        For index = 1 To times
            result.Append([source])
        Next

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Strips leading zeros from a numeric string, keeps a leading minus sign, and restores a zero
    ''' before a bare decimal point. For example, -000012.50 gives -12.50 and 0000000.00 gives 0.00,
    ''' while 0000 becomes an empty string because every character is removed.
    ''' </summary>
    Public Shared Function quita_ceros(ByVal hilera As String) As String
        Dim hilera_temp As String = ""

        If Mid(hilera, 1, 1) = "-" Then
            hilera = Mid(hilera, 2, Len(hilera))
            hilera_temp = "-"
        End If

        Do While Mid(hilera, 1, 1) = "0"
            hilera = Mid(hilera, 2, Len(hilera))
        Loop

        If Mid(hilera, 1, 1) = "." Then
            hilera = "0" & hilera
        End If

        hilera = hilera_temp & hilera

        Return (hilera)
    End Function

    ''' <summary>
    ''' Fetches the reply for id from the queue helper and maps it to short codes. ERROR replies
    ''' give -1. A 291 reply gives 0 when its code is 0013. A 297 reply gives 0, -2 or -3 for codes
    ''' 0013, 0015 or 0075. Any other reply is returned cut to the length the helper reports through
    ''' secuencial, and exceptions return their message.
    ''' </summary>
    Public Shared Function GetMessage(ByVal id As String) As String
        Try
            Dim caracter As Integer
            Dim respuesta As String
            Dim destinatariohost As New MQ.MQSERIES
            Dim secuencial As Long
            Dim resp As String


            ' secuencial is passed to the helper's GetMessage and afterwards used as the length
            ' for Mid on the reply.
            resp = destinatariohost.GetMessage(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "EEGSA", id, secuencial)

            If Mid(resp, 1, 5) = "ERROR" Then
                destinatariohost = Nothing
                Return "-1"
            ElseIf Mid(resp, 1, 3) = "291" Then
                ' In a 291 reply, the result code sits at characters 158 to 161.
                If Mid(resp, 158, 4) = "0013" Then
                    'validar no pago libre. Transaccion, datos no encontrados.
                    destinatariohost = Nothing
                    Return ("0")
                Else
                    'hay que reversar.
                    destinatariohost = Nothing
                    If caracter <> 0 Then
                        Return "-1"
                    Else
                        Return Mid(resp, 1, secuencial)
                    End If
                End If
            ElseIf Mid(resp, 1, 3) = "297" Then
                ' In a 297 reply, the result code sits at characters 89 to 92, the same position
                ' consultaEegsa reads.
                If Mid(resp, 89, 4) = "0013" Then
                    destinatariohost = Nothing
                    Return ("0")
                End If

                If Mid(resp, 89, 4) = "0015" Then 'No existe factura para reingreso.
                    destinatariohost = Nothing
                    Return ("-2")
                End If
                If Mid(resp, 89, 4) = "0075" Then
                    destinatariohost = Nothing
                    Return ("-3")
                End If
                destinatariohost = Nothing
                Return (Mid(resp, 1, secuencial))
            Else
                Return Mid(resp, 1, secuencial)

            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds the consultation message the same way consultaEegsa does: 290 by correlativo or
    ''' contador for tipo 1, and 296 by invoice for tipo 7. It puts the message under a new
    ''' CONS_EEGSA sequence number and returns that number as text when the put status is 1.
    ''' Otherwise it mails the status if EnviaCorreoEEGSA is true and returns the status text, so
    ''' both outcomes come back as plain strings.
    ''' </summary>
    Public Shared Function PutMessageConsulta(ByVal correlativo As String, ByVal contador As String, ByVal no_factura As String, ByVal tipo As Integer) As String
        Dim message As String
        Dim no_secuencial As String
        Try
            Dim caracter As Integer
            Dim destinatariohost As New MQ.MQSERIES
            Dim resp As String
            Dim secuencial As Integer
            Dim secuencial64 As String

            secuencial = destinatariohost.ObtenerSecuencial(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "CONS_EEGSA")

            If tipo = 1 Then
                If Not correlativo = "0" Then
                    message = "290" + correlativo.Trim().PadLeft(10, "0") + "0".PadLeft(10, "0")
                Else
                    message = "290" + "0".PadLeft(10, "0") + contador.Trim().PadLeft(10)
                End If
            ElseIf tipo = 7 Then
                message = "296" + no_factura.Trim().PadLeft(12, "0")
            End If


            resp = destinatariohost.PutMessage(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), ("EEGSA"), CStr(secuencial), message)
            destinatariohost = Nothing
            If Trim(resp) = "1" Then
                Return secuencial
            Else
                If CBool(ConfigurationSettings.AppSettings.Get("EnviaCorreoEEGSA")) Then
                    SendMail("CONEXION EEGSA", "Problema de comunicacion con EEGSA, por favor verifique." + vbCrLf + resp)
                End If
                Return (resp)
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sends a plain-text notification through System.Web.Mail, to CorreoTo and from CorreoFrom. It
    ''' uses the MailServer host on port 25 with the CDO setting sendusing 2, which sends over the
    ''' network. Any failure is swallowed, so mail problems never interrupt a payment or a query.
    ''' </summary>
    Private Shared Sub SendMail(ByVal servicio As String, ByVal mensaje As String)
        Try
            Dim MyMail As New System.Web.Mail.MailMessage

            Dim ccField As System.Collections.IDictionary = MyMail.Fields
            With ccField
                .Add("http://schemas.microsoft.com/cdo/configuration/smtpserver", ConfigurationSettings.AppSettings.Get("MailServer"))
                .Add("http://schemas.microsoft.com/cdo/configuration/smtpserverport", 25)             '25=SMTP IIS. 465=SMTP W2K3
                .Add("http://schemas.microsoft.com/cdo/configuration/sendusing", 2)
            End With

            MyMail.Subject = servicio
            MyMail.To = ConfigurationSettings.AppSettings.Get("CorreoTo")
            MyMail.From = ConfigurationSettings.AppSettings.Get("CorreoFrom")
            MyMail.Body = mensaje
            MyMail.BodyFormat = Web.Mail.MailFormat.Text

            System.Web.Mail.SmtpMail.Send(MyMail)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Turns an amount into whole cents written as digits only. Digits are kept, a point starts the
    ''' decimal count, and any other character IsNumeric rejects is dropped. Zeros are then appended
    ''' up to two decimals, so 125.5 gives 12550 and 125 gives 12500. With more than two decimals
    ''' nothing is cut: 1.234 gives 1234.
    ''' </summary>
    Public Shared Function CantidadSinDecimales(ByVal cantidad As String) As String
        Dim Caracteres As Integer
        Dim PosDecimales As Integer = 0
        Dim HayDecimales As Boolean = False
        Dim ValorActual As String = ""

        For Caracteres = 1 To Len(cantidad)
            If (IsNumeric(Mid(cantidad, Caracteres, 1))) Then
                ValorActual = ValorActual & Mid(cantidad, Caracteres, 1)
                If (HayDecimales) Then
                    PosDecimales += 1
                End If
            Else
                If (Mid(cantidad, Caracteres, 1) = ".") Then
                    HayDecimales = True
                End If
            End If
        Next
        ' relleno(2 - PosDecimales) adds two zeros when there are no decimals, one zero for a
        ' single decimal, and none for two or more.
        ValorActual = ValorActual + relleno(2 - PosDecimales, "0")
        Return ValorActual
    End Function

    ''' <summary>
    ''' Normalizes an amount to two decimals. It passes through CantidadSinDecimales and then
    ''' reinserts the point before the last two digits, so 12.5 becomes 1250 and then 12.50.
    ''' </summary>
    Public Shared Function CantidadConDecimales(ByVal cantidad As String) As String
        Dim Caracteres As Integer

        cantidad = CantidadSinDecimales(cantidad)
        cantidad = Mid(cantidad, 1, Len(cantidad) - 2) + "." + Mid(cantidad, Len(cantidad) - 1, Len(cantidad))
        Return cantidad
    End Function


    ''' <summary>
    ''' Builds a digits-only timestamp: the year as Integer prints it, then month and day
    ''' zero-padded to 2. When hora is true it adds the 24-hour hour, minute and second, also
    ''' padded, giving 14 characters; otherwise 8. The 8-character form names the daily log files,
    ''' and the 14-character form goes into the payment message.
    ''' </summary>
    Private Shared Function FechaANSI(ByVal fecha As DateTime, ByVal hora As Boolean) As String
        Dim anio, dia, mes, hor, min, seg As Integer
        Dim valor As String
        anio = fecha.Year
        mes = fecha.Month
        dia = fecha.Day
        hor = fecha.Hour
        min = fecha.Minute
        seg = fecha.Second
        valor = anio

        If mes < 10 Then
            valor = valor & "0" & mes
        Else
            valor = valor & mes
        End If

        If dia < 10 Then
            valor = valor & "0" & dia
        Else
            valor = valor & dia
        End If

        If hora Then
            If hor < 10 Then
                valor = valor & "0" & hor
            Else
                valor = valor & hor
            End If
            If min < 10 Then
                valor = valor & "0" & min
            Else
                valor = valor & min
            End If
            If seg < 10 Then
                valor = valor & "0" & seg
            Else
                valor = valor & seg
            End If
        End If
        Return valor

    End Function

    ''' <summary>
    ''' Repeats hilera no_veces times. A count of zero or less yields an empty string, so padding
    ''' such as relleno(12 - Len(x), "0") adds nothing when x already has 12 or more characters.
    ''' </summary>
    Public Shared Function relleno(ByVal no_veces As Integer, ByVal hilera As String) As String
        Dim i
        Dim resultado As String
        resultado = ""
        For i = 1 To no_veces
            resultado = resultado + hilera
        Next
        Return (resultado)
    End Function

    ''' <summary>
    ''' Appends one line to textfile through a StreamWriter opened in append mode. Every error is
    ''' swallowed, so a logging failure never breaks the calling operation.
    ''' </summary>
    Private Shared Function log(ByVal textfile As String, ByVal message As String)
        Try
            Dim sw As IO.StreamWriter = New IO.StreamWriter(textfile, True)
            Try
                sw.WriteLine(message)
                sw.Close()
            Catch e As Exception
            Finally
                sw = Nothing
            End Try
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Reads today's unreversed rows for an invoice from bv_pagos_eegsa across all agencies except
    ''' 9999, with nulls replaced by defaults. On failure it records the message in MsgGlobal and
    ''' returns an empty table instead of throwing.
    ''' </summary>
    Private Shared Function ConsultaLocalSaldo(ByVal factura As String) As DataTable
        Dim strQuery As String = ""

        strQuery = strQuery & "select" & vbCrLf
        strQuery = strQuery & "    secuencial," & vbCrLf
        strQuery = strQuery & "    isnull(nombre,'') nombre," & vbCrLf
        strQuery = strQuery & "    isnull(correlativo,0) correlativo," & vbCrLf
        strQuery = strQuery & "    isnull(contador,'') contador," & vbCrLf
        strQuery = strQuery & "    isnull(direccion,'') direccion," & vbCrLf
        strQuery = strQuery & "    isnull(convert(char(10),fecha_factura,101),'1900-01-01') fecha_factura," & vbCrLf
        strQuery = strQuery & "    isnull(saldo_anterior,0) saldo_anterior," & vbCrLf
        strQuery = strQuery & "    isnull(cargos_mes,0) cargos_mes," & vbCrLf
        strQuery = strQuery & "    isnull(saldo,0) saldo," & vbCrLf
        strQuery = strQuery & "    isnull(estado,0) estado," & vbCrLf
        strQuery = strQuery & "    isnull(fecha_pago_formateado,'') fecha_pago_formateado" & vbCrLf
        strQuery = strQuery & "from bv_pagos_eegsa" & vbCrLf
        ' Today comes from the database server's clock: the bounds are the start of the current
        ' date and 23:59:59 of that date, built with style 101 (mm/dd/yyyy).
        strQuery = strQuery & "    where fecha_consulta between convert(smalldatetime,convert(varchar, getdate(), 101) + ' 00:00:00 AM') and  convert(smalldatetime,convert(varchar, getdate(), 101) + ' 23:59:59 PM')" & vbCrLf
        strQuery = strQuery & "  and no_factura = @factura" & vbCrLf
        strQuery = strQuery & "  and mensaje_envio_reversa is null" & vbCrLf
        strQuery = strQuery & "  and mensaje_respuesta_reversa is null" & vbCrLf
        strQuery = strQuery & "  and agencia != 9999" & vbCrLf

        Dim cnx As Sybase.Data.AseClient.AseConnection
        Dim da As Sybase.Data.AseClient.AseDataAdapter
        Dim dt As DataTable

        MsgGlobal = ""
        Try

            cnx = New Sybase.Data.AseClient.AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionEEGSA"))
            cnx.Open()

            da = New Sybase.Data.AseClient.AseDataAdapter(strQuery, cnx)
            ' The invoice is bound as a Decimal, so a non-numeric value fails here and the caller
            ' receives the empty table.
            da.SelectCommand.Parameters.Add("@factura", CDec(factura))
            dt = New DataTable
            da.Fill(dt)
            cnx.Close()
            da = Nothing
            cnx = Nothing

        Catch ex As Exception
            MsgGlobal = "[ERROR][" & ex.Message & "]"
            dt = New DataTable
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns today's rows for an invoice at one agency, never 9999, that have no reversal and
    ''' estado 10, 20 or 0, including the amounts, the stored reply and producto as conteo. As a
    ''' side effect, each returned row's producto is incremented in the database, while the returned
    ''' table keeps the old count. Unlike ConsultaLocalSaldo, it rethrows failures after setting
    ''' MsgGlobal.
    ''' </summary>
    Private Shared Function ConsultaPagoLocal(ByVal factura As String, ByVal agencia As String) As DataTable
        Dim strQuery As String = ""

        strQuery = strQuery & "select" & vbCrLf
        strQuery = strQuery & "    secuencial," & vbCrLf
        strQuery = strQuery & "    isnull(nombre,'') nombre," & vbCrLf
        strQuery = strQuery & "    isnull(correlativo,0) correlativo," & vbCrLf
        strQuery = strQuery & "    isnull(contador,'') contador," & vbCrLf
        strQuery = strQuery & "    isnull(direccion,'') direccion," & vbCrLf
        strQuery = strQuery & "    isnull(convert(char(10),fecha_factura,101),'1900-01-01') fecha_factura," & vbCrLf
        strQuery = strQuery & "    isnull(saldo_anterior,0) saldo_anterior," & vbCrLf
        strQuery = strQuery & "    isnull(cargos_mes,0) cargos_mes," & vbCrLf
        strQuery = strQuery & "    isnull(saldo,0) saldo," & vbCrLf
        strQuery = strQuery & "    isnull(estado,0) estado," & vbCrLf
        strQuery = strQuery & "    isnull(efectivo,0.00) efectivo," & vbCrLf
        strQuery = strQuery & "    isnull(cheques_banco,0.00) cheques_banco," & vbCrLf
        strQuery = strQuery & "    isnull(cheques_otros_bancos,0.00) cheques_otros_bancos," & vbCrLf
        strQuery = strQuery & "    isnull(exencion_iva,0.00) exencion_iva," & vbCrLf
        strQuery = strQuery & "    isnull(total_operacion,0.00) total_operacion," & vbCrLf
        ' producto is read as conteo. PagoEegsa compares it with 7 for pending rows, and the loop
        ' below increments it for every row returned.
        strQuery = strQuery & "    isnull(producto,0) conteo," & vbCrLf
        strQuery = strQuery & "    isnull(mensaje_respuesta_pago,'') mensaje_respuesta_pago," & vbCrLf
        strQuery = strQuery & "    isnull(fecha_pago_formateado,'') fecha_pago_formateado" & vbCrLf
        strQuery = strQuery & "from bv_pagos_eegsa" & vbCrLf
        strQuery = strQuery & "    where fecha_consulta between convert(smalldatetime,convert(varchar, getdate(), 101) + ' 00:00:00 AM') and  convert(smalldatetime,convert(varchar, getdate(), 101) + ' 23:59:59 PM')" & vbCrLf
        strQuery = strQuery & "  and no_factura = @factura" & vbCrLf
        strQuery = strQuery & "  and agencia = @agencia" & vbCrLf
        strQuery = strQuery & "  and mensaje_envio_reversa is null" & vbCrLf
        strQuery = strQuery & "  and mensaje_respuesta_reversa is null" & vbCrLf
        strQuery = strQuery & "  and agencia != 9999" & vbCrLf
        ' Only estados 10, 20 and 0 are returned, the three cases PagoEegsa's local check handles.
        ' Rows at 5, 99, -2 or 77 do not affect a new attempt.
        strQuery = strQuery & "  and estado in (10,20,0)" & vbCrLf

        Dim cnx As Sybase.Data.AseClient.AseConnection
        Dim da As Sybase.Data.AseClient.AseDataAdapter
        Dim dt As DataTable

        Dim dr As DataRow
        Dim sqlrtrn As String = ""

        MsgGlobal = ""
        Try

            cnx = New Sybase.Data.AseClient.AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionEEGSA"))
            cnx.Open()

            da = New Sybase.Data.AseClient.AseDataAdapter(strQuery, cnx)
            da.SelectCommand.Parameters.Add("@factura", CDec(factura))
            da.SelectCommand.Parameters.Add("@agencia", CDec(agencia))
            dt = New DataTable
            da.Fill(dt)
            da.SelectCommand.Parameters.Clear()

            For Each dr In dt.Rows
                ' The adapter's select command is reused to run the update, after clearing its
                ' parameters, because the update text carries its values inline. + binds tighter
                ' than &, so a conteo of 3 writes producto = 4.
                sqlrtrn = "Update bv_pagos_eegsa set producto = " & dr("conteo") + 1 & " Where secuencial = " & dr("secuencial")
                da.SelectCommand.CommandText = sqlrtrn
                da.SelectCommand.ExecuteNonQuery()
            Next

            cnx.Close()
            da = Nothing
            cnx = Nothing

        Catch ex As Exception
            MsgGlobal = "[ERROR][" & ex.Message & "]"
            Throw
        Finally
            ' On success cnx was already closed and set to Nothing, so this Close runs only when
            ' an exception interrupted the block after the connection was created.
            If Not cnx Is Nothing Then
                cnx.Close()
            End If
        End Try

        Return dt
    End Function

    Private Shared Function ManejoPagoLibre(ByVal Agencia As Integer, ByVal Cajero As Integer, ByVal Factura As String, ByVal Correlativo As String, _
                    ByVal Parametros As String, ByVal Modo As String) As String
        Dim sqlcmd As System.Data.SqlClient.SqlCommand
        Dim sqlcn As System.Data.SqlClient.SqlConnection

        Dim spString As String = "psp_ControlEEGSAPagoLibre"
        Dim sp_rc As System.Data.SqlClient.SqlParameter
        Dim sp_mensaje As System.Data.SqlClient.SqlParameter
        Try
            sp_rc = New System.Data.SqlClient.SqlParameter("@RC", SqlDbType.BigInt)
            sp_mensaje = New System.Data.SqlClient.SqlParameter("@o_mensaje", SqlDbType.VarChar, 500)

            sp_rc.Direction = ParameterDirection.ReturnValue
            sp_mensaje.Direction = ParameterDirection.InputOutput
            ' The output parameter is seeded with a non-empty value, which is what the caller
            ' receives if the procedure does not set it.
            sp_mensaje.Value = "*****"

            sqlcn = New System.Data.SqlClient.SqlConnection(ConfigurationSettings.AppSettings.Get("sqlEEGSA"))
            sqlcn.Open()

            sqlcmd = New System.Data.SqlClient.SqlCommand(spString, sqlcn)
            sqlcmd.CommandType = CommandType.StoredProcedure
            sqlcmd.Parameters.Add(sp_rc)
            sqlcmd.Parameters.Add("@i_factura", Factura)
            sqlcmd.Parameters.Add("@i_correlativo", Correlativo)
            sqlcmd.Parameters.Add("@i_agencia", Agencia)
            sqlcmd.Parameters.Add("@i_cajero", Cajero)
            sqlcmd.Parameters.Add("@i_parametros", Parametros)
            sqlcmd.Parameters.Add("@i_modo", Modo)
            sqlcmd.Parameters.Add(sp_mensaje)
            sqlcmd.ExecuteNonQuery()

            Return sp_mensaje.Value
        Catch ex As Exception
            Return ("Error al ejecutar la transacción por: " & ex.Message)
        Finally
            ' The connection is closed on both success and failure. sqlcn stays Nothing if its
            ' constructor failed, hence the check.
            If Not sqlcn Is Nothing Then
                sqlcn.Close()
            End If
        End Try
    End Function

    Private Shared Sub AgregarParametrosTabla(ByVal cmd As Sybase.Data.AseClient.AseCommand, ByVal contador As String, ByVal nombre As String, ByVal direccion As String, _
                    ByVal saldoAnterior As String, ByVal cargosMes As String, ByVal saldo As String)
        cmd.Parameters.Add("@contador", contador)
        cmd.Parameters.Add("@nombre", nombre)
        cmd.Parameters.Add("@direccion", direccion)
        cmd.Parameters.Add("@saldo_anterior", CDec(saldoAnterior))
        cmd.Parameters.Add("@cargos_mes", CDec(cargosMes))
        cmd.Parameters.Add("@saldo", CDec(saldo))
    End Sub

End Class
