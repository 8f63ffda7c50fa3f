' Handles teller requests for card payments, cash advances and extra-financing, taking the
' teller's XML document and returning the same document with fields rewritten and result nodes
' added. WSInterfazTarjetaVISA is the entry point: it reads the request element, picks a
' validation, execution or reversal phase from the VALIDACION and SECUENCIA nodes, and calls the
' matching operation. Each operation checks a license through GetLicense, builds a fixed-layout
' text frame, and sends it over the per-thread TcpClient in Sockets or, when configuration allows,
' through wsGestorTramas. It then reads the reply by character position and records the outcome
' through SQL Server stored procedures. Dollar cash payments are also checked through ValidaIVE
' over an AseClient connection, and frames sent and received are appended to a daily log file by
' InsertaLog.
Imports System.Xml
Imports System.Web
Imports System.Text
Imports System.Data.SqlClient
Imports System.Configuration
Imports Sybase.Data.AseClient

''' <summary>
''' Every member is Shared. The only state kept between calls is the per-thread socket in Sockets
''' and the log lock. Most database helpers take a fresh connection from GetConnection, open it
''' themselves and close it in their Finally block.
''' </summary>
Public Class wsVISA

    ''' <summary>
    ''' Looks up the account tied to a card serial number through psp_ConsultaCuentaSerie. Rows are
    ''' told apart by ORGANIZACION: "94" fills the Q fields and "194" the D fields, and Cuenta and
    ''' NombreCuenta come from whichever matching row is read last. CodError is 0 on success, 9999
    ''' when the procedure returns no rows and 999 when anything throws, with DescError holding the
    ''' text. WSInterfazTarjetaVISA treats any nonzero CodError as a rejection.
    ''' </summary>
    Public Shared Function ConsultaSaldosSerie(ByVal NoSerie As String) As DatosSaldosSerie
        Dim dsRespuesta As New DatosSaldosSerie
        Dim myCommand As SqlCommand

        ' Starts from a success state, so a result whose rows match neither "94" nor "194" still
        ' reports CodError 0, with all balances at their default of zero.
        dsRespuesta.DescError = ""
        dsRespuesta.CodError = 0

        Try
            ' GetConnection returns a new connection that is not yet open. It is opened below
            ' through the command and closed in Finally.
            myCommand = New SqlCommand("psp_ConsultaCuentaSerie", GetConnection)
            myCommand.CommandType = CommandType.StoredProcedure

            With myCommand
                Dim myReader As SqlDataReader
                .Parameters.Clear()
                ' The serial is trimmed before it is sent. A Nothing serial throws here and is
                ' reported through the Catch as code 999.
                Dim param4 As New SqlParameter("@NOSERIE", NoSerie.Trim)
                .Parameters.Add(param4)
                .Connection.Open()
                myReader = .ExecuteReader()
                If myReader.HasRows Then
                    While myReader.Read()
                        ' The comparison is on the string form of the column. A value stored as 94
                        ' or as "94" matches, but "094" matches neither branch and the row is
                        ' ignored.
                        If Convert.ToString(myReader.Item("ORGANIZACION")) = "94" Then
                            dsRespuesta.PagoMinimoQ = Convert.ToDouble(myReader.Item("PAGO_MINIMO"))
                            dsRespuesta.PagoContadoQ = Convert.ToDouble(myReader.Item("PAGO_CONTADO"))
                            dsRespuesta.SaldoActualQ = Convert.ToDouble(myReader.Item("SALDO_ACTUAL"))
                            dsRespuesta.Cuenta = Convert.ToString(myReader.Item("CUENTA"))
                            dsRespuesta.NombreCuenta = Convert.ToString(myReader.Item("NOMBRE_1"))
                        ElseIf Convert.ToString(myReader.Item("ORGANIZACION")) = "194" Then
                            dsRespuesta.PagoMinimoD = Convert.ToDouble(myReader.Item("PAGO_MINIMO"))
                            dsRespuesta.PagoContadoD = Convert.ToDouble(myReader.Item("PAGO_CONTADO"))
                            dsRespuesta.SaldoActualD = Convert.ToDouble(myReader.Item("SALDO_ACTUAL"))
                            dsRespuesta.Cuenta = Convert.ToString(myReader.Item("CUENTA"))
                            dsRespuesta.NombreCuenta = Convert.ToString(myReader.Item("NOMBRE_1"))
                        End If
                    End While
                Else
                    ' Only the D fields are reset here. The Q fields already hold 0 from the
                    ' structure's default, so a missing account returns every balance as zero,
                    ' with code 9999 and the explanatory text.
                    dsRespuesta.PagoMinimoD = 0.0
                    dsRespuesta.PagoContadoD = 0.0
                    dsRespuesta.SaldoActualD = 0.0
                    dsRespuesta.Cuenta = "0"
                    dsRespuesta.NombreCuenta = ""
                    dsRespuesta.CodError = 9999
                    dsRespuesta.DescError = "No existe cuenta asociada al numero de serie"
                End If
                ' The reader is closed before returning. The Finally then closes the connection
                ' that GetConnection created for this command.
                myReader.Close()
                ConsultaSaldosSerie = dsRespuesta
            End With
        Catch ex As Exception
            dsRespuesta.DescError = ex.Message
            dsRespuesta.CodError = 999
            ConsultaSaldosSerie = dsRespuesta
        Finally
            ' myCommand stays Nothing if creating the command throws, which is why it is checked
            ' before closing.
            If Not myCommand Is Nothing Then myCommand.Connection.Close()
            myCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Handles one teller transaction. ChildNodes(1), which comes after the XML declaration, is the
    ''' request element: its attributes give agency, cashier and transaction code, and its children
    ''' hold the form fields. Empty VALIDACION with SECUENCIA "0" validates and fills display
    ''' fields. "S" with "0" executes. "S" with any other SECUENCIA reverses the transaction whose
    ''' sequence that node holds. Replies are added through jTellerCommon.addJTellerNodes, with
    ''' 1/"N" for rejections and 0/"S" for success. A request matching none of the three phases
    ''' reaches the end with no Return and yields Nothing.
    ''' </summary>
    Public Shared Function WSInterfazTarjetaVISA(ByVal jtellerxml As String, ByVal moneda As VMoneda, ByVal tipopago As TipoTransaccion) As String
        Dim jxml As New XmlDocument
        Dim result As DatosRespuesta
        Dim retiro As String
        ' Setting XmlResolver to Nothing keeps LoadXml from resolving external entities or DTDs
        ' that the request refers to.
        jxml.XmlResolver = Nothing
        ' LoadXml runs before the Try. Malformed request XML therefore throws straight to the
        ' caller instead of becoming a rejection reply.
        jxml.LoadXml(jtellerxml)

        Try
            'Este es el WebService Tipo Integración
            Dim TipoCodigoB As String
            Dim Expiracion As String
            Dim NumeroTarjeta As String
            Dim NumeroDocumento As String
            Dim Efectivo, ChequePropio, ChequeBancos, ChequeExterior As String
            Dim valorpagar As String

            Dim DatosAMBS As String
            Dim nodoHijo As XmlNode
            Dim documento As String

            ' nodoHijo is the request element, and its children are looked up by element name. A
            ' missing name yields Nothing, so reading InnerXml of an absent field throws into the
            ' outer Catch and becomes a rejection carrying the exception message.
            nodoHijo = jxml.ChildNodes.Item(1)
            ' DatosAMBS is passed as the Licencia argument to every operation called below, which
            ' checks it through GetLicense. A value that fc_GetLicenseCount does not count makes
            ' each operation return code 1000.
            DatosAMBS = "YOUR-LICENSE-KEY"

            ' respuestas(2) has three elements, indexes 0 to 2. The reversal phase replaces it
            ' with the array returned by the chosen reversal call and reads only elements 0 and 1.
            Dim respuestas(2) As DatosRespuesta

            Dim Agencia As String
            Dim Cajero As String
            ' Agency and cashier are read by attribute name. Cajero keeps at most its first four
            ' characters, so "12345678" becomes "1234". The unshortened cashier attribute is read
            ' again later for web-service routing.
            Agencia = jxml.ChildNodes(1).Attributes("agencia").InnerText
            Cajero = Mid(jxml.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)
            Dim idtransaccion As Object
            ' idtransaccion joins agency, the shortened cashier, the fifth attribute of the
            ' request element (by position, not by name) and the current HHmmss, for example "12"
            ' + "1234" + attribute + "153045". It is sent as the document of a new extra-financing
            ' and written into SECUENCIA, so a later reversal can send it back.
            idtransaccion = Agencia + Cajero + jxml.ChildNodes(1).Attributes(4).InnerText _
            + Now.ToString("HHmmss")

            'Ejecuta lógica para construc. la trama pag-1
            If tipopago = TipoTransaccion.extrafinanciamiento Then
                'Para extrafinanciamiento se envía tres campos
                '@Codigo_AMBS_1 @Codigo_AMBS_2 @EmbosadaImpresa
                NumeroTarjeta = Trim(nodoHijo("NO.-TARJETA").InnerXml)
                ' For extra-financing, PLAZO holds the term and is kept in documento. It is later
                ' converted with CInt, so a blank or non-numeric term throws into the outer Catch.
                valorpagar = Trim(nodoHijo("QN10-VALOR").InnerXml)
                documento = Trim(nodoHijo("PLAZO").InnerXml)
            Else
                ' For payments and cash advances the transaction code is read here. For
                ' extra-financing it is first assigned inside the validation-phase prefix check
                ' below.
                TipoCodigoB = jxml.ChildNodes(1).Attributes("code").InnerText
                ' For these four codes the teller enters a card serial number instead of a card
                ' number. The account and balances must be written into the form nodes first,
                ' because the card number is read back from QN16-NO.-DE-RECIBO-TARJETA right after
                ' this block.
                If TipoCodigoB = "822" Or TipoCodigoB = "1822" Or TipoCodigoB = "823" Or TipoCodigoB = "1823" Then
                    Dim dtCuenta As DatosSaldosSerie
                    Dim NoSerieTC As String
                    NoSerieTC = nodoHijo("NUMERO-DE-SERIE").InnerXml
                    dtCuenta = ConsultaSaldosSerie(NoSerieTC)
                    ' CodError is an Integer used as a condition. Any nonzero code ends the
                    ' request with DescError as the message: 9999 when no account exists, 999 on a
                    ' lookup failure.
                    If dtCuenta.CodError Then
                        Call jTellerCommon.addJTellerNodes(jxml, 1, dtCuenta.DescError, "N", "0")
                        Return jxml.OuterXml
                    Else
                        nodoHijo("QN16-NO.-DE-RECIBO-TARJETA").InnerXml = dtCuenta.Cuenta
                        nodoHijo("NOMBRE").InnerXml = dtCuenta.NombreCuenta
                        ' The quetzal-organization balances are written whatever the requested
                        ' currency. The Double values become text through implicit string
                        ' conversion.
                        nodoHijo("SALDO-ACTUAL").InnerXml = dtCuenta.SaldoActualQ
                        nodoHijo("PAGO-DE-CONTADO").InnerXml = dtCuenta.PagoContadoQ
                    End If
                End If
                'Para pagos, adelantos: se envia 9 campos
                '@Numero_Tarjeta @No_Boleta @Tipo_Efectivo @Efectivo @Cheque_Propio @Cheques_Bancos 
                '@Cheques_Exterior @Expiracion @EmbosadaImpresa
                NumeroTarjeta = Trim(nodoHijo("QN16-NO.-DE-RECIBO-TARJETA").InnerXml)
                NumeroDocumento = Trim(nodoHijo("NO.-DE-BOLETA").InnerXml)
                ' The four payment amounts are read only for payments. For cash advances they stay
                ' Nothing and are still passed to ValidaPagoTC during validation.
                If tipopago = TipoTransaccion.pago Then
                    Efectivo = Trim(nodoHijo("EFECTIVO").InnerXml)
                    ChequePropio = Trim(nodoHijo("CHEQUE-PROPIO").InnerXml)
                    ChequeBancos = Trim(nodoHijo("CHEQUES-O-BANCOS").InnerXml)
                    ChequeExterior = Trim(nodoHijo("CHEQUES-DEL-EXTERIOR").InnerXml)
                End If
                valorpagar = Trim(nodoHijo("QN10-VALOR").InnerXml)
                If tipopago = TipoTransaccion.retiro Then
                    ' EXPIRACION is read only for cash advances and padded to four characters.
                    ' "925" becomes "0925"; other lengths pass unchanged into the advance frame.
                    Expiracion = Trim(nodoHijo("EXPIRACION").InnerXml)
                    If Len(Expiracion) = 3 Then Expiracion = "0" + Expiracion
                End If
            End If


            ' First check of the validation phase: the card number's first digit must match the
            ' card family that the transaction code expects. Codes outside the three groups below
            ' pass without any prefix check.
            If nodoHijo("VALIDACION").InnerXml = "" And nodoHijo("SECUENCIA").InnerXml = "0" Then

                TipoCodigoB = jxml.ChildNodes(1).Attributes("code").InnerText
                Select Case TipoCodigoB
                    ' These codes require a number starting with "4". The empty Then branch means
                    ' a match simply carries on to the next step.
                    Case "815", "1815", "822", "1822", "951", "1951", "959", "1959" 'VISA
                        If Mid(NumeroTarjeta, 1, 1) = "4" Then
                        Else
                            ' On a mismatch the name, and for payments the new balance, is
                            ' blanked, so the form shows nothing left over from an earlier lookup
                            ' before the rejection reply is added.
                            nodoHijo("NOMBRE").InnerXml = ""
                            If tipopago = TipoTransaccion.pago Then
                                nodoHijo("NUEVO-SALDO").InnerXml = " "
                            End If
                            Call jTellerCommon.addJTellerNodes(jxml, 1, "TIPO DE TARJETA NO VALIDA PARA ESTA TRANSACCION", "N", "0")
                            Return jxml.OuterXml
                        End If
                    ' These codes require a number starting with "5". A mismatch clears the same
                    ' fields and returns the same rejection text as the group above.
                    Case "823", "1823", "960", "1960", "961", "1961", "819", "1819" 'MASTERCARD
                        If Mid(NumeroTarjeta, 1, 1) = "5" Then
                        Else
                            nodoHijo("NOMBRE").InnerXml = ""
                            If tipopago = TipoTransaccion.pago Then nodoHijo("NUEVO-SALDO").InnerXml = " "
                            Call jTellerCommon.addJTellerNodes(jxml, 1, "TIPO DE TARJETA NO VALIDA PARA ESTA TRANSACCION", "N", "0")
                            Return jxml.OuterXml
                        End If
                    ' Code 821 requires a number starting with "2" and a selected CAUSA. Causes 4
                    ' and 5 also need ORIGEN-DE-FONDOS-C filled, and set to something other than
                    ' "7".
                    Case "821"

                        If Mid(NumeroTarjeta, 1, 1) = "2" Then
                            ' CAUSA selects how the amount is derived in both later phases. Causes
                            ' 1 and 2 take the current balance, 3 advances whole installments, and
                            ' 4 and 5 take the capital plus balance, with a penalty for 4.
                            If Trim(nodoHijo("CAUSA").InnerXml) = "" Then
                                Call jTellerCommon.addJTellerNodes(jxml, 1, "FAVOR SELECCIONE LA CAUSA PARA ESTA TRANSACCION", "N", "0")
                                Return jxml.OuterXml
                            End If

                            If (Trim(nodoHijo("CAUSA").InnerXml) = "4" Or Trim(nodoHijo("CAUSA").InnerXml) = "5") And Trim(nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml) = "" Then
                                Call jTellerCommon.addJTellerNodes(jxml, 1, "FAVOR SELECCIONE ORIGEN DE LOS FONDOS PARA ESTA TRANSACCION", "N", "0")
                                Return jxml.OuterXml
                            End If

                            Select Case Trim(nodoHijo("CAUSA").InnerXml)
                                Case "4", "5"
                                    ' "7" is the value the amount checks below assign
                                    ' automatically when the amount is under 25% of the authorized
                                    ' capital. For causes 4 and 5 the teller cannot pick it by
                                    ' hand.
                                    If nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml.ToString.Trim = "7" Then
                                        Call jTellerCommon.addJTellerNodes(jxml, 1, "FAVOR SELECCIONE ORIGEN DE LOS FONDOS CORRECTA PARA ESTA TRANSACCION", "N", "0")
                                        Return jxml.OuterXml
                                    End If
                            End Select

                        Else
                            nodoHijo("NOMBRE").InnerXml = ""
                            If tipopago = TipoTransaccion.pago Then nodoHijo("NUEVO-SALDO").InnerXml = " "
                            Call jTellerCommon.addJTellerNodes(jxml, 1, "TIPO DE TARJETA NO VALIDA PARA ESTA TRANSACCION", "N", "0")
                            Return jxml.OuterXml
                        End If

                End Select

            End If

            ' Second test of the same condition. With the prefix checks passed, the validation
            ' phase now queries the processor or the database and fills display fields, without
            ' committing any operation.
            If nodoHijo("VALIDACION").InnerXml = "" And nodoHijo("SECUENCIA").InnerXml = "0" Then
                If tipopago = TipoTransaccion.extrafinanciamiento Then
                    ' Extrafinanciamiento_001 checks the minimums, prices the plan and asks the
                    ' processor for the card's limits. The verification nodes copy PLAZO and
                    ' QN10-VALOR, keeping the values the teller saw beside the editable ones.
                    Dim Promocion As String = nodoHijo("CODIGO-PROMOCIONAL").InnerXml
                    'Ejecuta web de validación
                    result = Extrafinanciamiento_001(moneda, NumeroTarjeta, DatosAMBS, CInt(documento), CDbl(valorpagar), Promocion, jxml)
                    ' Result nodes are blanked first, so a rejected validation leaves no document
                    ' data or authorization from an earlier round.
                    nodoHijo("TIPO-DOCUMENTO").InnerXml = " "
                    nodoHijo("DOCUMENTO").InnerXml = " "
                    nodoHijo("QN10-NUMERO-AUTORIZACION").InnerXml = " "
                    nodoHijo("PLAZO-VERIFICA").InnerXml = Trim(nodoHijo("PLAZO").InnerXml)
                    nodoHijo("VALOR-VERIFICA").InnerXml = Trim(nodoHijo("QN10-VALOR").InnerXml)

                    If result.Codigo = 0 Then
                        ' An empty promotion is stored as "*". Extrafinanciamiento_001 and _002
                        ' both treat "*" the same as empty and pass PromoId as Nothing.
                        nodoHijo("CODIGO-PROMOCIONAL").InnerXml = IIf(Promocion = "", "*", Promocion)
                        Dim tcdata As DatosRespuesta
                        ' The name comes from IsGood. For dollars, with a request document and a
                        ' code other than 1951, 1959, 1960 or 1961, IsGood also runs ValidaIVE,
                        ' and a failure there replaces the name with the limit message.
                        tcdata = IsGood(NumeroTarjeta, moneda, VMedio.Cajas, jxml)
                        nodoHijo("NOMBRE").InnerXml = tcdata.Atributo
                        ' Each Try substitutes a fixed text if assigning that document field
                        ' throws. The values come from Extrafinanciamiento_001, whose result
                        ' starts as IsGood's.
                        Try
                            nodoHijo("TIPO-DOCUMENTO").InnerXml = result.tipo_documento
                        Catch ex As Exception
                            nodoHijo("TIPO-DOCUMENTO").InnerXml = "CEDULA"
                        End Try
                        Try
                            nodoHijo("DOCUMENTO").InnerXml = result.no_documento
                        Catch ex As Exception
                            nodoHijo("DOCUMENTO").InnerXml = "NO EXISTE NUMERO ASOCIADO"
                        End Try
                        ' CUOTA-NIVELADA receives the Pmt result, which is negative for a positive
                        ' amount: 1,000 at a rate of 0.015 over 12 periods gives about -91.68. It
                        ' is 0 when the rate could not be read.
                        nodoHijo("CUOTA-NIVELADA").InnerXml = result.Monto
                        Call jTellerCommon.addJTellerNodes(jxml, 0, "", "S", result.Mensajes)
                    Else
                        nodoHijo("NOMBRE").InnerXml = " "
                        nodoHijo("CUOTA-NIVELADA").InnerXml = " "
                        Call jTellerCommon.addJTellerNodes(jxml, 1, result.Atributo, "N", "0")
                    End If

                Else

                    'Inicio Validaciones
                    Dim saldocapital As Decimal = CDec(0)
                    ' These three totals are declared outside the cause branches, so the summary
                    ' text built later can show the figures that causes 4 and 5 computed.
                    Dim montopenalizacion As Decimal = CDec(0)
                    Dim montocapitalfinal As Decimal = CDec(0)

                    ' Inside this block VALIDACION is empty, so this condition always holds and
                    ' validation always runs for payments and cash advances.
                    If (nodoHijo("VALIDACION").InnerXml = "S" And Not nodoHijo("SECUENCIA").InnerXml = "0") = False Then
                        'Ejecuta web de validación

                        result = ValidaPagoTC(VMedio.Cajas, moneda, NumeroTarjeta, Efectivo, _
                            ChequePropio, ChequeBancos, ChequeExterior, NumeroDocumento, Agencia, Cajero, DatosAMBS)(0)

                        ' ValidaPagoTC records a pre-authorization and then reads the card through
                        ' IsGood. Element 0 holds the card data, and Codigo 0 there means the card
                        ' was found and carries no blocking status.
                        If result.Codigo = 0 Then 'Si el servicio está disponible
                            nodoHijo("NOMBRE").InnerXml = result.Atributo
                            If tipopago = TipoTransaccion.pago Then
                                'Validar que Pago Mínimo no sea números negativos.
                                If result.Saldo_Anterior < 0 Then
                                    ' Negative figures are shown as 0. Because result is changed
                                    ' in place, the summary text below shows the same clamped
                                    ' values.
                                    result.Saldo_Anterior = 0
                                End If
                                If result.Pago_Minimo < 0 Then
                                    result.Pago_Minimo = 0
                                End If
                                nodoHijo("QN11-SALDO-ANTERIOR").InnerXml = result.Saldo_Anterior.ToString
                                nodoHijo("PAGO-MINIMO").InnerXml = result.Pago_Minimo
                                nodoHijo("NUEVO-SALDO").InnerXml = " "
                            End If
                            ' TipoCodigoB is a String compared with an Integer, so "821" matches
                            ' numerically. This block derives the amount to pay from the card's
                            ' extra-financing plan, according to CAUSA.
                            If TipoCodigoB = 821 Then
                                'VALIDA EXTRAFINANCIAMIENTO INGRESANDO RETIROS
                                'SE VALIDA EL MONTO QUE SE DESEA EXTRAFINANCIAR.

                                Dim Plazo As String = CStr(CInt(nodoHijo("CAUSA").InnerXml))
                                Dim Moneda2 As String = nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml
                                ' Plazo is CAUSA passed through CInt, so "03" becomes "3" and a
                                ' non-numeric cause throws into the outer Catch. The String is
                                ' then compared numerically with the Integer cases.
                                Select Case Plazo
                                    Case 1 'MONTO
                                        Dim montocapitalpendiente As Decimal = CDec(0)
                                        Dim montoextra As Decimal = CDec(0)

                                        ' GetSaldoCapital returns the outstanding capital and
                                        ' fills montocapitalpendiente (the authorized amount) and
                                        ' montoextra (the installment) by reference. All three are
                                        ' 0 when the card has no row or the query fails.
                                        saldocapital = GetSaldoCapital(NumeroTarjeta, montocapitalpendiente, montoextra)

                                        'Extraer el 25% de ese monto
                                        Dim porcentaje25 As Decimal = montocapitalpendiente * 0.25
                                        ' Worked example: an authorized amount of 10,000 gives a
                                        ' threshold of 2,500. A current balance of 1,800 is below
                                        ' it, so the origin becomes "7". A balance of 3,000 keeps
                                        ' the teller's origin and is rejected if that origin is
                                        ' blank or "7".
                                        If result.Saldo_Actual < porcentaje25 Then
                                            nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml = "7"
                                        ElseIf nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml.ToString.Trim = "7" Or Trim(nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml) = "" Then
                                            Call jTellerCommon.addJTellerNodes(jxml, 1, "FAVOR SELECCIONE ORIGEN DE LOS FONDOS CORRECTA PARA ESTA TRANSACCION", "N", "0")
                                            Return jxml.OuterXml
                                        End If
                                        'Autorizado extrafinanciamiento  y numero de cuotas
                                        nodoHijo("NUMERO-DE-CUOTAS").InnerXml = 1
                                        ' Cause 1 pays the whole current balance as one
                                        ' installment. VALOR-CUOTA and QN10-VALOR get the same
                                        ' figure, so the execution phase's equality check passes
                                        ' unless the teller edits the amount.
                                        nodoHijo("VALOR-CUOTA").InnerXml = result.Saldo_Actual
                                        nodoHijo("QN10-VALOR").InnerXml = result.Saldo_Actual

                                    ' Cause 2 repeats cause 1's calculation. In the execution
                                    ' phase it is the only cause checked against the amount
                                    ' entered rather than against VALOR-CUOTA.
                                    Case 2 'MONTOLOCAL
                                        Dim montocapitalpendiente As Decimal = CDec(0)
                                        Dim montoextra As Decimal = CDec(0)

                                        saldocapital = GetSaldoCapital(NumeroTarjeta, montocapitalpendiente, montoextra)

                                        'Extraer el 25% de ese monto

                                        Dim porcentaje25 As Decimal = montocapitalpendiente * 0.25
                                        If result.Saldo_Actual < porcentaje25 Then
                                            nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml = "7"
                                        ElseIf nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml.ToString.Trim = "7" Or Trim(nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml) = "" Then
                                            Call jTellerCommon.addJTellerNodes(jxml, 1, "FAVOR SELECCIONE ORIGEN DE LOS FONDOS CORRECTA PARA ESTA TRANSACCION", "N", "0")
                                            Return jxml.OuterXml
                                        End If

                                        'Autorizado extrafinanciamiento  y numero de cuotas
                                        nodoHijo("NUMERO-DE-CUOTAS").InnerXml = 1
                                        nodoHijo("VALOR-CUOTA").InnerXml = result.Saldo_Actual
                                        nodoHijo("QN10-VALOR").InnerXml = result.Saldo_Actual

                                    ' Cause 3 advances whole installments, with the amount set to
                                    ' the installment times the count instead of the current
                                    ' balance.
                                    Case 3 'CUOTAS
                                        Dim montocapitalpendiente As Decimal = CDec(0)
                                        Dim montoextra As Decimal = CDec(0)
                                        Dim ipro As Integer

                                        ' A non-numeric NUMERO-DE-CUOTAS throws into the outer
                                        ' Catch here. A count of 0 is rejected just below.
                                        ipro = CInt(nodoHijo("NUMERO-DE-CUOTAS").InnerXml)
                                        saldocapital = GetSaldoCapital(NumeroTarjeta, montocapitalpendiente, montoextra)

                                        ' Advancing installments also requires a current balance
                                        ' of exactly 0; any pending balance, positive or negative,
                                        ' is rejected.
                                        If ipro = 0 Then
                                            Call jTellerCommon.addJTellerNodes(jxml, 1, "INGRESA LA CANTIDAD DE CUOTAS QUE DESEA ADELANTAR.", "N", "0")
                                            Return jxml.OuterXml
                                        Else
                                            If result.Saldo_Actual <> 0 Then
                                                Call jTellerCommon.addJTellerNodes(jxml, 1, "TIENE SALDO PENDIENTE, NO PUEDE ADELANTAR CUOTA.", "N", "0")
                                                Return jxml.OuterXml
                                            End If
                                        End If
                                        'Extraer el 25% de ese monto
                                        Dim porcentaje25 As Decimal = montocapitalpendiente * 0.25
                                        ' Worked example: an installment of 450 times 3 gives
                                        ' 1,350. That is under the 2,500 threshold of an
                                        ' authorized 10,000, so the origin is forced to "7". With
                                        ' 6 installments, 2,700 needs a teller-chosen origin.
                                        If montoextra * ipro < porcentaje25 Then
                                            nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml = "7"
                                        ElseIf nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml.ToString.Trim = "7" Or Trim(nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml) = "" Then
                                            Call jTellerCommon.addJTellerNodes(jxml, 1, "FAVOR SELECCIONE ORIGEN DE LOS FONDOS CORRECTA PARA ESTA TRANSACCION", "N", "0")
                                            Return jxml.OuterXml
                                        End If

                                        'Autorizado extrafinanciamiento  y numero de cuotas
                                        nodoHijo("QN10-VALOR").InnerXml = montoextra * ipro
                                        nodoHijo("VALOR-CUOTA").InnerXml = montoextra * ipro

                                    ' Causes 4 and 5 settle the plan: outstanding capital plus
                                    ' current balance, plus for cause 4 a penalty of capital times
                                    ' CargoCancelaAnt. With capital 5,000, balance 300 and a rate
                                    ' of 0.05, cause 4 gives 250 + 5,300 = 5,550 and cause 5 gives
                                    ' 5,300.
                                    Case 4, 5 'PlAN TOTAL SELECCIONA MONTO
                                        Dim montocapitalpendiente As Decimal = CDec(0)
                                        Dim montoextra As Decimal = CDec(0)

                                        ' The teller's origin is kept, and an empty one is written
                                        ' as a single space. The 25% test below may then replace
                                        ' it with "7".
                                        nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml = IIf(Moneda2.Length = 0, " ", Moneda2)
                                        'obtiene el saldo capital  pendiente
                                        saldocapital = GetSaldoCapital(NumeroTarjeta, montocapitalpendiente, montoextra)

                                        Dim porcentaje25 As Decimal = montocapitalpendiente * 0.25
                                        ' Here capital plus current balance is compared with the
                                        ' threshold, so the origin rule uses the full amount
                                        ' needed to settle the plan.
                                        If (saldocapital + result.Saldo_Actual) < porcentaje25 Then
                                            nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml = "7"
                                        End If

                                        'Commision es un config, podria ser 0.05 es decir un 5%
                                        Dim commision As Decimal = CDec(ConfigurationSettings.AppSettings.Get("CargoCancelaAnt"))

                                        ' Plazo holds the cause as text. CDbl tells cause 4, which
                                        ' carries the penalty, apart from cause 5.
                                        If CDbl(Plazo) = 4 Then
                                            montopenalizacion = saldocapital * commision
                                            montocapitalfinal = saldocapital + montopenalizacion + result.Saldo_Actual
                                        Else
                                            montocapitalfinal = saldocapital + result.Saldo_Actual
                                        End If

                                        'Autorizado extrafinanciamiento  y numero de cuotas
                                        nodoHijo("NUMERO-DE-CUOTAS").InnerXml = 1
                                        ' The settlement is one installment, and the amount is
                                        ' written to both fields, so the execution-phase check for
                                        ' cause 4 compares matching text.
                                        nodoHijo("VALOR-CUOTA").InnerXml = montocapitalfinal
                                        nodoHijo("QN10-VALOR").InnerXml = montocapitalfinal

                                End Select


                            End If

                            ' retiro becomes the success message. It always shows card and
                            ' customer, shows balances only for payments, and for code 821 adds
                            ' the totals specific to the cause.
                            retiro = "Tarjeta: " & NumeroTarjeta & vbCrLf
                            retiro += "Cliente: " & result.Atributo & vbCrLf
                            If tipopago = TipoTransaccion.pago Then
                                retiro += "Saldo Anterior: " & result.Saldo_Anterior & vbCrLf
                                retiro += "Pago Mínimo: " & result.Pago_Minimo & vbCrLf
                                retiro += "Saldo Actual: " & result.Saldo_Actual & vbCrLf

                                If TipoCodigoB = 821 Then

                                    ' Cause 3 lists the installment count and the QN10-VALOR set
                                    ' above. Causes 4 and 5 list capital and the total, and cause
                                    ' 4 also the penalty. Causes 1 and 2 add nothing more.
                                    Select Case CInt(nodoHijo("CAUSA").InnerXml)
                                        Case 3
                                            retiro += "No. de cuotas adelantar: " & CStr(CInt(nodoHijo("NUMERO-DE-CUOTAS").InnerXml)) & vbCrLf
                                            retiro += "Total a pagar: " & nodoHijo("QN10-VALOR").InnerXml
                                        Case 4, 5

                                            Dim commision As Decimal = CDec(ConfigurationSettings.AppSettings.Get("CargoCancelaAnt"))
                                            ' The Decimal product keeps two decimals, so a rate of
                                            ' 0.05 is shown as "5.00" in the penalty line.
                                            Dim tmpcomision As String = commision * 100
                                            retiro += "Saldo Capital: " & Math.Round(saldocapital, 2) & vbCrLf

                                            If CDbl(nodoHijo("CAUSA").InnerXml) = 4 Then
                                                retiro += "Penalización " & tmpcomision & "%: " & Math.Round(montopenalizacion, 2) & vbCrLf
                                            End If
                                            retiro += "Total a pagar: " & Math.Round(montocapitalfinal, 2)

                                    End Select

                                End If

                            End If

                            ' The success reply carries the summary as its message. A failed
                            ' validation instead clears the name and shows the reason supplied by
                            ' IsGood or by the pre-authorization.
                            Call jTellerCommon.addJTellerNodes(jxml, 0, "", "S", retiro)
                        Else
                            nodoHijo("NOMBRE").InnerXml = ""
                            If tipopago = TipoTransaccion.pago Then nodoHijo("NUEVO-SALDO").InnerXml = " "
                            Call jTellerCommon.addJTellerNodes(jxml, 1, result.Atributo, "N", "0")
                        End If

                    End If

                End If

                ' Every path of the validation phase that did not return earlier ends here, with
                ' the modified document.
                Return jxml.OuterXml

            ElseIf nodoHijo("VALIDACION").InnerXml = "S" And nodoHijo("SECUENCIA").InnerXml = "0" Then

                ' Execution for extra-financing. Extrafinanciamiento_002 sends the operation and
                ' records it. It returns the authorization in Atributo and "name;document
                ' type;document number" in Mensajes.
                If tipopago = TipoTransaccion.extrafinanciamiento Then
                    Dim Promocion As String = nodoHijo("CODIGO-PROMOCIONAL").InnerXml
                    Dim result2() As DatosRespuesta
                    'Se dispara el extrafinanciamiento
                    result2 = Extrafinanciamiento_002(VMedio.Cajas, moneda, idtransaccion, NumeroTarjeta, _
                        CInt(documento), CDbl(valorpagar), CInt(Agencia), Cajero, Promocion, DatosAMBS, jxml)

                    ' CDbl("000") is 0, so both tests are the same success check.
                    If result2(0).Codigo = 0 Or result2(0).Codigo = CDbl("000") Then
                        nodoHijo("CUOTA-NIVELADA").InnerXml = result2(0).Monto
                        ' Only the first six characters of Atributo, the reply's authorization,
                        ' are shown. SECUENCIA receives idtransaccion, the document that the
                        ' reversal phase later sends back.
                        nodoHijo("QN10-NUMERO-AUTORIZACION").InnerXml = Mid(result2(0).Atributo, 1, 6)
                        nodoHijo("SECUENCIA").InnerXml = idtransaccion
                        Call jTellerCommon.addJTellerNodes(jxml, 0, "", "S", "0")
                        Dim documento1 As Object
                        documento1 = Split(result2(0).Mensajes, ";")

                        ' The document type and number from the reply fill the nodes only when
                        ' validation left them empty. Mensajes "NAME;Cedula;123" gives "Cedula" at
                        ' index 1 and "123" at index 2.
                        nodoHijo("TIPO-DOCUMENTO").InnerXml = IIf(nodoHijo("TIPO-DOCUMENTO").InnerXml.ToString.Length = 0, documento1(1), nodoHijo("TIPO-DOCUMENTO").InnerXml)
                        documento1 = Split(result2(0).Mensajes, ";")
                        nodoHijo("DOCUMENTO").InnerXml = IIf(nodoHijo("DOCUMENTO").InnerXml.ToString.Length = 0, documento1(2), nodoHijo("DOCUMENTO").InnerXml)
                    Else
                        Dim metodo As String = "EXTRAFINANCIAMIENTO RECHAZADO"
                        ' Both element codes and the message are written to the frame log before
                        ' the rejection reply is added.
                        Call InsertaLog(metodo, CStr(result2(0).Codigo) & "----" & CStr(result2(1).Codigo) & "----" & result2(0).Mensajes)
                        Call jTellerCommon.addJTellerNodes(jxml, 1, "EXTRAFINANCIAMIENTO NO ACEPTADO " & result2(0).Mensajes, "N", "0")
                    End If

                ElseIf tipopago = TipoTransaccion.pago Then
                    ' Execution for payments. Code 821 rules are checked again against the amount
                    ' entered, dollar cash goes through ValidaIVE, and the pre-authorization and
                    ' card check run again. Only after all of these does PagoTarjeta send the
                    ' payment.
                    Dim result3() As DatosRespuesta
                    If TipoCodigoB = 821 Then
                        Select Case CInt(nodoHijo("CAUSA").InnerXml)
                            Case 2
                                Dim montocapitalpendiente As Decimal = CDec(0)
                                Dim montoautorizadoext As Decimal = CDec(0)
                                Dim montoextra As Decimal = CDec(0)

                                montoautorizadoext = GetSaldoCapital(NumeroTarjeta, montocapitalpendiente, montoextra)
                                'Extraer el 25% de ese monto
                                Dim porcentaje25 As Decimal = montocapitalpendiente * 0.25
                                ' Cause 2 compares the entered QN10-VALOR with 25% of the
                                ' authorized amount, forcing origin "7" for small payments and
                                ' requiring a real origin otherwise. A non-numeric amount makes
                                ' CDec throw into the outer Catch.
                                If CDec(nodoHijo("QN10-VALOR").InnerXml.ToString) < porcentaje25 Then
                                    nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml = "7"
                                ElseIf nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml.ToString.Trim = "7" Or Trim(nodoHijo("ORIGEN-DE-FONDOS-C").InnerXml) = "" Then
                                    Call jTellerCommon.addJTellerNodes(jxml, 1, "FAVOR SELECCIONE ORIGEN DE LOS FONDOS CORRECTA PARA ESTA TRANSACCION", "N", "0")
                                    Return jxml.OuterXml
                                End If

                            ' Causes 1, 3 and 4 must pay exactly the figure computed during
                            ' validation. The comparison is on node text, so "100" and "100.00"
                            ' count as different.
                            Case 1, 3, 4
                                'Compara si es un pago a cuotas en el valor de pago verifica que sea igual al valor de la cuota el pago

                                If Not nodoHijo("VALOR-CUOTA").InnerXml = nodoHijo("QN10-VALOR").InnerXml Then
                                    Call jTellerCommon.addJTellerNodes(jxml, 1, "EL VALOR A PAGAR DEBE DE SER EL TOTAL DE LA CUOTA, FAVOR VERIFICAR.", "N", "0")
                                    Return jxml.OuterXml
                                End If
                        End Select
                    End If
                    ' respuestaive stays True for quetzales, so the IVE check below runs only for
                    ' dollar payments.
                    Dim respuestaive As Boolean = True
                    Dim mensajerror As String = String.Empty
                    Dim DatosRespIVE As New DatosRespuesta

                    'Validación de monto retiro dolares
                    If moneda = VMoneda.Dolares Then
                        respuestaive = ValidaIVE(jxml, NumeroTarjeta, DatosRespIVE)
                    End If
                    If respuestaive Then
                        Dim SaldoCuenta() As DatosRespuesta
                        'ejecuta Preautorización
                        SaldoCuenta = ValidaPagoTC(VMedio.Cajas, moneda, NumeroTarjeta, Efectivo, _
                            ChequePropio, ChequeBancos, ChequeExterior, NumeroDocumento, Agencia, Cajero, DatosAMBS)

                        ' Codigo is used as a condition. A pre-authorization failure (710), an
                        ' unknown card (2), a blocked card (1 or 110) or any error code stops the
                        ' payment before the processor is contacted.
                        If SaldoCuenta(0).Codigo Then
                            nodoHijo("NOMBRE").InnerXml = ""
                            If tipopago = TipoTransaccion.pago Then
                                nodoHijo("NUEVO-SALDO").InnerXml = " "
                            End If
                            Call jTellerCommon.addJTellerNodes(jxml, 1, SaldoCuenta(0).Atributo, "N", "0")
                            Return jxml.OuterXml
                        End If

                        ' PagoTarjeta returns the processor result in element 0 and the database
                        ' record in element 1. The branches below read both.
                        result3 = PagoTarjeta(VMedio.Cajas, moneda, NumeroTarjeta, Efectivo, ChequePropio, _
                            ChequeBancos, ChequeExterior, NumeroDocumento, Agencia, Cajero, DatosAMBS)

                        Dim mensaje As String = String.Empty
                        Dim nauto As String = String.Empty
                        ' Both the processor and the record succeeded. nauto is the six-character
                        ' authorization, or the current HHmmss when the reply carries none or a
                        ' shorter value. An empty authorization also switches the message to the
                        ' offline text.
                        If result3(0).Codigo = 0 And result3(1).Codigo = 0 Then
                            If Mid(result3(0).Atributo, 1, 6) = "" Or Mid(result3(0).Atributo, 1, 6) = Nothing Then
                                nauto = DateTime.Now.Hour.ToString.PadLeft(2, "0"c) + DateTime.Now.Minute.ToString.PadLeft(2, "0"c) + DateTime.Now.Second.ToString.PadLeft(2, "0"c)
                                mensaje = "Pago aplicado fuera de Línea.".ToUpper
                            Else
                                mensaje = "PAGO ACEPTADO EN LINEA"
                                nauto = Mid(result3(0).Atributo, 1, 6)
                                If (nauto = "0") Or nauto = "" Or nauto = Nothing Or nauto.Length < 6 Then
                                    nauto = DateTime.Now.Hour.ToString.PadLeft(2, "0"c) + DateTime.Now.Minute.ToString.PadLeft(2, "0"c) + DateTime.Now.Second.ToString.PadLeft(2, "0"c)
                                End If
                            End If

                            nodoHijo("SECUENCIA").InnerXml = nauto

                            'Ocasionalmente la secuencia puede venir como 0, y deja en blanco esta variable
                            If nodoHijo("SECUENCIA").InnerXml = "0" Then
                                nodoHijo("SECUENCIA").InnerXml = DateTime.Now.Hour.ToString.PadLeft(2, "0"c) + DateTime.Now.Minute.ToString.PadLeft(2, "0"c) + DateTime.Now.Second.ToString.PadLeft(2, "0"c)
                            End If

                            Call jTellerCommon.addJTellerNodes(jxml, 0, "", "S", mensaje)
                            Dim documento2 As Object
                            ' Mensajes comes from GetNewSaldo as "minimum;balance", so index 1 is
                            ' the new balance: "Q. 150.00;Q. 1,234.50" shows "Nuevo Saldo: Q.
                            ' 1,234.50". The error form "E. 0.00;E. 0.00;text" still has an index
                            ' 1.
                            documento2 = Split(result3(0).Mensajes, ";")
                            nodoHijo("NUEVO-SALDO").InnerXml = "Nuevo Saldo: " & documento2(1)
                        ElseIf result3(0).Codigo = 0 And Not result3(1).Codigo = 0 Then
                            ' The processor accepted but the database record failed. The case is
                            ' logged, and the rejection shows the record's message.
                            InsertaLog("PAGO RECHAZADO", CStr(result3(0).Codigo) & "----" _
                                         & CStr(result3(1).Codigo) & result3(1).Atributo)
                            Call jTellerCommon.addJTellerNodes(jxml, 1, "PAGO NO ACEPTADO " & result3(1).Atributo, "N", "0")
                        ElseIf result3(0).Codigo = 998 Or result3(0).Codigo = 987 Or result3(0).Codigo = 99 Then
                            nodoHijo("SECUENCIA").InnerXml = DateTime.Now.Hour.ToString.PadLeft(2, "0"c) + DateTime.Now.Minute.ToString.PadLeft(2, "0"c) + DateTime.Now.Second.ToString.PadLeft(2, "0"c)
                            Call jTellerCommon.addJTellerNodes(jxml, 0, "", "S", "PAGO ACEPTADO FUERA DE LINEA")
                            Dim documento3 As Object
                            documento3 = Split(result3(0).Mensajes, ";")
                            If result3(0).Codigo = 998 Then
                                nodoHijo("NUEVO-SALDO").InnerXml = "Nuevo Saldo: " & documento3(1)
                            Else
                                nodoHijo("NUEVO-SALDO").InnerXml = "Nuevo Saldo: "
                            End If
                        Else
                            ' Any other combination, including a processor error code, is logged
                            ' and rejected with element 0's text, which PagoTarjeta replaced with
                            ' the VerError description.
                            InsertaLog("PAGO RECHAZADO", CStr(result3(0).Codigo) & "----" _
                                         & CStr(result3(1).Codigo))
                            Call jTellerCommon.addJTellerNodes(jxml, 1, "PAGO NO ACEPTADO " & result3(0).Atributo, "N", "0")
                        End If
                    Else
                        ' ValidaIVE reported either the dollar-cash limit or the need to update
                        ' customer data. Its code and text are logged and shown.
                        InsertaLog("PAGO RECHAZADO", CStr(DatosRespIVE.Codigo) & "----" & CStr(DatosRespIVE.Atributo))
                        Call jTellerCommon.addJTellerNodes(jxml, 1, "PAGO NO ACEPTADO " & DatosRespIVE.Atributo, "N", "0")
                    End If

                ElseIf tipopago = TipoTransaccion.retiro Then

                    'Consesion de efectivo por trama.
                    Dim CodAuto As String = ""
                    ' ID-AUTORIZACION is checked by ValidaRetiro through
                    ' psp_ValidaCodigoRetiroAgencia and is stored with the advance by
                    ' InsertaRetiro.
                    CodAuto = Trim(nodoHijo("ID-AUTORIZACION").InnerXml)
                    'El nodo ID-AUTORIZACION mandará el codigo ingresado
                    Dim result3() As DatosRespuesta
                    ' CDbl(valorpagar) and CInt(Agencia) throw into the outer Catch on non-numeric
                    ' input. If ValidaRetiro rejects, only element 0 is set and element 1 keeps
                    ' its default code 0.
                    result3 = AdelantoEfectivo(moneda, NumeroTarjeta, CDbl(valorpagar), Expiracion, NumeroDocumento, _
                                CInt(Agencia), Cajero, DatosAMBS, jxml, CodAuto)

                    If result3(0).Codigo = 0 And result3(1).Codigo = 0 Then
                        ' SECUENCIA receives the six reply characters after the code, the same
                        ' authorization stored with the advance record.
                        nodoHijo("SECUENCIA").InnerXml = Mid(result3(0).Atributo, 1, 6)
                        Call jTellerCommon.addJTellerNodes(jxml, 0, "", "S", "0")
                    Else
                        Call jTellerCommon.addJTellerNodes(jxml, 1, "ADELANTO DE EFECTIVO NO ACEPTADO " & result3(0).Atributo, "N", "0")
                    End If

                End If

                Return jxml.OuterXml

            ElseIf nodoHijo("VALIDACION").InnerXml = "S" And Not nodoHijo("SECUENCIA").InnerXml = "0" Then

                ' Reversal phase: SECUENCIA holds the value written during execution. Only
                ' extra-financing sends it; payment and advance reversals find their record by
                ' card, amount and document number.
                If tipopago = TipoTransaccion.extrafinanciamiento Then
                    idtransaccion = Trim(nodoHijo("SECUENCIA").InnerXml)
                    ' CInt(documento) is the term read from PLAZO, DatosAMBS is the license, and
                    ' idtransaccion now holds the saved sequence.
                    respuestas = Extrafinanciamiento_003(VMedio.Cajas, moneda, NumeroTarjeta, CInt(documento), DatosAMBS, idtransaccion, jxml)

                ElseIf tipopago = TipoTransaccion.pago Then
                    ' valorpagar is passed as text to a Double parameter and converted implicitly,
                    ' so a non-numeric amount throws into the outer Catch.
                    respuestas = RevPagoTarjeta(VMedio.Cajas, moneda, NumeroTarjeta, valorpagar, NumeroDocumento, DatosAMBS)

                ElseIf tipopago = TipoTransaccion.retiro Then
                    ' The advance reversal sends the valorpagar amount and the document number.
                    ' jxml supplies agency and cashier for the web-service routing check.
                    respuestas = RevAdelantoEfectivo(VMedio.Cajas, moneda, NumeroTarjeta, valorpagar, NumeroDocumento, DatosAMBS, jxml)

                End If

                ' All three reversals put the processor result in element 0 and the database
                ' reversal in element 1, and both must be 0.
                If respuestas(0).Codigo = 0 And respuestas(1).Codigo = 0 Then
                    Call jTellerCommon.addJTellerNodes(jxml, 0, "", "S", "0")
                Else
                    Call jTellerCommon.addJTellerNodes(jxml, 1, "REVERSO NO ACEPTADO", "N", "0")
                End If

                Return jxml.OuterXml
            End If


        Catch ex As Exception
            ' The log entry flattens the stack trace onto one line by replacing line breaks with
            ' "*", and includes the whole request XML.
            common.writeToBULog(String.Format("TARJETA TALLETRA|EXCEPCIÓN|{0}|{1}|{2}|{3}", Now, ex.Message, ex.StackTrace.Replace(vbNewLine, "*"), jtellerxml))
            ' The exception message becomes the rejection text, in the same form used by every
            ' other rejection in this method.
            Call jTellerCommon.addJTellerNodes(jxml, 1, ex.Message, "N", "0")
            Return jxml.OuterXml
        End Try

    End Function

    ''' <summary>
    ''' Returns True for a date that falls on Saturday or Sunday. A weekday date leaves the
    ''' function's default False, and a value IsDate rejects returns False explicitly; "abc" gives
    ''' False.
    ''' </summary>
    Public Shared Function FncFindeSemana(ByVal ObjFecha) As Boolean
        If IsDate(ObjFecha) = True Then
            If Weekday(ObjFecha) = vbSunday Or Weekday(ObjFecha) = vbSaturday Then FncFindeSemana = True
        Else
            FncFindeSemana = False
        End If
    End Function

    ''' <summary>
    ''' Writes one row to LOG_LIBERACION_RESERVAS, stamped with the server's GETDATE(). All values
    ''' go as parameters. Any failure, including failure to open the connection, is swallowed after
    ''' closing it, so the caller gets no result either way.
    ''' </summary>
    Public Shared Sub SubInsertaBitacoraEnvioLib(ByVal StrTarjeta As String, ByVal DecMonto As Decimal, ByVal IntMoneda As Integer, _
                ByVal StrTipoPago As String, ByVal IntAutorizacion As Integer, ByVal IntDocumento As Integer, ByVal StrMensaje As String)

        Dim Conn As New SqlClient.SqlConnection
        Dim Cmd As New SqlClient.SqlCommand
        Dim StrSql As String = String.Empty

        ' The connection created in the declaration is replaced here, and only this one is opened
        ' and closed.
        Conn = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings.Get("SqlVISA"))
        Try
            Cmd = New SqlClient.SqlCommand("INSERT INTO LOG_LIBERACION_RESERVAS (FECHA,TARJETA,MONTO,MONEDA,TIPOPAGO,NOAUTORIZACION,NODOCUMENTO,MENSAJE) VALUES(GETDATE(),@TARJETA,@MONTO,@MONEDA,@TIPOPAGO,@AUTORIZACION,@DOCUMENTO,@MENSAJE)", Conn)
            Cmd.CommandType = CommandType.Text
            Cmd.Connection.Open()

            Cmd.Parameters.Add(New SqlClient.SqlParameter("@TARJETA", StrTarjeta))
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@MONTO", DecMonto))
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@MONEDA", IntMoneda))
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@TIPOPAGO", StrTipoPago))
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@AUTORIZACION", IntAutorizacion))
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@DOCUMENTO", IntDocumento))
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@MENSAJE", StrMensaje))
            Cmd.ExecuteNonQuery()

            Cmd.Connection.Close()
        Catch ex As Exception
            Cmd.Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Maps a processor code to a text using ListadoErrores.xml in the application folder. The
    ''' document element is expected at ChildNodes(1), after a declaration; each child carries the
    ''' numeric code as first attribute and the text as second. The first match wins, and no match
    ''' returns "[NO EXISTE INFORMACION]". The file is read on every call and needs an HTTP context
    ''' for MapPath.
    ''' </summary>
    Public Shared Function VerError(ByVal Codigo As Integer) As String
        Dim myXML As New XmlDocument
        Dim resultado As String
        Dim i As Integer
        resultado = "[NO EXISTE INFORMACION]"
        myXML.Load(Web.HttpContext.Current.Server.MapPath("ListadoErrores.xml"))
        For i = 0 To myXML.ChildNodes(1).ChildNodes.Count - 1
            ' Codes are compared as numbers, so "012" in the file matches 12. A non-numeric first
            ' attribute makes CDbl throw to the caller.
            If CDbl(myXML.ChildNodes(1).ChildNodes(i).Attributes(0).Value) = Codigo Then
                resultado = myXML.ChildNodes(1).ChildNodes(i).Attributes(1).Value
                Exit For
            End If
        Next
        myXML = Nothing
        Return resultado
    End Function

    ''' <summary>
    ''' Sends a card payment to the processor and records it through sp_PagoVisa. Element 0 holds
    ''' the processor code, the reply text, a balance figure and GetNewSaldo's "minimum;balance" in
    ''' Mensajes; element 1 holds the database result. The record status is "A" with the reply's
    ''' authorization, "N" when rejected, "D" for code 99 or no link, and "T" on a read timeout.
    ''' </summary>
    Public Shared Function PagoTarjeta(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Efectivo As Double, _
                ByVal ChequeP As Double, ByVal ChequeL As Double, ByVal ChequeE As Double, ByVal NoDoc As String, _
                ByVal Agencia As Integer, ByVal Usuario As String, ByVal Licencia As String) As DatosRespuesta()
        Dim objSocket As Sockets
        Dim Documento As String
        Dim Respuesta(2) As DatosRespuesta
        ' A failed license check returns code 1000 in both elements, because Respuesta(1) =
        ' Respuesta(0) copies the structure.
        If Not GetLicense(Licencia) Then
            Respuesta(0).Codigo = 1000
            Respuesta(0).Atributo = "Usted no está autorizado para utilizar este servicio"
            Respuesta(0).Monto = 0
            Respuesta(1) = Respuesta(0)
            Return Respuesta
        End If
        Dim Estado As Integer
        Dim Recibido, Trama As String
        Dim Organizacion As String

        ' Organizacion is the three-digit form of the currency. A value outside the two VMoneda
        ' members leaves it Nothing.
        Select Case Moneda
            Case VMoneda.Quetzales
                Organizacion = "094"
            Case VMoneda.Dolares
                Organizacion = "194"
        End Select
        ' The document is the channel digit followed by NoDoc zero-padded to 16: Cajas with "123"
        ' gives "10000000000000123". Bamcel has no case, which leaves Documento Nothing.
        Select Case Medio
            Case VMedio.Cajas
                Documento = "1" & NoDoc.PadLeft(16, "0"c)
            Case VMedio.ViaNet
                Documento = "2" & NoDoc.PadLeft(16, "0"c)
            Case VMedio.guateACH
                Documento = "4" & NoDoc.PadLeft(16, "0"c)
        End Select

        ' Cash plus own-bank cheques cannot be combined with other-bank or foreign cheques in one
        ' payment. For example, 100 in cash plus 50 in other-bank cheques returns code 700 and a
        ' record with status "N", without contacting the processor.
        If Efectivo + ChequeP > 0 AndAlso ChequeL + ChequeE > 0 Then
            Respuesta(0).Codigo = 700
            Respuesta(0).Atributo = "00000000000000 Por favor ingrese solo una forma de pago.".PadRight(60)
            Respuesta(1) = InsertaPago(Moneda, Medio, Tarjeta.Trim, Documento, Efectivo, ChequeP, ChequeL, ChequeE, Agencia, Usuario, "000000", "N")
            Return Respuesta
        End If

        Try
            objSocket = New Sockets
            ' Amounts go in cents as 11 digits: cash plus own cheques, then other-bank cheques,
            ' then foreign cheques, so 150.25 becomes "00000015025". The frame ends with the
            ' 17-character document and CrLf.
            Trama = "094777" & Now.ToString("HHmmss") & "BANCO DALDEVIO 06019072" & Organizacion & "000" & Tarjeta.Trim _
                & String.Format("{0:00000000000}", (Efectivo + ChequeP) * 100) _
                & String.Format("{0:00000000000}", ChequeL * 100) _
                & String.Format("{0:00000000000}", ChequeE * 100) _
                & Documento & vbCrLf
            ' GetConnection returns 0 on success or a nonzero failure code. Only 0 and 10061 have
            ' a case in the Select below.
            Estado = Sockets.GetConnection()
            Select Case Estado
                Case 0
                    InsertaLog("SEND6019", Trama)
                    Recibido = Sockets.Connect(Trama)
                    InsertaLog("RECV6019", Recibido)
                    ' The first three reply characters are the result code, and CInt throws into
                    ' the Catch if they are not numeric. Failures inside Connect come back as text
                    ' starting with "666".
                    Respuesta(0).Codigo = CInt(Recibido.Substring(0, 3))
                    Respuesta(0).Atributo = Recibido.Substring(3)
                    ' guateACH payments skip the balance figure, so Monto stays 0 for that
                    ' channel.
                    If Medio <> VMedio.guateACH Then
                        ' Only the chosen branch runs. A reply without "TRANSACCION OPERADA" must
                        ' reach 52 characters; a shorter one throws into the Catch below.
                        If Not Recibido.Substring(3).StartsWith("TRANSACCION OPERADA") Then
                            ' Appending "0" to the trimmed field turns an all-blank field into 0
                            ' instead of a failed CDbl.
                            Respuesta(0).Monto = CDbl(Recibido.Substring(38, 14).Trim & "0") + Efectivo + ChequeP + ChequeL
                        Else
                            ' When the reply says the operation was processed, the balance comes
                            ' from psp_NuevoSaldoPagosReenviados instead of from the reply.
                            Respuesta(0).Monto = fnObtieneNuevoSaldo(Moneda, Tarjeta)
                        End If
                    End If
                    If Respuesta(0).Codigo = 0 Then
                        ' Reply characters 3 to 8 are the authorization stored with an accepted
                        ' payment.
                        Respuesta(1) = InsertaPago(Moneda, Medio, Tarjeta.Trim, Documento, Efectivo, ChequeP, ChequeL, ChequeE, Agencia, Usuario, Recibido.Substring(3, 6), "A")
                    ElseIf Respuesta(0).Codigo = 99 Then
                        ' For code 99 the authorization text is replaced by the current HHmmss,
                        ' and the record is written with "000000".
                        Respuesta(0).Atributo = Now.ToString("HHmmss")
                        Respuesta(1) = InsertaPago(Moneda, Medio, Tarjeta.Trim, Documento, Efectivo, ChequeP, ChequeL, ChequeE, Agencia, Usuario, "000000", "D")
                    ElseIf Respuesta(0).Codigo <> 0 Then
                        Respuesta(0).Atributo = VerError(CInt(Recibido.Substring(0, 3))).PadRight(100)
                        Respuesta(1) = InsertaPago(Moneda, Medio, Tarjeta.Trim, Documento, Efectivo, ChequeP, ChequeL, ChequeE, Agencia, Usuario, "000000", "N")
                    End If
                ' With no link to the processor, the payment is still recorded with status "D" and
                ' an HHmmss authorization. Code 998 lets WSInterfazTarjetaVISA accept it offline.
                Case 10061
                    Respuesta(0).Codigo = 998
                    Respuesta(0).Atributo = Now.ToString("HHmmss")
                    Respuesta(0).Monto = 0
                    Respuesta(1) = InsertaPago(Moneda, Medio, Tarjeta.Trim, Documento, Efectivo, ChequeP, ChequeL, ChequeE, Agencia, Usuario, Now.ToString("HHmmss"), "D")
            End Select
            ' Mensajes is filled on every path that leaves the Select normally, including 99 and
            ' 998.
            Respuesta(0).Mensajes = GetNewSaldo(Tarjeta.Trim, Moneda)
        Catch ex As Exception
            ' Connect does not catch I/O errors, so a receive timeout surfaces here and is
            ' recognised by its message text. The payment is recorded with status "T" under "99"
            ' plus the unpadded NoDoc, and code 987 is returned when that record succeeds.
            If ex.Message.ToString.Trim = "Unable to read data from the transport connection." Then
                Respuesta(1) = InsertaPago(Moneda, Medio, Tarjeta.Trim, "99" & NoDoc, Efectivo, ChequeP, ChequeL, ChequeE, Agencia, Usuario, Now.ToString("HHmmss"), "T")
                If Respuesta(1).Codigo = 0 Then
                    Respuesta(0).Codigo = 987
                    Respuesta(0).Atributo = Now.ToString("HHmmss") & "Se excedió el tiempo de espera. " & ex.Message
                    Respuesta(0).Monto = 0
                Else
                    Respuesta(0).Codigo = Respuesta(1).Codigo
                    Respuesta(0).Atributo = Respuesta(1).Atributo
                    Respuesta(0).Monto = Respuesta(1).Monto
                End If
            Else
                ' Other failures go to the business log and are reported in element 1, with the
                ' inputs joined by "::". Element 0 keeps whatever had been set before the
                ' exception.
                common.writeToBULog("TARJETA TALLETRA|EXCEPCION PAGO|" & ex.Message & vbCrLf & ex.StackTrace)
                Respuesta(1).Codigo = 999
                Respuesta(1).Atributo = ex.Message & "::" & CStr(Moneda) & "::" & CStr(Medio) & "::" & Tarjeta.Trim & "::" & Documento _
                    & "::" & CStr(Efectivo) & "::" & CStr(ChequeL) & "::" & CStr(ChequeE) & "<--"
            End If
        Finally
            ' The socket is closed on every path through the Try. The earlier returns happen
            ' before any socket was opened.
            Sockets.CloseConn()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Reverses a payment; ViaNet reversals are refused with code 5. IsOnline picks the route. A
    ''' payment recorded with status "A" is reversed at the processor, then in the database through
    ''' sp_RevPagoVisa. Any other state, or no record, is reversed in the database only, with that
    ''' result copied to both elements.
    ''' </summary>
    Public Shared Function RevPagoTarjeta(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Monto As Double, _
                ByVal NoDoc As String, ByVal Licencia As String) As DatosRespuesta()
        Dim objSocket As Sockets
        Dim Documento As String
        Dim Respuesta(2) As DatosRespuesta
        If Not GetLicense(Licencia) Then
            Respuesta(0).Codigo = 1000
            Respuesta(0).Atributo = "Usted no está autorizado para utilizar este servicio"
            Respuesta(1) = Respuesta(0)
            Return Respuesta
        End If
        ' The ViaNet refusal happens before any socket or database work.
        If Medio = VMedio.ViaNet Then
            Respuesta(0).Codigo = 5
            Respuesta(0).Atributo = "NO SE PUEDE REVERSAR DESDE VIANET"
            Respuesta(1).Codigo = 5
            Respuesta(1).Atributo = "NO SE PUEDE REVERSAR DESDE VIANET"
            Return Respuesta
        End If
        Dim Estado As Integer
        Dim Recibido, Trama As String
        Dim Organizacion As String

        Select Case Moneda
            Case VMoneda.Quetzales
                Organizacion = "094"
            Case VMoneda.Dolares
                Organizacion = "194"
        End Select
        Select Case Medio
            Case VMedio.Cajas
                Documento = "1" & NoDoc.PadLeft(16, "0"c)
            Case VMedio.ViaNet
                Documento = "2" & NoDoc.PadLeft(16, "0"c)
        End Select

        Try
            If IsOnline(Moneda, Tarjeta, Documento, Monto) Then
                objSocket = New Sockets
                ' The reversal frame carries one 11-digit cent amount, so 150.25 becomes
                ' "00000015025", followed by the 17-character document.
                Trama = "094777" & Now.ToString("HHmmss") & "BANCO DALDEVIO 06020050" & Organizacion & "000" & Tarjeta.Trim _
                    & String.Format("{0:00000000000}", Monto * 100) & Documento & vbCrLf
                Estado = Sockets.GetConnection()
                Select Case Estado
                    Case 0
                        InsertaLog("SEND6020", Trama)
                        Recibido = Sockets.Connect(Trama)
                        InsertaLog("RECV6020", Recibido)
                        Respuesta(0).Codigo = CInt(Recibido.Substring(0, 3))
                        Respuesta(0).Atributo = Recibido.Substring(3)
                        Respuesta(0).Monto = 0
                        ' Only a successful processor reversal touches the database. Otherwise
                        ' element 1 gets 550, so the caller's both-zero test fails.
                        If Respuesta(0).Codigo = 0 Then
                            Respuesta(1) = ReversaPago(Moneda, Tarjeta, Documento, Monto)
                        Else
                            Respuesta(0).Atributo = VerError(CInt(Recibido.Substring(0, 3))).PadRight(100)
                            Respuesta(1).Codigo = 550
                            Respuesta(1).Atributo = "Existe un error."
                        End If
                    ' With no link, element 1 keeps its default code 0, but the 998 in element 0
                    ' still fails the caller's both-zero test.
                    Case 10061
                        Respuesta(0).Codigo = 998
                        Respuesta(0).Atributo = "No es posible obtener enlace con nuestro procesador."
                End Select
            Else
                ' Element 1 is a copy of element 0, so the caller's both-zero test sees the
                ' database result twice.
                Respuesta(0) = ReversaPago(Moneda, Tarjeta, Documento, Monto)
                Respuesta(1) = Respuesta(0)
            End If
        Catch ex As Exception
            Respuesta(0).Codigo = 999
            Respuesta(0).Atributo = ex.Message
        Finally
            Sockets.CloseConn()
        End Try
        Return Respuesta
    End Function

    Private Shared Function fnObtieneNuevoSaldo(ByVal Moneda As VMoneda, ByVal tarjeta As String) As Double
        Dim cmd As SqlCommand
        Dim Saldo As Double = 0
        Try
            cmd = New SqlCommand("psp_NuevoSaldoPagosReenviados", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            If cmd.Connection.State = ConnectionState.Closed Then
                cmd.Connection.Open()
            End If
            Dim prmRC As New SqlParameter("@RC", SqlDbType.BigInt)
            Dim prmSaldo As New SqlParameter("@SALDO", SqlDbType.Money)
            prmRC.Direction = ParameterDirection.ReturnValue
            prmSaldo.Direction = ParameterDirection.Output
            cmd.Parameters.Clear()
            cmd.Parameters.Add(prmRC)
            cmd.Parameters.Add(prmSaldo)
            cmd.Parameters.Add(New SqlParameter("@TARJETA", tarjeta))
            cmd.Parameters.Add(New SqlParameter("@ORGANIZACION", Moneda))
            cmd.ExecuteNonQuery()
            ' Output parameter values stay on the command after ExecuteNonQuery, so reading @SALDO
            ' after closing still gets the procedure's value.
            If cmd.Connection.State = ConnectionState.Open Then
                cmd.Connection.Close()
            End If
            Saldo = Convert.ToDouble(cmd.Parameters("@SALDO").Value)
        Catch ex As SqlException
            Saldo = 0
        Catch ex As Exception
            Saldo = 0
        Finally
            cmd = Nothing
        End Try
        Return Saldo
    End Function

    ''' <summary>
    ''' Performs a cash advance. ValidaRetiro first checks the agency authorization code, and a
    ''' nonzero result returns at once with element 1 empty. The frame then goes through the web
    ''' service or the socket, and the result is recorded through sp_RetiroVisa with status "A" or
    ''' "N". Element 0 holds the processor result and element 1 the record.
    ''' </summary>
    Public Shared Function AdelantoEfectivo(ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Monto As Double, ByVal FechaVence As String, _
                ByVal NoDoc As String, ByVal Agencia As Integer, ByVal Usuario As String, ByVal Licencia As String, _
                ByVal jxml As XmlDocument, Optional ByVal CodigoAuto As String = "") As DatosRespuesta()
        Dim objSocket As Sockets
        Dim Documento As String
        Dim Respuesta(2) As DatosRespuesta
        If Not GetLicense(Licencia) Then
            Respuesta(0).Codigo = 1000
            Respuesta(0).Atributo = "Usted no está autorizado para utilizar este servicio"
            Respuesta(1) = Respuesta(0)
            Return Respuesta
        End If
        Dim Estado As Integer
        Dim Recibido, Trama, UsaWsTrama As String
        Dim wsTrama As wsGestorTramas.wsProcesaTrama
        Dim Organizacion As String

        Select Case Moneda
            Case VMoneda.Quetzales
                Organizacion = "094"
            Case VMoneda.Dolares
                Organizacion = "194"
        End Select
        ' Cash advances always use the Cajas channel digit: "1" followed by NoDoc padded to 16.
        Documento = "1" & NoDoc.PadLeft(16, "0"c)

        ' ValidaRetiro receives the three-digit organization text, not the VMoneda value.
        Respuesta(0) = ValidaRetiro(Organizacion, Tarjeta, Monto, Agencia, Usuario, CodigoAuto)
        If Respuesta(0).Codigo <> 0 Then
            Return Respuesta
        End If

        Try
            wsTrama = New wsGestorTramas.wsProcesaTrama
            UsaWsTrama = ConfigurationSettings.AppSettings.Get("wsTrama")
            objSocket = New Sockets
            ' The frame carries the amount as 11 cent digits, the four-character expiry, a fixed
            ' field and the 17-character document.
            Trama = "094777" & Now.ToString("HHmmss") & "BANCO DALDEVIO 06022068" & Organizacion & "000" & Tarjeta.Trim _
                & String.Format("{0:00000000000}", Monto * 100) & FechaVence & "00002000000001" & Documento & vbCrLf
            Estado = Sockets.GetConnection()
            Select Case Estado
                Case 0
                    InsertaLog("SEND6022", Trama)
                    ' Element 0 is preset to 680 before sending. If reading or parsing the reply
                    ' throws, the Catch only fills element 1, so the caller shows this preset
                    ' message.
                    Respuesta(0).Codigo = 680
                    Respuesta(0).Atributo = "No se obtuvo respuesta del procesador. Por favor intente mas tarde. Si el problema persiste comuníquese con operaciones de tarjeta de crédito."
                    ' The web service is used only when the wsTrama setting is "1" and
                    ' Validacion_wsTrama allows this agency and cashier for cash advances (type
                    ' 2). Otherwise the socket opened above is used. Either way, Finally closes
                    ' the socket.
                    If UsaWsTrama = "1" Then
                        ' A non-numeric agencia or cajero attribute makes CInt or CLng throw here,
                        ' into the Catch.
                        If Validacion_wsTrama(2, CInt(jxml.ChildNodes(1).Attributes("agencia").InnerText), CLng(jxml.ChildNodes(1).Attributes("cajero").InnerText)) Then
                            Recibido = wsTrama.ProcesaTrama(Trama)
                        Else
                            Recibido = Sockets.Connect(Trama)
                        End If
                    Else
                        Recibido = Sockets.Connect(Trama)
                    End If
                    InsertaLog("RECV6022", Recibido)
                    Respuesta(0).Codigo = CInt(Recibido.Substring(0, 3))
                    Respuesta(0).Atributo = Recibido.Substring(3)
                    Respuesta(0).Monto = 0
                    If Respuesta(0).Codigo = 0 Then
                        Respuesta(1) = InsertaRetiro(Moneda, Tarjeta, Documento, Monto, Documento, Agencia, Usuario, Recibido.Substring(3, 6), "A", CodigoAuto)
                    Else
                        Respuesta(0).Atributo = VerError(CInt(Recibido.Substring(0, 3))).PadRight(100)
                        ' A rejection is still recorded, with status "N" and whatever the reply
                        ' holds at characters 3 to 8.
                        Respuesta(1) = InsertaRetiro(Moneda, Tarjeta, Documento, Monto, Documento, Agencia, Usuario, Recibido.Substring(3, 6), "N", CodigoAuto)
                    End If
                Case 10061
                    Respuesta(0).Codigo = 998
                    Respuesta(0).Atributo = "No es posible obtener enlace con nuestro procesador."
                    Respuesta(1).Codigo = 998
                    Respuesta(1).Atributo = "No es posible obtener enlace con nuestro procesador."
            End Select
        Catch ex As Exception
            Respuesta(1).Codigo = 999
            Respuesta(1).Atributo = ex.Message
            InsertaLog("ADELANTO", ex.Message & vbCrLf & ex.StackTrace)
        Finally
            Sockets.CloseConn()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Reverses a cash advance at the processor and, only when the processor accepts, through
    ''' sp_RevRetiroVisa. ViaNet reversals are refused with code 5. A processor rejection gives
    ''' element 1 code 650 and leaves the record unchanged.
    ''' </summary>
    Public Shared Function RevAdelantoEfectivo(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Monto As Double, _
                ByVal NoDoc As String, ByVal Licencia As String, ByVal jxml As XmlDocument) As DatosRespuesta()
        Dim objSocket As Sockets
        Dim Documento As String
        Dim Respuesta(2) As DatosRespuesta
        If Not GetLicense(Licencia) Then
            Respuesta(0).Codigo = 1000
            Respuesta(0).Atributo = "Usted no está autorizado para utilizar este servicio"
            Respuesta(1) = Respuesta(0)
            Return Respuesta
        End If
        If Medio = VMedio.ViaNet Then
            Respuesta(0).Codigo = 5
            Respuesta(0).Atributo = "NO SE PUEDE REVERSAR DESDE VIANET"
            Respuesta(1).Codigo = 5
            Respuesta(1).Atributo = "NO SE PUEDE REVERSAR DESDE VIANET"
            Return Respuesta
        End If
        Dim Estado As Integer
        Dim Recibido, Trama, UsaWsTrama As String
        Dim wsTrama As wsGestorTramas.wsProcesaTrama
        Dim Organizacion As String

        Select Case Moneda
            Case VMoneda.Quetzales
                Organizacion = "094"
            Case VMoneda.Dolares
                Organizacion = "194"
        End Select
        Select Case Medio
            Case VMedio.Cajas
                Documento = "1" & NoDoc.PadLeft(16, "0"c)
            Case VMedio.ViaNet
                Documento = "2" & NoDoc.PadLeft(16, "0"c)
        End Select

        Try
            wsTrama = New wsGestorTramas.wsProcesaTrama
            UsaWsTrama = ConfigurationSettings.AppSettings.Get("wsTrama")
            objSocket = New Sockets
            ' The frame carries the organization, the card, the amount in 11 cent digits, a fixed
            ' field and the 17-character document.
            Trama = "094777" & Now.ToString("HHmmss") & "BANCO DALDEVIO 06023059" & Organizacion & "000" & Tarjeta.Trim _
                & String.Format("{0:00000000000}", Monto * 100) & "000000001" & Documento & vbCrLf
            Estado = Sockets.GetConnection()
            Select Case Estado
                Case 0
                    InsertaLog("SEND6023", Trama)
                    If UsaWsTrama = "1" Then
                        If Validacion_wsTrama(2, CInt(jxml.ChildNodes(1).Attributes("agencia").InnerText), CLng(jxml.ChildNodes(1).Attributes("cajero").InnerText)) Then
                            Recibido = wsTrama.ProcesaTrama(Trama)
                        Else
                            Recibido = Sockets.Connect(Trama)
                        End If
                    Else
                        Recibido = Sockets.Connect(Trama)
                    End If
                    InsertaLog("RECV6023", Recibido)
                    Respuesta(0).Codigo = CInt(Recibido.Substring(0, 3))
                    Respuesta(0).Atributo = Recibido.Substring(3)
                    If Respuesta(0).Codigo = 0 Then
                        Respuesta(1) = ReversaRetiro(Moneda, Tarjeta, Documento, Monto)
                    Else
                        ' The VerError text replaces the raw reply, and the database record is
                        ' left unreversed.
                        Respuesta(0).Atributo = VerError(CInt(Recibido.Substring(0, 3))).PadRight(100)
                        Respuesta(1).Codigo = 650
                        Respuesta(1).Atributo = "No fue posible la reversión en línea"
                    End If
                Case 10061
                    Respuesta(0).Codigo = 998
                    Respuesta(0).Atributo = "No es posible obtener enlace con nuestro procesador."
                    Respuesta(1).Codigo = 998
                    Respuesta(1).Atributo = "No es posible realizar esta operación por el momento."
            End Select
        Catch ex As Exception
            Respuesta(0).Codigo = 999
            Respuesta(0).Atributo = ex.Message
        Finally
            Sockets.CloseConn()
        End Try
        Return Respuesta
    End Function

    Private Shared Function ValidaRetiro(ByVal Moneda As String, ByVal Tarjeta As String, ByVal Monto As Double, ByVal Agencia As Integer, _
                ByVal Usuario As String, ByVal CodigoAuto As String) As DatosRespuesta
        Dim Respuesta As DatosRespuesta
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("psp_ValidaCodigoRetiroAgencia", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            Dim prmRC As New SqlParameter("@RC", SqlDbType.BigInt)
            prmRC.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Clear()
            cmd.Parameters.Add(prmRC)
            cmd.Parameters.Add(New SqlParameter("@MONEDA", Moneda))
            cmd.Parameters.Add(New SqlParameter("@TARJETA", Tarjeta))
            cmd.Parameters.Add(New SqlParameter("@AGENCIA", Agencia))
            cmd.Parameters.Add(New SqlParameter("@CAJERO", Usuario))
            cmd.Parameters.Add(New SqlParameter("@MONTO_RETIRO", Monto))
            cmd.Parameters.Add(New SqlParameter("@CODIGO", CodigoAuto))
            cmd.ExecuteNonQuery()
            Respuesta.Codigo = CInt(prmRC.Value)
            Respuesta.Atributo = "Retiro válido"
        Catch ex As SqlException
            Respuesta.Codigo = ex.Number
            Respuesta.Atributo = ex.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Validation step for extra-financing. It checks the minimum amount and term, validates and
    ''' prices the plan through ExtraPromTarjeta, reads the customer through IsGood, then queries
    ''' the processor for the card's limits. On success Mensajes holds a multi-line summary and
    ''' Monto the Pmt installment. Nothing is recorded in the database.
    ''' </summary>
    Public Shared Function Extrafinanciamiento_001(ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Licencia As String, _
                ByVal Plazo As Integer, ByVal Monto As Double, ByVal Promocion As String, ByVal jxml As XmlDocument) As DatosRespuesta
        Dim Atributos, PromoId As String
        Dim objSocket As Sockets
        Dim RespExtra As ExtraPromTarjeta.DatosRespuesta
        Dim Respuesta As DatosRespuesta
        If Not GetLicense(Licencia) Then
            Respuesta.Codigo = 1000
            Respuesta.Atributo = "Usted no está autorizado para utilizar este servicio"
            Return Respuesta
        End If
        Dim Mensaje As String
        Dim objExtra As ExtraPromTarjeta
        Dim Estado As Integer
        Dim Recibido, Trama, UsaWsTrama As String
        Dim wsTrama As wsGestorTramas.wsProcesaTrama
        Dim Organizacion As String

        Select Case Moneda
            Case VMoneda.Quetzales
                Organizacion = "094"
            Case VMoneda.Dolares
                Organizacion = "194"
        End Select

        ' Minimums per organization: 1,000 in quetzales and 200 in dollars, and at least 3 months
        ' in both. For example, 999.99 over 12 months returns 1001.
        Select Case Organizacion
            Case "094"
                If Monto < 1000 Then
                    Respuesta.Codigo = 1001
                    Respuesta.Atributo = "El monto mínimo es de Q1,000.00"
                    Return Respuesta
                End If
                If Plazo < 3 Then
                    Respuesta.Codigo = 1002
                    Respuesta.Atributo = "El plazo mínimo es de tres meses."
                    Return Respuesta
                End If
            Case "194"
                If Monto < 200 Then
                    Respuesta.Codigo = 1001
                    Respuesta.Atributo = "El monto mínimo es de $200.00"
                    Return Respuesta
                End If
                If Plazo < 3 Then
                    Respuesta.Codigo = 1002
                    Respuesta.Atributo = "El plazo mínimo es de tres meses."
                    Return Respuesta
                End If
        End Select

        ' One helper is created per card and used for both checks below.
        objExtra = New ExtraPromTarjeta(Tarjeta)
        ' ValidaMontoxPlazo and CalcularExtra run in this order. Any nonzero code ends the call,
        ' with the helper's Mensajes as Atributo. CalcularExtra's Atributo string is kept for the
        ' displayed rate and for Pmt.
        RespExtra = objExtra.ValidaMontoxPlazo(Monto, Plazo, CInt(Organizacion))
        If RespExtra.Codigo <> 0 Then
            Respuesta.Codigo = RespExtra.Codigo
            Respuesta.Atributo = RespExtra.Mensajes
            Return Respuesta
        End If

        ' A blank or "*" promotion is passed to CalcularExtra as Nothing.
        Select Case Promocion.Trim
            Case "", "*"
                PromoId = Nothing
            Case Else
                PromoId = Promocion
        End Select

        RespExtra = objExtra.CalcularExtra(Monto, Plazo, PromoId, CInt(Organizacion))
        If RespExtra.Codigo <> 0 Then
            Respuesta.Codigo = RespExtra.Codigo
            Respuesta.Atributo = RespExtra.Mensajes
            Return Respuesta
        End If
        Atributos = RespExtra.Atributo

        Try
            wsTrama = New wsGestorTramas.wsProcesaTrama
            UsaWsTrama = ConfigurationSettings.AppSettings.Get("wsTrama")
            ' Respuesta starts from IsGood, so document type, number and balances reach the
            ' caller. Only Codigo, Atributo, Mensajes and Monto are overwritten below. CInt turns
            ' "094" into 94.
            Respuesta = IsGood(Tarjeta, CInt(Organizacion), VMedio.Cajas, jxml)
            objSocket = New Sockets
            ' The query frame carries the organization and the card, left-padded with zeros to 19
            ' characters.
            Trama = "094777" & Now.ToString("HHmmss") & "BANCO DALDEVIO 05003022" & Organizacion & Tarjeta.PadLeft(19, "0"c) & vbCrLf
            Estado = Sockets.GetConnection()
            Select Case Estado
                Case 0
                    InsertaLog("SEND5003", Trama)
                    ' On success Atributo still holds this preset text. The caller reads Mensajes
                    ' and Monto in that case.
                    Respuesta.Codigo = 680
                    Respuesta.Atributo = "No se obtuvo respuesta del procesador. Por favor intente mas tarde. Si el problema persiste comuníquese con operaciones de tarjeta de crédito."
                    ' The routing rule is the same as in AdelantoEfectivo, but it is checked
                    ' against the extra-financing list (type 1).
                    If UsaWsTrama = "1" Then
                        If Validacion_wsTrama(1, CInt(jxml.ChildNodes(1).Attributes("agencia").InnerText), CLng(jxml.ChildNodes(1).Attributes("cajero").InnerText)) Then
                            Recibido = wsTrama.ProcesaTrama(Trama)
                        Else
                            Recibido = Sockets.Connect(Trama)
                        End If
                    Else
                        Recibido = Sockets.Connect(Trama)
                    End If
                    InsertaLog("RECV5003", Recibido)
                    Respuesta.Codigo = CInt(Recibido.Substring(0, 3))
                    If Respuesta.Codigo = 0 Then
                        Mensaje = ""
                        ' Reply fields are read at fixed positions: the rating at 18, limit,
                        ' balance and available amount as 15-character numbers at 34, 49 and 64,
                        ' single-character codes at 139 to 141, and 50 characters of remarks at
                        ' 142. A shorter reply throws into the Catch as 999.
                        Mensaje = Mensaje & "Calif. cliente   : " & Recibido.Substring(18, 1) & vbCrLf
                        Mensaje = Mensaje & "Límite Extra     : " & String.Format("{0:n}", CDbl(Recibido.Substring(34, 15))) & vbCrLf
                        Mensaje = Mensaje & "Saldo Extra      : " & String.Format("{0:n}", CDbl(Recibido.Substring(49, 15))) & vbCrLf
                        Mensaje = Mensaje & "Disponible Extraf: " & String.Format("{0:n}", CDbl(Recibido.Substring(64, 15))) & vbCrLf
                        ' Characters 2 to 5 of Atributos are shown with a point after two digits,
                        ' and, divided by 10000, they become the Pmt rate. For example, "0150"
                        ' shows as "01.50%" and gives a rate of 0.015. A value that fails to
                        ' convert leaves Monto at 0.
                        Mensaje = Mensaje & "Tasa de calculo  : " & Atributos.Substring(2, 4).Insert(2, ".") & "%" & vbCrLf
                        Mensaje = Mensaje & "Código AMBS-1    : " & Recibido.Substring(139, 1) & vbCrLf
                        Mensaje = Mensaje & "Código AMBS-2    : " & Recibido.Substring(140, 1) & vbCrLf
                        Mensaje = Mensaje & "Código Emboce    : " & Recibido.Substring(141, 1) & vbCrLf
                        Mensaje = Mensaje & "Observaciones    : " & Recibido.Substring(142, 50)
                        Respuesta.Mensajes = Mensaje
                        Try
                            Respuesta.Monto = Pmt(CDbl(Atributos.Substring(2, 4)) / 10000, Plazo, Monto, 0, DueDate.EndOfPeriod)
                        Catch ex As Exception
                            Respuesta.Monto = 0
                        End Try
                    Else
                        ' On a processor error the VerError text goes to Mensajes rather than
                        ' Atributo.
                        Respuesta.Mensajes = VerError(Respuesta.Codigo).PadRight(100)
                    End If
                Case 10061
                    Respuesta.Codigo = 998
                    Respuesta.Atributo = "No es posible obtener enlace con nuestro procesador."
            End Select
        Catch ex As Exception
            Respuesta.Codigo = 999
            Respuesta.Atributo = ex.Message
            InsertaLog("ADELANTO", ex.Message & vbCrLf & ex.StackTrace)
        Finally
            Sockets.CloseConn()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Execution step for extra-financing. It repeats _001's minimum and pricing checks, then sends
    ''' the operation with term, currency, amount and the CalcularExtra attributes. The result is
    ''' recorded through Inserta_Retiro_Extra as "A" with the reply's correlative, or "N" with 0.
    ''' Element 0 carries the authorization, the document text and the installment.
    ''' </summary>
    Public Shared Function Extrafinanciamiento_002(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal NoDoc As String, ByVal tarjeta As String, _
                ByVal plazo As Integer, ByVal monto As Double, ByVal Agencia As Integer, ByVal Usuario As String, _
                ByVal Promocion As String, ByVal Licencia As String, ByVal jxml As XmlDocument) As DatosRespuesta()
        Dim Atributos As String = ""
        Dim PromoId As String = "*"
        Dim objSocket As Sockets
        Dim Documento As String
        Dim RespExtra As ExtraPromTarjeta.DatosRespuesta
        Dim objExtra As ExtraPromTarjeta
        Dim Respuesta(2) As DatosRespuesta
        If Not GetLicense(Licencia) Then
            Respuesta(0).Codigo = 1000
            Respuesta(0).Atributo = "Usted no está autorizado para utilizar este servicio"
            Respuesta(1) = Respuesta(0)
            Return Respuesta
        End If
        Dim Estado As Integer
        Dim Recibido, Trama, TipoDoc, UsaWsTrama As String
        Dim wsTrama As wsGestorTramas.wsProcesaTrama
        Dim Organizacion As String
        Dim TipoMoneda As String

        Select Case Moneda
            Case VMoneda.Quetzales
                Organizacion = "094"
            Case VMoneda.Dolares
                Organizacion = "194"
        End Select

        ' The same minimums as in Extrafinanciamiento_001, reported in both elements.
        Select Case Organizacion
            Case "094"
                If monto < 1000 Then
                    Respuesta(0).Codigo = 1001
                    Respuesta(0).Atributo = "El monto mínimo es de Q1,000.00"
                    Respuesta(1) = Respuesta(0)
                    Return Respuesta
                End If
                If plazo < 3 Then
                    Respuesta(0).Codigo = 1002
                    Respuesta(0).Atributo = "El plazo mínimo es de tres meses."
                    Respuesta(1) = Respuesta(0)
                    Return Respuesta
                End If
            Case "194"
                If monto < 200 Then
                    Respuesta(0).Codigo = 1001
                    Respuesta(0).Atributo = "El monto mínimo es de $200.00"
                    Respuesta(1) = Respuesta(0)
                    Return Respuesta
                End If
                If plazo < 3 Then
                    Respuesta(0).Codigo = 1002
                    Respuesta(0).Atributo = "El plazo mínimo es de tres meses."
                    Respuesta(1) = Respuesta(0)
                    Return Respuesta
                End If
        End Select

        ' TipoMoneda is the single-digit currency in the frame: "1" for quetzales, "2" for
        ' dollars.
        Select Case Moneda
            Case VMoneda.Quetzales
                TipoMoneda = "1"
            Case VMoneda.Dolares
                TipoMoneda = "2"
        End Select

        ' NoDoc is idtransaccion from the caller, made into the 17-character document with the
        ' Cajas digit.
        Documento = "1" & NoDoc.PadLeft(16, "0"c)
        objExtra = New ExtraPromTarjeta(tarjeta)
        RespExtra = objExtra.ValidaMontoxPlazo(monto, plazo, CInt(Organizacion))
        If RespExtra.Codigo <> 0 Then
            Respuesta(0).Codigo = RespExtra.Codigo
            Respuesta(0).Atributo = RespExtra.Mensajes
            Respuesta(1) = Respuesta(0)
            Return Respuesta
        End If

        Select Case Promocion.Trim
            Case "", "*"
                PromoId = Nothing
            Case Else
                PromoId = Promocion
        End Select

        RespExtra = objExtra.CalcularExtra(monto, plazo, PromoId, CInt(Organizacion))
        If RespExtra.Codigo <> 0 Then
            Respuesta(0).Codigo = RespExtra.Codigo
            Respuesta(0).Atributo = RespExtra.Mensajes
            Respuesta(1) = Respuesta(0)
            Return Respuesta
        End If
        Atributos = RespExtra.Atributo

        Try
            wsTrama = New wsGestorTramas.wsProcesaTrama
            UsaWsTrama = ConfigurationSettings.AppSettings.Get("wsTrama")
            objSocket = New Sockets
            ' The term is sent as three digits (12 becomes "012"). The amount is rounded to cents
            ' and sent as 11 digits, so 1500.5 becomes "00000150050". The CalcularExtra attributes
            ' follow unchanged.
            Trama = "094777" & Now.ToString("HHmmss") & "BANCO DALDEVIO 05001052" & Organizacion & tarjeta.PadLeft(19, "0"c) _
                & "000000001" & String.Format("{0:000}", plazo) & TipoMoneda _
                & CStr(Math.Round(monto, 2) * 100).PadLeft(11, "0"c) & Atributos & vbCrLf
            Estado = Sockets.GetConnection()
            Select Case Estado
                Case 0
                    InsertaLog("SEND5001", Trama)
                    Respuesta(0).Codigo = 680
                    Respuesta(0).Atributo = "No se obtuvo respuesta del procesador. Por favor intente mas tarde. Si el problema persiste comuníquese con operaciones de tarjeta de crédito."
                    If UsaWsTrama = "1" Then
                        If Validacion_wsTrama(1, CInt(jxml.ChildNodes(1).Attributes("agencia").InnerText), CLng(jxml.ChildNodes(1).Attributes("cajero").InnerText)) Then
                            Recibido = wsTrama.ProcesaTrama(Trama)
                        Else
                            Recibido = Sockets.Connect(Trama)
                        End If
                    Else
                        Recibido = Sockets.Connect(Trama)
                    End If
                    InsertaLog("RECV5001", Recibido)
                    Respuesta(0).Codigo = CInt(Recibido.Substring(0, 3))
                    If Respuesta(0).Codigo = 0 Then
                        Respuesta(0).Atributo = Recibido.Substring(3, 6)
                        ' Position 173 holds the document type: "C" is shown as Cedula and
                        ' anything else as Pasaporte. The name joins 30 characters from 108 with
                        ' the part before "/" in the 30 characters from 78. The document number is
                        ' 19 characters from 174.
                        TipoDoc = IIf(Recibido.Substring(173, 1).ToString = "C", "Cedula", "Pasaporte")
                        Respuesta(0).Mensajes = Recibido.Substring(108, 30).Trim & " " & Recibido.Substring(78, 30).Split("/"c)(0) _
                            & ";" & TipoDoc & ";" & Recibido.Substring(174, 19).Trim
                        Try
                            Respuesta(0).Monto = Pmt(CDbl(Atributos.Substring(2, 4)) / 10000, plazo, monto, 0, DueDate.EndOfPeriod)
                        Catch ex As Exception
                            Respuesta(0).Monto = 0
                        End Try
                        ' Correlativo, two digits at position 284, is stored with the record. The
                        ' reversal later looks it up again through UltimoCorrExtraFin.
                        Respuesta(0).Correlativo = CInt(Recibido.Substring(284, 2))
                        Respuesta(1) = Inserta_Retiro_Extra(2, Moneda, tarjeta, Documento, monto, Documento, Agencia, Usuario, Recibido.Substring(3, 6), plazo, "A", Respuesta(0).Correlativo, Promocion, Atributos)
                    Else
                        Respuesta(0).Atributo = "000000"
                        Respuesta(0).Mensajes = VerError(CInt(Recibido.Substring(0, 3)))
                        Respuesta(0).Monto = 0
                        Respuesta(1) = Inserta_Retiro_Extra(2, Moneda, tarjeta, Documento, monto, Documento, Agencia, Usuario, Recibido.Substring(3, 6), plazo, "N", 0, Promocion, Atributos)
                    End If
                    ' Returning from inside the Try still runs Finally, so the socket is closed.
                    Return Respuesta
                ' With no link, element 1 keeps its default code 0, and the caller looks only at
                ' element 0.
                Case 10061
                    Respuesta(0).Codigo = 998
                    Respuesta(0).Atributo = "No es posible obtener enlace con nuestro procesador."
            End Select
        Catch ex As Exception
            Respuesta(0).Codigo = 999
            Respuesta(0).Atributo = ex.Message
        Finally
            Sockets.CloseConn()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Reverses an extra-financing operation. Documento is the sequence saved during execution,
    ''' turned into the 17-character document. The frame also carries the term and the correlative
    ''' recorded for that card, term and document. When the processor accepts, ReversaRetiroExtra
    ''' reverses the sp_RetiroEVisa record.
    ''' </summary>
    Public Shared Function Extrafinanciamiento_003(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Plazo As Integer, _
                ByVal Licencia As String, ByVal Documento As String, ByVal jxml As XmlDocument) As DatosRespuesta()
        Dim objSocket As Sockets
        Dim NroReversa As Long
        Dim Respuesta(2) As DatosRespuesta
        If Not GetLicense(Licencia) Then
            Respuesta(0).Codigo = 1000
            Respuesta(0).Atributo = "Usted no está autorizado para utilizar este servicio"
            Respuesta(1) = Respuesta(0)
            Return Respuesta
        End If
        Dim Estado As Integer
        Dim Recibido, Trama, UsaWsTrama As String
        Dim wsTrama As wsGestorTramas.wsProcesaTrama
        Dim Organizacion As String

        Select Case Moneda
            Case VMoneda.Quetzales
                Organizacion = "094"
            Case VMoneda.Dolares
                Organizacion = "194"
        End Select

        Try
            wsTrama = New wsGestorTramas.wsProcesaTrama
            UsaWsTrama = ConfigurationSettings.AppSettings.Get("wsTrama")
            ' Documento is rebuilt with the Cajas digit and padding, matching the form _002
            ' stored. The same padded value is used for the correlative lookup and for the
            ' database reversal.
            Documento = "1" & Documento.PadLeft(16, "0"c)
            objSocket = New Sockets
            ' The correlative goes as two digits. UltimoCorrExtraFin returns 0 when nothing is
            ' found; a failed lookup throws into the Catch below and nothing is sent.
            Trama = "094777" & Now.ToString("HHmmss") & "BANCO DALDEVIO 05002036" & Organizacion & Tarjeta.PadLeft(19, "0"c) _
                & "000000001" & String.Format("{0:000}", Plazo) _
                & String.Format("{0:00}", UltimoCorrExtraFin(Moneda, Tarjeta.Trim, Plazo, Documento)) & vbCrLf
            Estado = Sockets.GetConnection()
            Select Case Estado
                Case 0
                    InsertaLog("SEND5003", Trama)
                    Respuesta(0).Codigo = 680
                    Respuesta(0).Atributo = "No se obtuvo respuesta del procesador. Por favor intente mas tarde. Si el problema persiste comuníquese con operaciones de tarjeta de crédito."
                    If UsaWsTrama = "1" Then
                        If Validacion_wsTrama(1, CInt(jxml.ChildNodes(1).Attributes("agencia").InnerText), CLng(jxml.ChildNodes(1).Attributes("cajero").InnerText)) Then
                            Recibido = wsTrama.ProcesaTrama(Trama)
                        Else
                            Recibido = Sockets.Connect(Trama)
                        End If
                    Else
                        Recibido = Sockets.Connect(Trama)
                    End If
                    InsertaLog("RECV5003", Recibido)
                    Respuesta(0).Codigo = CInt(Recibido.Substring(0, 3))
                    Respuesta(0).Atributo = Recibido.Substring(3)
                    Respuesta(0).Monto = 0
                    ' NroReversa copies the result code, so it is 0 whenever the database reversal
                    ' below runs.
                    NroReversa = Respuesta(0).Codigo
                    If Respuesta(0).Codigo = 0 Then
                        ' Only a processor success reaches the database. On a processor error
                        ' element 1 keeps its default code 0, so element 0 alone fails the
                        ' caller's check.
                        Respuesta(1) = ReversaRetiroExtra(2, Moneda, Tarjeta.Trim, Documento, 0, NroReversa, Plazo)
                    End If
                Case 10061
                    Respuesta(0).Codigo = 998
                    Respuesta(0).Atributo = "No es posible obtener enlace con nuestro procesador."
            End Select
        Catch ex As Exception
            Respuesta(0).Codigo = 999
            Respuesta(0).Atributo = ex.Message
        Finally
            Sockets.CloseConn()
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Tells RevPagoTarjeta whether a payment must be reversed at the processor. It is True only
    ''' when sp_GetEstadoPagoRecibido returns a row whose first column is "A". No row, any other
    ''' status or any exception gives False, which routes the reversal to the database alone.
    ''' </summary>
    Public Shared Function IsOnline(ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Documento As String, ByVal Monto As Double) As Boolean
        Dim cmd As SqlCommand
        Dim rdr As SqlDataReader
        Try
            cmd = New SqlCommand("sp_GetEstadoPagoRecibido", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.Add(New SqlParameter("@TARJETA", Tarjeta))
            cmd.Parameters.Add(New SqlParameter("@MONEDA", Moneda))
            cmd.Parameters.Add(New SqlParameter("@DOCUMENTO", Documento))
            cmd.Parameters.Add(New SqlParameter("@MONTO", Monto))
            rdr = cmd.ExecuteReader()
            If rdr.HasRows Then
                rdr.Read()
                ' GetString throws if the first column is not text, and the Catch turns that into
                ' False.
                If rdr.GetString(0) = "A" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a card from sp_GetInfoTarjeta, with the card prefixed by "000" and organization 94 or
    ''' 194. Codigo 0 means usable; 1 means a "W" status, 110 a "C" status on guateACH, 2 not found,
    ''' an SQL error number, or 225 for other exceptions. Mensajes holds "minimum;previous balance"
    ''' with a currency prefix. For dollars with a request document, ValidaIVE may then replace
    ''' Codigo and texts.
    ''' </summary>
    Public Shared Function IsGood(ByVal Tarjeta As String, ByVal Moneda As Integer, Optional ByVal medio As VMedio = VMedio.Cajas, _
                Optional ByVal jXml As XmlDocument = Nothing) As DatosRespuesta
        Dim Respuesta As DatosRespuesta
        Dim Ciclo As Integer
        Dim Estados(2) As String
        Dim cmd As SqlCommand
        Dim Nombre As String
        Dim rdr As SqlDataReader
        Dim CodigoTrx As String
        Try
            cmd = New SqlCommand("sp_GetInfoTarjeta", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.Add(New SqlParameter("@TARJETA", "000" & Tarjeta))
            cmd.Parameters.Add(New SqlParameter("@ORGA", Moneda))
            rdr = cmd.ExecuteReader()
            If rdr.HasRows Then
                rdr.Read()
                Respuesta.Codigo = 0
                Nombre = rdr.GetString(0)
                Ciclo = CInt(rdr.GetString(7))
                ' Names stored as "LAST/FIRST" are swapped to "FIRST LAST". Any text after a
                ' second "/" is dropped.
                If InStr(Nombre, "/") <> 0 Then
                    Respuesta.Atributo = Nombre.Split("/"c)(1).Trim & " " & Nombre.Split("/"c)(0)
                Else
                    Respuesta.Atributo = Nombre
                End If
                Estados(0) = rdr.GetString(1)
                Estados(1) = rdr.GetString(2)
                ' A "W" status in either column keeps the name, adds the warning and sets code 1.
                ' The Mensajes set here is then replaced by the balance text formatted below,
                ' which runs for every card found.
                If Estados(0) = "W" OrElse Estados(1) = "W" Then
                    Respuesta.Codigo = 1
                    Respuesta.Atributo = Respuesta.Atributo & " - ESTÁ EN JURIDICO. NO ACEPTAR PAGO/RETIRO"
                    Respuesta.Monto = 0
                    If Moneda = 94 Then
                        Respuesta.Mensajes = "Q. 0.00;Q. 0.00"
                    ElseIf Moneda = 194 Then
                        Respuesta.Mensajes = "$.0.00;$.0.00"
                    Else
                        Respuesta.Mensajes = "0.00;0.00"
                    End If
                End If
                ' A "C" status blocks only the guateACH channel. On other channels a card with
                ' that status passes with code 0.
                If (Estados(0) = "C" OrElse Estados(1) = "C") And medio = VMedio.guateACH Then
                    Respuesta.Codigo = 110
                    Respuesta.Atributo = Respuesta.Atributo & " - TARJETA CANCELADA. NO ACEPTAR PAGO/RETIRO"
                    Respuesta.Monto = 0
                    If Moneda = 94 Then
                        Respuesta.Mensajes = "Q. 0.00;Q. 0.00"
                    ElseIf Moneda = 194 Then
                        Respuesta.Mensajes = "$.0.00;$.0.00"
                    Else
                        Respuesta.Mensajes = "0.00;0.00"
                    End If
                End If
                Respuesta.Monto = 0
                ' Amounts go through the "n2" format and back to Double, which rounds them to two
                ' decimals under the current culture: 1234.567 becomes "1,234.57" and then
                ' 1234.57.
                Respuesta.Pago_Minimo = CDbl(String.Format("{0:n2}", rdr.GetValue(3)))
                Respuesta.Saldo_Anterior = CDbl(String.Format("{0:n2}", rdr.GetValue(14)))
                Respuesta.Saldo_Actual = CDbl(String.Format("{0:n2}", rdr.GetValue(4)))
                Respuesta.tipo_documento = rdr.GetString(5)
                Respuesta.no_documento = rdr.GetString(6)
                If Moneda = 94 Then
                    Respuesta.Mensajes = String.Format("Q. {0:n2};Q. {1:n2}", rdr.GetValue(3), rdr.GetValue(14))
                ElseIf Moneda = 194 Then
                    Respuesta.Mensajes = String.Format("$. {0:n2};$. {1:n2}", rdr.GetValue(3), rdr.GetValue(14))
                Else
                    Respuesta.Mensajes = String.Format("X. {0:n2};X. {1:n2}", rdr.GetValue(3), rdr.GetValue(14))
                End If
            Else
                ' An unknown card returns code 2 with zeroed balances and placeholder document
                ' texts.
                Respuesta.Codigo = 2
                Respuesta.Atributo = "NO EXISTE LA TARJETA INGRESADA"
                Respuesta.tipo_documento = "NO EXISTE"
                Respuesta.no_documento = "NO EXISTE EN EL SISTEMA"
                Respuesta.Monto = 0
                Respuesta.Pago_Minimo = 0
                Respuesta.Saldo_Anterior = 0
                If Moneda = 94 Then
                    Respuesta.Mensajes = "Q. 0.00;Q. 0.00"
                ElseIf Moneda = 194 Then
                    Respuesta.Mensajes = "$. 0.00;$. 0.00"
                Else
                    Respuesta.Mensajes = "X. 0.00;X. 0.00"
                End If
            End If
            rdr.Close()
        Catch ex As SqlException
            Respuesta.Codigo = ex.Number
            Respuesta.Atributo = "[SQL]" & ex.Message
            If Moneda = 94 Then
                Respuesta.Mensajes = "Q. 0.00;Q. 0.00"
            ElseIf Moneda = 194 Then
                Respuesta.Mensajes = "$. 0.00;$. 0.00"
            Else
                Respuesta.Mensajes = "X. 0.00;X. 0.00"
            End If
        Catch ex As Exception
            Respuesta.Codigo = 225
            Respuesta.Atributo = "[APP]" & ex.ToString
            If Moneda = 94 Then
                Respuesta.Mensajes = "Q. 0.00;Q. 0.00"
            ElseIf Moneda = 194 Then
                Respuesta.Mensajes = "$. 0.00;$. 0.00"
            Else
                Respuesta.Mensajes = "X. 0.00;X. 0.00"
            End If
        Finally
            ' rdr and cmd may still be Nothing if creating the command or the reader failed.
            If Not rdr Is Nothing Then rdr.Close()
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try

        ' The IVE check is skipped for codes 1951, 1959, 1960 and 1961, and whenever jXml is
        ' Nothing, as in ValidaPagoTC.
        If Moneda = 194 AndAlso Not jXml Is Nothing Then
            CodigoTrx = jXml.ChildNodes(1).Attributes("code").InnerText
            If CodigoTrx <> "1959" AndAlso CodigoTrx <> "1961" AndAlso CodigoTrx <> "1951" AndAlso CodigoTrx <> "1960" Then
                ValidaIVE(jXml, Tarjeta, Respuesta)
            End If
        End If
        Return Respuesta
    End Function

    ''' <summary>
    ''' Returns a new, unopened connection built from the SqlVISA setting on every call. Callers
    ''' open it and close it themselves.
    ''' </summary>
    Private Shared Function GetConnection() As SqlConnection
        Return New SqlConnection(ConfigurationSettings.AppSettings.Get("SqlVISA"))
    End Function

    ''' <summary>
    ''' Records a payment through sp_PagoVisa, with amounts, channel, status and authorization. The
    ''' procedure's return value becomes Codigo, and 0 means recorded. An SQL error gives its number
    ''' and any other failure 700. Atributo is set to the accepted text regardless of the return
    ''' value.
    ''' </summary>
    Private Shared Function InsertaPago(ByVal Moneda As VMoneda, ByVal Medio As VMedio, ByVal tarjeta As String, ByVal Documento As String, _
                ByVal Efectivo As Double, ByVal ChequeP As Double, ByVal ChequeL As Double, ByVal ChequeE As Double, _
                ByVal Agencia As Integer, ByVal Usuario As String, ByVal NoAuto As String, Optional ByVal Estado As String = "A") As DatosRespuesta
        Dim Respuesta As DatosRespuesta
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("sp_PagoVisa", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            Dim prmRC As New SqlParameter("@RC", SqlDbType.BigInt)
            prmRC.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Clear()
            cmd.Parameters.Add(prmRC)
            cmd.Parameters.Add(New SqlParameter("@iMoneda", Moneda))
            cmd.Parameters.Add(New SqlParameter("@iMedio", Medio))
            cmd.Parameters.Add(New SqlParameter("@iTarjeta", tarjeta))
            cmd.Parameters.Add(New SqlParameter("@iDocumento", Documento))
            cmd.Parameters.Add(New SqlParameter("@iAgencia", Agencia))
            cmd.Parameters.Add(New SqlParameter("@iUsuario", Usuario))
            cmd.Parameters.Add(New SqlParameter("@iEfectivo", Efectivo))
            cmd.Parameters.Add(New SqlParameter("@iChequeP", ChequeP))
            cmd.Parameters.Add(New SqlParameter("@iChequeL", ChequeL))
            cmd.Parameters.Add(New SqlParameter("@iChequeE", ChequeE))
            cmd.Parameters.Add(New SqlParameter("@iEstado", Estado))
            cmd.Parameters.Add(New SqlParameter("@iNoAuto", NoAuto))
            cmd.ExecuteNonQuery()
            Respuesta.Codigo = CInt(prmRC.Value)
            Respuesta.Atributo = "Pago Aceptado"
        Catch ex As SqlException
            Respuesta.Codigo = ex.Number
            Respuesta.Atributo = ex.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Reverses a payment record through sp_RevPagoVisa, finding it by document, amount, card and
    ''' currency. Codigo is the return value, an SQL error number, or 700.
    ''' </summary>
    Private Shared Function ReversaPago(ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Documento As String, ByVal Monto As Double) As DatosRespuesta
        Dim Respuesta As DatosRespuesta
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("sp_RevPagoVisa", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            Dim prmRC As New SqlParameter("@RC", SqlDbType.BigInt)
            prmRC.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Clear()
            cmd.Parameters.Add(prmRC)
            cmd.Parameters.Add(New SqlParameter("@iDocumento", Documento))
            cmd.Parameters.Add(New SqlParameter("@iMonto", Monto))
            cmd.Parameters.Add(New SqlParameter("@iTarjeta", Tarjeta))
            cmd.Parameters.Add(New SqlParameter("@iMoneda", Moneda))
            cmd.ExecuteNonQuery()
            Respuesta.Codigo = CInt(prmRC.Value)
            Respuesta.Atributo = "Pago Reversado"
        Catch ex As SqlException
            Respuesta.Codigo = ex.Number
            Respuesta.Atributo = ex.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Runs sp_RevPagoVisa with the same parameters and result handling as ReversaPago.
    ''' </summary>
    Private Shared Function FncCancelaPagoFueraLinea(ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Documento As String, ByVal Monto As Double) As DatosRespuesta
        Dim Respuesta As DatosRespuesta
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("sp_RevPagoVisa", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            Dim prmRC As New SqlParameter("@RC", SqlDbType.BigInt)
            prmRC.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Clear()
            cmd.Parameters.Add(prmRC)
            cmd.Parameters.Add(New SqlParameter("@iDocumento", Documento))
            cmd.Parameters.Add(New SqlParameter("@iMonto", Monto))
            cmd.Parameters.Add(New SqlParameter("@iTarjeta", Tarjeta))
            cmd.Parameters.Add(New SqlParameter("@iMoneda", Moneda))
            cmd.ExecuteNonQuery()
            Respuesta.Codigo = CInt(prmRC.Value)
            Respuesta.Atributo = "Pago Reversado"
        Catch ex As SqlException
            Respuesta.Codigo = ex.Number
            Respuesta.Atributo = ex.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Runs sp_RevPagoVisa with the same parameters and result handling as ReversaPago.
    ''' </summary>
    Private Shared Function FncConsultaPagoFueraLinea(ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Documento As String, ByVal Monto As Double) As DatosRespuesta
        Dim Respuesta As DatosRespuesta
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("sp_RevPagoVisa", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            Dim prmRC As New SqlParameter("@RC", SqlDbType.BigInt)
            prmRC.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Clear()
            cmd.Parameters.Add(prmRC)
            cmd.Parameters.Add(New SqlParameter("@iDocumento", Documento))
            cmd.Parameters.Add(New SqlParameter("@iMonto", Monto))
            cmd.Parameters.Add(New SqlParameter("@iTarjeta", Tarjeta))
            cmd.Parameters.Add(New SqlParameter("@iMoneda", Moneda))
            cmd.ExecuteNonQuery()
            Respuesta.Codigo = CInt(prmRC.Value)
            Respuesta.Atributo = "Pago Reversado"
        Catch ex As SqlException
            Respuesta.Codigo = ex.Number
            Respuesta.Atributo = ex.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Records a cash advance through sp_RetiroVisa, including the agency authorization code and
    ''' the processor authorization. Codigo is the procedure's return value, an SQL error number, or
    ''' 700.
    ''' </summary>
    Private Shared Function InsertaRetiro(ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Documento As String, ByVal Monto As Double, _
                ByVal NoDoc As String, ByVal Agencia As Integer, ByVal Usuario As String, ByVal NoAuto As String, _
                Optional ByVal Estado As String = "A", Optional ByVal CodigoAutoRetiro As String = "") As DatosRespuesta
        Dim Respuesta As DatosRespuesta
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("sp_RetiroVisa", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            Dim prmRC As New SqlParameter("@RC", SqlDbType.BigInt)
            prmRC.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Clear()
            cmd.Parameters.Add(prmRC)
            cmd.Parameters.Add(New SqlParameter("@iMoneda", Moneda))
            ' @iMedio is fixed at 1, the numeric value of VMedio.Cajas.
            cmd.Parameters.Add(New SqlParameter("@iMedio", 1))
            cmd.Parameters.Add(New SqlParameter("@iTarjeta", Tarjeta))
            cmd.Parameters.Add(New SqlParameter("@iDocumento", Documento))
            cmd.Parameters.Add(New SqlParameter("@iAgencia", Agencia))
            cmd.Parameters.Add(New SqlParameter("@iUsuario", Usuario))
            cmd.Parameters.Add(New SqlParameter("@iMonto", Monto))
            cmd.Parameters.Add(New SqlParameter("@iEstado", Estado))
            cmd.Parameters.Add(New SqlParameter("@iNoAuto", NoAuto))
            cmd.Parameters.Add(New SqlParameter("@iNoCodigoAutAgencia", CodigoAutoRetiro))
            cmd.ExecuteNonQuery()
            Respuesta.Codigo = CInt(prmRC.Value)
            Respuesta.Atributo = "Retiro Aceptado"
        Catch ex As SqlException
            Respuesta.Codigo = ex.Number
            Respuesta.Atributo = ex.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Reverses a cash-advance record through sp_RevRetiroVisa, found by document, amount, card and
    ''' currency. Codigo is the return value, an SQL error number, or 700.
    ''' </summary>
    Private Shared Function ReversaRetiro(ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Documento As String, ByVal Monto As Double) As DatosRespuesta
        Dim Respuesta As DatosRespuesta
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("sp_RevRetiroVisa", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            Dim prmRC As New SqlParameter("@RC", SqlDbType.BigInt)
            prmRC.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Clear()
            cmd.Parameters.Add(prmRC)
            cmd.Parameters.Add(New SqlParameter("@iDocumento", Documento))
            cmd.Parameters.Add(New SqlParameter("@iMonto", Monto))
            cmd.Parameters.Add(New SqlParameter("@iTarjeta", Tarjeta))
            cmd.Parameters.Add(New SqlParameter("@iMoneda", Moneda))
            cmd.ExecuteNonQuery()
            Respuesta.Codigo = CInt(prmRC.Value)
            Respuesta.Atributo = "Pago Reversado"
        Catch ex As SqlException
            Respuesta.Codigo = ex.Number
            Respuesta.Atributo = ex.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Validates the license text by asking dbo.fc_GetLicenseCount for a count, where any nonzero
    ''' count means valid. Any exception, such as an unreachable database or a NULL result that CInt
    ''' cannot convert, counts as not licensed.
    ''' </summary>
    Private Shared Function GetLicense(ByVal License As String) As Boolean
        Dim cmd As SqlCommand
        Dim Valida As Boolean
        Try
            cmd = New SqlCommand("SELECT dbo.fc_GetLicenseCount(@License)", GetConnection)
            cmd.Connection.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.Add(New SqlParameter("@License", License))
            If CInt(cmd.ExecuteScalar()) = 0 Then
                Valida = False
            Else
                Valida = True
            End If
        Catch ex As Exception
            Valida = False
        End Try
        cmd = Nothing
        Return Valida
    End Function

    ''' <summary>
    ''' Builds the "minimum;balance" text shown as the new balance after a payment, from columns 3
    ''' and 4 of sp_GetInfoTarjeta with a currency prefix. No row gives "A. 0.00;A. 0.00", and an
    ''' exception gives "E. 0.00;E. 0.00;" plus its message. Splitting the result on ";" therefore
    ''' always yields an index 1.
    ''' </summary>
    Private Shared Function GetNewSaldo(ByVal tarjeta As String, ByVal moneda As Integer) As String
        Dim cmd As SqlCommand
        Dim rdr As SqlDataReader
        Try
            cmd = New SqlCommand("sp_GetInfoTarjeta", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.Add(New SqlParameter("@TARJETA", "000" & tarjeta))
            cmd.Parameters.Add(New SqlParameter("@ORGA", moneda))
            rdr = cmd.ExecuteReader()
            If rdr.HasRows Then
                rdr.Read()
                If moneda = 94 Then
                    Return String.Format("Q. {0:n2};Q. {1:n2}", rdr.GetValue(3), rdr.GetValue(4))
                ElseIf moneda = 194 Then
                    Return String.Format("$. {0:n2};$. {1:n2}", rdr.GetValue(3), rdr.GetValue(4))
                Else
                    Return String.Format("X. {0:n2};X. {1:n2}", rdr.GetValue(3), rdr.GetValue(4))
                End If
            Else
                Return "A. 0.00;A. 0.00"
            End If
        Catch ex As Exception
            Return "E. 0.00;E. 0.00;" & ex.Message
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shared lock that serializes writes to the frame log across concurrent requests.
    ''' </summary>
    Private Shared LogLock As New Object

    ''' <summary>
    ''' Appends one line per frame to a daily file named from the LogVISA setting plus
    ''' "TRAMAS_yy_MM_dd.txt". Line breaks are removed from the frame, so each entry stays on one
    ''' line. I/O errors are not caught here and reach the caller's Catch.
    ''' </summary>
    Private Shared Sub InsertaLog(ByVal accion As String, ByVal trama As String)
        SyncLock LogLock
            Dim sw As New IO.StreamWriter(ConfigurationSettings.AppSettings.Get("LogVISA") & "TRAMAS_" & Today.ToString("yy_MM_dd") & ".txt", True)
            sw.WriteLine("[" & accion & "]-->[" & Now.ToString("dd/MM/yyyy HH:mm:ssss") & "]" & vbTab & "[" & Replace(trama, vbCrLf, "") & "]")
            sw.Close()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Records a withdrawal (Tipo 1, sp_RetiroVisa) or an extra-financing (any other Tipo,
    ''' sp_RetiroEVisa). Term, correlative, attributes and promotion are sent only when Tipo is 2.
    ''' Codigo is the return value, an SQL error number, or 700, and Atributo names the kind
    ''' accepted.
    ''' </summary>
    Private Shared Function Inserta_Retiro_Extra(ByVal Tipo As Integer, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Documento As String, _
                ByVal Monto As Double, ByVal NoDoc As String, ByVal Agencia As Integer, ByVal Usuario As String, ByVal NoAuto As String, _
                Optional ByVal Plazo As Integer = 3, Optional ByVal Estado As String = "A", Optional ByVal Correlativo As Long = 0, _
                Optional ByVal PromoId As String = "*******", Optional ByVal Atributos As String = "000000") As DatosRespuesta
        Dim Respuesta As DatosRespuesta
        Dim cmd As SqlCommand
        Try
            If Tipo = 1 Then
                cmd = New SqlCommand("sp_RetiroVisa", GetConnection)
            Else
                cmd = New SqlCommand("sp_RetiroEVisa", GetConnection)
            End If
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            Dim prmRC As New SqlParameter("@RC", SqlDbType.BigInt)
            prmRC.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Clear()
            cmd.Parameters.Add(prmRC)
            cmd.Parameters.Add(New SqlParameter("@iMoneda", Moneda))
            cmd.Parameters.Add(New SqlParameter("@iMedio", 1))
            cmd.Parameters.Add(New SqlParameter("@iTarjeta", Tarjeta))
            cmd.Parameters.Add(New SqlParameter("@iDocumento", Documento))
            cmd.Parameters.Add(New SqlParameter("@iAgencia", Agencia))
            cmd.Parameters.Add(New SqlParameter("@iUsuario", Usuario))
            If Tipo = 2 Then
                cmd.Parameters.Add(New SqlParameter("@iPlazo", Plazo))
                cmd.Parameters.Add(New SqlParameter("@iCorrelativo", Correlativo))
                cmd.Parameters.Add(New SqlParameter("@iAtributos", Atributos))
                cmd.Parameters.Add(New SqlParameter("@iPromocion", PromoId))
            End If
            cmd.Parameters.Add(New SqlParameter("@iMonto", Monto))
            cmd.Parameters.Add(New SqlParameter("@iEstado", Estado))
            cmd.Parameters.Add(New SqlParameter("@iNoAuto", NoAuto))
            cmd.ExecuteNonQuery()
            Respuesta.Codigo = CInt(prmRC.Value)
            If Tipo = 1 Then
                Respuesta.Atributo = "Retiro Aceptado"
            Else
                Respuesta.Atributo = "Extrafinanciamiento Aceptado"
            End If
        Catch ex As SqlException
            Respuesta.Codigo = ex.Number
            Respuesta.Atributo = ex.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Reverses a withdrawal (Tipo 1, sp_RevRetiroVisa with the amount) or an extra-financing
    ''' (other Tipo, sp_RevRetiroEVisa with reversal number and correlative). For Tipo 2 the
    ''' correlative is looked up first and returned in Correlativo. A failed lookup is rethrown
    ''' there and lands in this Catch before any command exists.
    ''' </summary>
    Private Shared Function ReversaRetiroExtra(ByVal Tipo As Integer, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Documento As String, _
                ByVal Monto As Double, Optional ByVal NroReversa As Long = 0, Optional ByVal Plazo As Integer = 0) As DatosRespuesta
        Dim Correlativo As Integer
        Dim Respuesta As DatosRespuesta
        Dim cmd As SqlCommand
        Try
            If Tipo = 2 Then
                Correlativo = UltimoCorrExtraFin(Moneda, Tarjeta.Trim, Plazo, Documento)
                Respuesta.Correlativo = Correlativo
            End If
            If Tipo = 1 Then
                cmd = New SqlCommand("sp_RevRetiroVisa", GetConnection)
            Else
                cmd = New SqlCommand("sp_RevRetiroEVisa", GetConnection)
            End If
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            Dim prmRC As New SqlParameter("@RC", SqlDbType.BigInt)
            prmRC.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Clear()
            cmd.Parameters.Add(prmRC)
            If Tipo = 1 Then
                cmd.Parameters.Add(New SqlParameter("@iTipo", Tipo))
                cmd.Parameters.Add(New SqlParameter("@iMonto", Monto))
            Else
                cmd.Parameters.Add(New SqlParameter("@iNoReversa", NroReversa))
                cmd.Parameters.Add(New SqlParameter("@iCorrelativo", Correlativo))
            End If
            cmd.Parameters.Add(New SqlParameter("@iDocumento", Documento))
            cmd.Parameters.Add(New SqlParameter("@iTarjeta", Tarjeta))
            cmd.Parameters.Add(New SqlParameter("@iMoneda", Moneda))
            cmd.ExecuteNonQuery()
            Respuesta.Codigo = CInt(prmRC.Value)
            If Tipo = 1 Then
                Respuesta.Atributo = "Pago reversado"
            Else
                Respuesta.Atributo = "Extra reversado"
            End If
        Catch ex As SqlException
            Respuesta.Codigo = ex.Number
            Respuesta.Atributo = ex.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Returns the return value of psp_RecuperaCorrUltimoExtraFin2. Errors are passed on to the
    ''' caller.
    ''' </summary>
    Private Shared Function UltimoCorrExtraFin(ByVal Moneda As Integer, ByVal Tarjeta As String, ByVal Plazo As Integer, ByVal Documento As String) As Integer
        Dim Respuesta As DatosRespuesta
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("psp_RecuperaCorrUltimoExtraFin2", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            Dim prmRC As New SqlParameter("@RC", SqlDbType.BigInt)
            prmRC.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Clear()
            cmd.Parameters.Add(prmRC)
            cmd.Parameters.Add(New SqlParameter("@TARJETA", Tarjeta))
            cmd.Parameters.Add(New SqlParameter("@MONEDA", Moneda))
            cmd.Parameters.Add(New SqlParameter("@PLAZO", Plazo))
            cmd.Parameters.Add(New SqlParameter("@DOCUMENTO", Documento))
            cmd.ExecuteNonQuery()
            ' The procedure's return value, through CInt. Extrafinanciamiento_003 formats it as
            ' two digits, so 7 becomes "07".
            Return CInt(prmRC.Value)
        Catch ex As SqlException
            Respuesta.Codigo = ex.Number
            Respuesta.Atributo = ex.Message
            Throw
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
            Throw
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Checks a dollar cash operation against the allowed maximum through sp_monto_maximo_dolares.
    ''' Only physical cash counts: EFECTIVO minus EFECTIVO-ELECTRONICO, so 500 and 100 give 400,
    ''' while 0 or less returns True without a query. A nonzero return value sets 127081 (over the
    ''' limit) or 127054 and returns False. Respuesta is left untouched on success.
    ''' </summary>
    Public Shared Function ValidaIVE(ByVal jXml As XmlDocument, ByVal Tarjeta As String, ByRef Respuesta As DatosRespuesta) As Boolean
        Dim Oficina As String
        Dim Valido As Boolean
        Dim Cajero As String
        Dim cmd As AseCommand
        Dim Efectivo, EfectivoElectronico As String
        ' The connection is created before the Try and closed in Finally, whether or not the cash
        ' check needed it.
        Dim conn As New AseConnection(ConfigurationSettings.AppSettings.Get("ConexionCobCuenta"))
        Dim prmReturn As New AseParameter("@w_return", AseDbType.Integer)
        Valido = True
        Dim CodigoTrx As String
        Dim MontoEfectivo As Decimal
        Dim nodo As XmlNode
        Dim Resultado As Integer
        Dim Mensaje, Procedimiento As String
        Try
            nodo = jXml.ChildNodes.Item(1)
            Oficina = jXml.ChildNodes(1).Attributes("agencia").InnerText
            Cajero = Mid(jXml.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)
            CodigoTrx = jXml.ChildNodes(1).Attributes("code").InnerText
            Efectivo = Trim(nodo("EFECTIVO").InnerXml)
            EfectivoElectronico = Trim(nodo("EFECTIVO-ELECTRONICO").InnerXml)
            ' Both nodes must hold numbers. An empty or missing node throws, and only AseException
            ' is caught here, so that error reaches the caller.
            MontoEfectivo = CDec(Efectivo) - CDec(EfectivoElectronico)
            If MontoEfectivo > 0 Then
                prmReturn.Direction = ParameterDirection.ReturnValue
                conn.Open()
                cmd = New AseCommand("sp_monto_maximo_dolares", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(prmReturn)
                cmd.Parameters.Add("@s_ssn", 1)
                cmd.Parameters.Add("@s_ssn_branch", 2)
                ' The session fields are fixed values apart from date, office, transaction code
                ' and cashier. The date goes as MM/dd/yyyy text, and the card is sent as the
                ' account.
                cmd.Parameters.Add("@s_date", Today.ToString("MM/dd/yyyy"))
                cmd.Parameters.Add("@s_ofi", CInt(Oficina))
                cmd.Parameters.Add("@s_turno", 1)
                cmd.Parameters.Add("@i_opcion", "C")
                cmd.Parameters.Add("@t_trn", CInt(CodigoTrx))
                cmd.Parameters.Add("@i_cajero", Cajero)
                cmd.Parameters.Add("@i_producto", 20)
                cmd.Parameters.Add("@i_cta_banco", Tarjeta)
                cmd.Parameters.Add("@i_moneda", 1)
                cmd.Parameters.Add("@i_efectivoe", CDec(EfectivoElectronico))
                cmd.Parameters.Add("@i_efectivod", CDec(Efectivo))
                cmd.ExecuteNonQuery()
                ' A return value of 0 means the cash amount is within the allowed maximum.
                Resultado = CInt(prmReturn.Value)
                If Resultado <> 0 Then
                    If Resultado = 127081 Then
                        Respuesta.Codigo = 127081
                        Respuesta.Atributo = "MONTO SOBREPASA LIMITE AUTORIZADO"
                    Else
                        Respuesta.Codigo = 127054
                        Respuesta.Atributo = "CLIENTE DEBE ACTUALIZAR DATOS"
                    End If
                    Respuesta.Mensajes = "$. 0.00;$. 0.00"
                    Valido = False
                End If
            End If
        Catch ex As AseException
            ' For errors raised through sp_cerror, the message after the first "]" is kept. Errors
            ' from any other procedure get the fixed update-data text. Both cases end with code
            ' 225 and False.
            Mensaje = ex.Message
            Procedimiento = ex.Errors(0).ProcName
            If Procedimiento = "sp_cerror" Then
                If Mensaje.IndexOf("]") >= 0 Then
                    Mensaje = Mensaje.Substring(Mensaje.IndexOf("]") + 1).Trim
                End If
            Else
                Mensaje = "CLIENTE DEBE ACTUALIZAR DATOS"
            End If
            Respuesta.Codigo = 225
            Respuesta.Atributo = "[APP]" & Mensaje
            Respuesta.Mensajes = "$. 0.00;$. 0.00"
            Valido = False
        Finally
            conn.Close()
            cmd = Nothing
        End Try
        Return Valido
    End Function

    ''' <summary>
    ''' Records a payment pre-authorization through sp_PreaAutorizaPagoVisa, with the same
    ''' parameters as InsertaPago except that Moneda is the three-digit organization text. Codigo is
    ''' the return value, an SQL error number, or 700.
    ''' </summary>
    Public Shared Function PreautorizaPago(ByVal Moneda As String, ByVal Medio As VMedio, ByVal tarjeta As String, ByVal Documento As String, _
                ByVal Efectivo As Double, ByVal ChequeP As Double, ByVal ChequeL As Double, ByVal ChequeE As Double, _
                ByVal Agencia As Integer, ByVal Usuario As String, ByVal NoAuto As String, Optional ByVal Estado As String = "A") As DatosRespuesta
        Dim Respuesta As DatosRespuesta
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("sp_PreaAutorizaPagoVisa", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            If cmd.Connection.State = ConnectionState.Closed Then
                cmd.Connection.Open()
            End If
            Dim prmRC As New SqlParameter("@RC", SqlDbType.BigInt)
            prmRC.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Clear()
            cmd.Parameters.Add(prmRC)
            cmd.Parameters.Add(New SqlParameter("@iMoneda", Moneda))
            cmd.Parameters.Add(New SqlParameter("@iMedio", Medio))
            cmd.Parameters.Add(New SqlParameter("@iTarjeta", tarjeta))
            cmd.Parameters.Add(New SqlParameter("@iDocumento", Documento))
            cmd.Parameters.Add(New SqlParameter("@iAgencia", Agencia))
            cmd.Parameters.Add(New SqlParameter("@iUsuario", Usuario))
            cmd.Parameters.Add(New SqlParameter("@iEfectivo", Efectivo))
            cmd.Parameters.Add(New SqlParameter("@iChequeP", ChequeP))
            cmd.Parameters.Add(New SqlParameter("@iChequeL", ChequeL))
            cmd.Parameters.Add(New SqlParameter("@iChequeE", ChequeE))
            cmd.Parameters.Add(New SqlParameter("@iEstado", Estado))
            cmd.Parameters.Add(New SqlParameter("@iNoAuto", NoAuto))
            cmd.ExecuteNonQuery()
            Respuesta.Codigo = Convert.ToInt32(prmRC.Value)
            Respuesta.Atributo = "Pago Aceptado"
            If cmd.Connection.State = ConnectionState.Open Then
                cmd.Connection.Close()
            End If
        Catch ex As SqlException
            Respuesta.Codigo = ex.Number
            Respuesta.Atributo = ex.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Runs before a payment in both validation and execution. It records a pre-authorization and,
    ''' if that returns 0, reads the card through IsGood without a request document, so no IVE check
    ''' happens here. A pre-authorization failure puts 710 and its message in element 0, with the
    ''' raw result in element 1. Exceptions give 225.
    ''' </summary>
    Public Shared Function ValidaPagoTC(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Efectivo As Double, _
                ByVal ChequeP As Double, ByVal ChequeL As Double, ByVal ChequeE As Double, ByVal NoDoc As String, _
                ByVal Agencia As Integer, ByVal Usuario As String, ByVal Licencia As String) As DatosRespuesta()
        Dim Organizacion As String
        Dim Respuesta(2) As DatosRespuesta
        Dim Documento As String
        Try
            Select Case Moneda
                Case VMoneda.Quetzales
                    Organizacion = "094"
                Case VMoneda.Dolares
                    Organizacion = "194"
            End Select
            ' The document's first digit is the numeric VMedio value, so Cajas gives "1" plus
            ' NoDoc padded to 16, the same form PagoTarjeta builds.
            Documento = CStr(Convert.ToInt32(Medio)) & NoDoc.PadLeft(16, "0"c)
            ' Pre-authorizations always carry authorization "0" and status "A".
            Respuesta(1) = PreautorizaPago(Organizacion, Medio, Tarjeta.Trim, Documento, Efectivo, ChequeP, ChequeL, ChequeE, Agencia, Usuario, "0", "A")
            If Respuesta(1).Codigo <> 0 Then
                Respuesta(0).Codigo = 710
                Respuesta(0).Atributo = Respuesta(1).Atributo
                Return Respuesta
            End If
            ' CInt("094") is 94, matching the organization numbers IsGood compares against.
            Respuesta(0) = IsGood(Tarjeta, CInt(Convert.ToString(Organizacion)), VMedio.Cajas, Nothing)
        Catch ex As Exception
            Respuesta(0).Codigo = 225
            Respuesta(0).Atributo = "[APP]" & ex.Message
            If Moneda = VMoneda.Quetzales Then
                Respuesta(0).Mensajes = "Q. 0.00;Q. 0.00"
            ElseIf Moneda = VMoneda.Dolares Then
                Respuesta(0).Mensajes = "$. 0.00;$. 0.00"
            Else
                Respuesta(0).Mensajes = "X. 0.00;X. 0.00"
            End If
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Reads the card's extra-financing plan from sp_SaldoCapital. The return value is the
    ''' outstanding capital, MontoAutorizado the authorized amount and Cuota the installment, each
    ''' rounded to two decimals. No row gives 0 for capital and authorized amount and leaves Cuota
    ''' as passed in. An exception returns 0, with the ByRef values possibly partly set.
    ''' </summary>
    Private Shared Function GetSaldoCapital(ByVal tarjeta As String, ByRef MontoAutorizado As Decimal, ByRef Cuota As Decimal) As Decimal
        Dim cmd As SqlCommand
        Dim rdr As SqlDataReader
        Dim SaldoCapital As Decimal
        Try
            cmd = New SqlCommand("sp_SaldoCapital", GetConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.Add(New SqlParameter("@TARJETA", tarjeta))
            rdr = cmd.ExecuteReader()
            If rdr.HasRows Then
                rdr.Read()
                ' The columns come back as Object, and Math.Round is resolved late-bound to round
                ' them to two decimals.
                SaldoCapital = Math.Round(rdr.GetValue(0), 2)
                MontoAutorizado = Math.Round(rdr.GetValue(1), 2)
                Cuota = Math.Round(rdr.GetValue(2), 2)
            Else
                SaldoCapital = CDec("0.00")
                MontoAutorizado = CDec("0.00")
            End If
        Catch ex As Exception
            Return 0
        Finally
            If Not cmd Is Nothing Then cmd.Connection.Close()
            cmd = Nothing
        End Try
        Return SaldoCapital
    End Function

    ''' <summary>
    ''' Decides whether a frame goes through the wsGestorTramas web service for this agency and
    ''' cashier. Tipo 1 reads the extra-financing settings and Tipo 2 the cash-advance ones, and any
    ''' other Tipo gives False. The Habilita setting must convert to True. The list holds
    ''' "agency;cashier" entries separated by "|": "*" enables everyone, "12;*" every cashier of
    ''' agency 12, "12;345" one cashier. Any exception returns the value found so far.
    ''' </summary>
    Private Shared Function Validacion_wsTrama(ByVal Tipo As Integer, ByVal Agencia As Integer, ByVal Cajero As Long) As Boolean
        Dim Habilitado As Boolean = False
        Dim i As Integer = 0
        Dim DatosExtra As Object
        Dim HabilitaExtra As String
        Dim LimiteExtra As Integer
        Dim ListaExtra As Object
        Dim ConfigExtra As String
        Dim DatosRetiro As Object
        Dim HabilitaRetiro As String
        Dim LimiteRetiro As Integer
        Dim ListaRetiro As Object
        Dim ConfigRetiro As String
        Try
            Select Case Tipo
                Case 1
                    HabilitaExtra = ConfigurationSettings.AppSettings.Get("HabilitaWS_Extra")
                    ConfigExtra = ConfigurationSettings.AppSettings.Get("AgenciaCajeroWS_Extra")
                    ListaExtra = Split(ConfigExtra, "|")
                    LimiteExtra = UBound(ListaExtra)
                    If CBool(HabilitaExtra) Then
                        For i = 0 To LimiteExtra
                            DatosExtra = Split(ListaExtra(i), ";")
                            If DatosExtra(0) = "*" Then
                                Habilitado = True
                                Exit For
                            End If
                            ' DatosExtra is an Object array, so the comparisons with the Integer
                            ' agency and the Long cashier are late-bound and convert the text to a
                            ' number. An entry naming only an agency throws when its cashier part
                            ' is read.
                            If DatosExtra(0) = Agencia Then
                                If DatosExtra(1) = "*" Then
                                    Habilitado = True
                                    Exit For
                                End If
                                If DatosExtra(1) = Cajero Then
                                    Habilitado = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                Case 2
                    HabilitaRetiro = ConfigurationSettings.AppSettings.Get("HabilitaWS_Retiro")
                    ConfigRetiro = ConfigurationSettings.AppSettings.Get("AgenciaCajeroWS_Retiro")
                    ListaRetiro = Split(ConfigRetiro, "|")
                    LimiteRetiro = UBound(ListaRetiro)
                    If CBool(HabilitaRetiro) Then
                        For i = 0 To LimiteRetiro
                            DatosRetiro = Split(ListaRetiro(i), ";")
                            If DatosRetiro(0) = "*" Then
                                Habilitado = True
                                Exit For
                            End If
                            If DatosRetiro(0) = Agencia Then
                                If DatosRetiro(1) = "*" Then
                                    Habilitado = True
                                    Exit For
                                End If
                                If DatosRetiro(1) = Cajero Then
                                    Habilitado = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If
            End Select
            Validacion_wsTrama = Habilitado
        Catch ex As Exception
            Validacion_wsTrama = Habilitado
        End Try
    End Function

    ''' <summary>
    ''' Every member is Shared and works on one client field per thread. GetConnection replaces it with a new
    ''' connection, Connect writes to and reads from it, and CloseConn closes it. Each operation in
    ''' this file therefore does GetConnection, at most one Connect, and CloseConn in its Finally.
    ''' </summary>
    Public Class Sockets
        ''' <summary>
        ''' Read once, when the class is first used. TcpClient timeouts are in milliseconds.
        ''' </summary>
        Private Shared SocketTimeOut As Integer = CInt(ConfigurationSettings.AppSettings.Get("SocketTimeOut"))
        ''' <summary>
        ''' ThreadStatic gives each thread its own client, so requests on different threads do not
        ''' share a connection.
        ''' </summary>
        <ThreadStatic()> Private Shared client As New System.Net.Sockets.TcpClient

        ''' <summary>
        ''' Opens a new connection to the host and port in ServidorVISA and PuertoVISA and applies
        ''' the timeouts. It returns 0 on success, the native error code on a SocketException, or
        ''' 666 for any other exception raised while connecting.
        ''' </summary>
        Public Shared Function GetConnection() As Integer
            Dim Estado, Puerto As Integer
            Dim Servidor As String = ConfigurationSettings.AppSettings.Get("ServidorVISA")
            Puerto = CInt(ConfigurationSettings.AppSettings.Get("PuertoVISA"))
            Try
                ' The previous client on this thread is replaced, not closed. Callers close the
                ' new one through CloseConn in their Finally.
                client = New System.Net.Sockets.TcpClient(Servidor, Puerto)
                client.ReceiveTimeout = SocketTimeOut
                client.SendTimeout = SocketTimeOut
                Estado = 0
            Catch ex As System.Net.Sockets.SocketException
                Estado = ex.NativeErrorCode
            Catch ex As Exception
                Estado = 666
            End Try
            Return Estado
        End Function

        ''' <summary>
        ''' Writes the ASCII bytes of message and returns the text of a single Read, so a reply
        ''' arriving in several segments comes back only as far as that first read got.
        ''' ArgumentNullException and SocketException become text starting with "666,", which
        ''' callers parse as code 666. I/O errors such as a receive timeout are not caught and reach
        ''' the caller.
        ''' </summary>
        Public Shared Function Connect(ByVal message As String) As String
            Dim Respuesta As String
            Try
                client.ReceiveTimeout = SocketTimeOut
                client.SendTimeout = SocketTimeOut
                Dim bytes As Integer
                Dim data As Byte() = Encoding.ASCII.GetBytes(message)
                Dim responseData As String
                Dim stream As System.Net.Sockets.NetworkStream = client.GetStream()
                stream.Write(data, 0, data.Length)
                ' New Byte(1024) declares 1025 bytes, the most that one Read can return.
                data = New Byte(1024) {}
                responseData = String.Empty
                bytes = stream.Read(data, 0, data.Length)
                ' Only the bytes actually read are decoded, so the result is exactly as long as
                ' the reply received.
                responseData = Encoding.ASCII.GetString(data, 0, bytes)
                Respuesta = responseData
            Catch e As ArgumentNullException
                Respuesta = "666,ArgumentNullException,666999," & e.Message
            Catch e As System.Net.Sockets.SocketException
                Respuesta = "666,SocketException," & CStr(e.NativeErrorCode) & "," & e.Message
            End Try
            Return Respuesta
        End Function

        ''' <summary>
        ''' Closes this thread's client. Callers in this file ignore the Boolean result.
        ''' </summary>
        Public Shared Function CloseConn() As Boolean
            Try
                client.Close()
            Catch ex As Exception
                CloseConn = False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Result shared by all operations. Codigo 0 means success, Atributo carries the reply text,
    ''' authorization or error, and Mensajes a semicolon-separated text whose layout depends on the
    ''' producer. Being a Structure, it is copied on assignment, so Respuesta(1) = Respuesta(0)
    ''' gives an independent copy.
    ''' </summary>
    Public Structure DatosRespuesta
        Public Codigo As Integer
        Public Atributo As String
        Public Monto As Double
        Public Mensajes As String
        Public Pago_Minimo As Double
        Public Saldo_Anterior As Double
        Public Saldo_Actual As Double
        Public tipo_documento As String
        Public no_documento As String
        Public Correlativo As Long
        Public CodPromocional As String
    End Structure

    ''' <summary>
    ''' Result of ConsultaSaldosSerie: the Q fields come from the organization "94" row, the D
    ''' fields from "194", and CodError 0 means the account was found.
    ''' </summary>
    Public Structure DatosSaldosSerie
        Public Cuenta As String
        Public NombreCuenta As String
        Public PagoMinimoQ As Double
        Public PagoContadoQ As Double
        Public SaldoActualQ As Double
        Public PagoMinimoD As Double
        Public PagoContadoD As Double
        Public SaldoActualD As Double
        Public CodError As Integer
        Public DescError As String
    End Structure

    ''' <summary>
    ''' Kind of teller operation passed to WSInterfazTarjetaVISA. It decides which form nodes are
    ''' read and which operation each phase calls.
    ''' </summary>
    Public Enum TipoTransaccion As Integer
        pago = 1
        retiro = 2
        extrafinanciamiento = 3
    End Enum

    Public Enum VMedio As Integer
        Cajas = 1
        ViaNet = 2
        Bamcel = 3
        guateACH = 4
    End Enum

    ''' <summary>
    ''' Currency, whose values equal the organization numbers 94 and 194. They are passed straight
    ''' to stored procedures as organization or currency and compared with 94 and 194 in IsGood.
    ''' </summary>
    Public Enum VMoneda As Integer
        Quetzales = 94
        Dolares = 194
    End Enum

End Class
