Imports System.Configuration
Imports System.Web.Services
Imports System.Xml

''' <summary>
''' Exposes three web methods that each take a teller XML document and a numeric payment type,
''' exchange a fixed-width message with a remote system over a message queue, and return the same
''' document as XML with the outcome added through addJTellerNodes. ConsultaJalleria validates the
''' phone number and requests a balance. PagoJalleria sends a payment. ReversionJalleria undoes a
''' payment, using the SECUENCIA that PagoJalleria writes back into the document, and PagoJalleria
''' calls it itself when a prepaid payment gets only ERROR replies. Each outgoing message is a
''' 100-space header followed by a body built with relleno, CantidadSinDecimales and the date
''' helpers, and is put on the queue under a sequence number. Each method then polls for the reply a
''' configured number of times, drops the 100-character header and branches on a four-character
''' result code. Payments and reversals record every step in the bv_pagos_jalleria table, keyed by
''' the payment's sequence and limited to rows paid today.
''' </summary>
Public Class wsJalleria

    ''' <summary>
    ''' Callers pass tipo_pago as a string, and it is compared with these values numerically, so
    ''' "106" matches Prepago. A non-numeric string raises a conversion error instead of matching
    ''' nothing. The payment row stores jornada 1, 2 or 3 in its tipo_pago column, not these enum
    ''' values.
    ''' </summary>
    Private Enum TipoPagoJalleria As Integer
        Prepago = 106
        Postpago = 107
        Residencial = 105
    End Enum


    ''' <summary>
    ''' Strips every leading zero, space and minus sign, and remembers whether a minus was seen. It
    ''' then puts "0" in front of a leading dot, drops a dot that sits exactly three characters from
    ''' the end, and puts one minus back in front. For example "00012.50" gives "12.50", "-0012.50"
    ''' gives "-12.50", "-.50" gives "-0.50", and "12.345" gives "12345". Any number of minus signs
    ''' collapses to one.
    ''' </summary>
    Public Shared Function quita_ceros(ByVal hilera As String) As String

        Dim negativo As String = ""

        ' Mid on an empty string returns "", so the loop also stops once nothing is left to strip.
        While Mid(hilera, 1, 1) = "0" Or Mid(hilera, 1, 1) = " " Or Mid(hilera, 1, 1) = "-"
            If Mid(hilera, 1, 1) = "-" Then
                hilera = Mid(hilera, 2, Len(hilera))
                negativo = "-"
            Else
                hilera = Mid(hilera, 2, Len(hilera))
            End If
        End While

        ' el siguiente ciclo verifica si existe un punto, al inicio de la hilera
        ' <para @params>: <parametro de entrada> --> hilera
        '                 <parametro de salida> --> hilera
        '                 <parametro de entrada, salida> --> hilera
        ' <retorna> hilera
        ' fecha escritura   07/03/2004


        If Mid(hilera, 1, 1) = "." Then   ' verifica si existe un punto al inicio
            ' After stripping, "00.75" becomes ".75", and this step turns it back into "0.75".
            hilera = "0" & hilera
        End If

        ' el siguiente ciclo verifica si existe un punto , al final de la hilera
        ' <para @params>: <parametro de entrada> --> hilera
        '                 <parametro de salida> --> hilera
        '                 <parametro de entrada, salida> --> hilera
        ' <retorna> hilera
        ' fecha escritura   07/03/2004

        If Mid(hilera, Len(hilera) - 3, 1) = "." Then  'verifica si existe un punto al final (tres lugares a la derecha)
            ' Keeps the text before the dot and the three characters after it, so "1.234" becomes
            ' "1234". A value with two decimals, such as "12.50", has a digit at that position and
            ' is left alone.
            hilera = Mid(hilera, 1, Len(hilera) - 4) & Mid(hilera, Len(hilera) - 2, 3)
        End If

        ' The sign is reattached only after all trimming, so it always ends up before the restored
        ' leading zero.
        hilera = negativo & hilera
        quita_ceros = hilera

        ' <retorna>    hilera


    End Function

    ''' <summary>
    ''' Writes the year, then the month and day, each zero-padded to two digits. When hora is True
    ''' it appends the hour (0–23), minute and second the same way. Month 3 becomes "03" and hour 9
    ''' becomes "09". With a four-digit year the result is 8 characters without time and 14 with it.
    ''' The year goes through CStr and is not padded.
    ''' </summary>
    Private Shared Function FechaANSI(ByVal fecha As Date, ByVal hora As Boolean) As String
        ' FUNCION PARA GENERARCION DE FECHAS STANDARD ANSI
        Dim ano, mes, dia, h, m, s As Integer

        ano = fecha.Year
        mes = fecha.Month
        dia = fecha.Day
        h = fecha.Hour
        m = fecha.Minute
        s = fecha.Second
        Dim hilera As String = CStr(ano)

        If mes < 10 Then
            hilera &= "0" & CStr(mes)
        Else
            hilera &= CStr(mes)
        End If

        If dia < 10 Then
            hilera &= "0" & CStr(dia)
        Else
            hilera &= CStr(dia)
        End If

        If hora = True Then
            If h < 10 Then
                hilera &= "0" & CStr(h)
            Else
                hilera &= CStr(h)
            End If

            If m < 10 Then
                hilera &= "0" & CStr(m)
            Else
                hilera &= CStr(m)
            End If

            If s < 10 Then
                hilera &= "0" & CStr(s)
            Else
                hilera &= CStr(s)
            End If
        End If

        Return hilera

    End Function
    ''' <summary>
    ''' Returns exactly the same text as FechaANSI for the same arguments. The prepaid payment, both
    ''' reversal messages and both balance requests use this function for their 14-character
    ''' timestamp field. The postpaid and residential payment uses FechaANSI instead.
    ''' </summary>
    Private Shared Function FechaFormateada(ByVal fecha As Date, ByVal hora As Boolean) As String 'funcion para generarcion de fechas 
        Dim ano, mes, dia, h, m, s As Integer

        ano = fecha.Year
        mes = fecha.Month
        dia = fecha.Day
        h = fecha.Hour
        m = fecha.Minute
        s = fecha.Second
        Dim hilera As String = CStr(ano)

        If mes < 10 Then
            hilera = hilera & "0" & CStr(mes)
        Else
            hilera &= CStr(mes)
        End If

        If dia < 10 Then
            hilera = hilera & "0" & CStr(dia)
        Else
            hilera &= CStr(dia)
        End If

        If hora = True Then
            If h < 10 Then
                hilera = hilera & "0" & CStr(h)
            Else
                hilera &= CStr(h)
            End If

            If m < 10 Then
                hilera = hilera & "0" & CStr(m)
            Else
                hilera &= CStr(m)
            End If

            If s < 10 Then
                hilera = hilera & "0" & CStr(s)
            Else
                hilera &= CStr(s)
            End If
        End If

        Return hilera
    End Function

    ''' <summary>
    ''' Runs one payment end to end. It rejects prepaid payments that include bank cheques, reads
    ''' the amounts, picks a sequence, and runs the online validation for prepaid at agencies 9999
    ''' and 259. It then builds the message, inserts or updates the payments row, puts the message
    ''' on the queue and polls for the reply. Finally it updates the row according to the result
    ''' code and reports the outcome in the document. For a prepaid payment that only gets ERROR
    ''' replies, it calls ReversionJalleria, whose returned document becomes the result.
    ''' </summary>
    <WebMethod()> Public Shared Function PagoJalleria(ByVal jTellerXml As String, ByVal tipo_pago As String) As String
        Dim agencia As String, cajero As String
        Dim longitud As Long

        Dim MQSeries As New MQ.MQSERIES

        Dim jornada As String

        Dim mensajeJalleria As String
        Dim chequeotros As String
        Dim chequepro As String
        Dim efe As String
        Dim cheque As String
        Dim telefono As String

        Dim jTellerDoc As New XmlDocument
        Dim fechaString As String = FechaANSI(Now(), False)

        'Conexión con Jalleria
        Dim conJalleria As New Sybase.Data.AseClient.AseConnection(ConfigurationSettings.AppSettings.Get("ConexionJalleria"))
        Dim cmdJalleria As New Sybase.Data.AseClient.AseCommand
        ' strInsertJalleria holds each SQL statement in turn. StrReplyPagoJalleria first holds the
        ' PutMessage status and then the reply text read back from the queue.
        Dim strInsertJalleria As String, secuencia As String, valorTrn As String, StrReplyPagoJalleria As String

        'Variables para el envio de mails
        Dim DestinatarioNombre As String = ConfigurationSettings.AppSettings.Get("NombreDestinatario")
        ' The notification settings are read on every call but used only when the prepaid
        ' validation procedure rejects the request.
        Dim DestinatarioEmail As String = ConfigurationSettings.AppSettings.Get("EmailDestinatario")
        Dim DestinatarioCCNombre As String = ConfigurationSettings.AppSettings.Get("NombreCC")
        Dim DestinatarioCCemail As String = ConfigurationSettings.AppSettings.Get("EmailCC")
        Dim usuarioclaro As String = ""
        Dim cuentaclaro As String = ""
        Dim direcionIPclaro As String = ""
        Dim mensajeclaro As String = ""

        ' LoadXml runs before the Try, so malformed input XML raises to the web caller instead of
        ' coming back as a document with an error node.
        jTellerDoc.LoadXml(jTellerXml)
        cmdJalleria.Connection = conJalleria

        ' Index 1 of the document's child nodes, so the input must have one node, such as an XML
        ' declaration, ahead of the element that holds the teller fields and the agencia and
        ' cajero attributes.
        Dim nodoTeller As XmlNode = jTellerDoc.ChildNodes.Item(1)

        Try
            ' The cheques text must read exactly "0.00" after trimming; "0" or "0.0" is also
            ' rejected. Both operands of And are evaluated, and the rejection returns before the
            ' database connection is opened.
            If tipo_pago = TipoPagoJalleria.Prepago And Trim(nodoTeller.Item("CHEQUES-O-BANCOS").InnerXml) <> "0.00" Then
                addJTellerNodes(jTellerDoc, 1, "PAGO PREPAGO SOLO EN EFECTIVO", "N", "0")
                PagoJalleria = jTellerDoc.OuterXml
                Exit Function
            End If

            ' This one connection serves the validation procedure, the insert and, through
            ' cmdJalleria, every later EjecutaJalleria call. The Finally block closes it.
            conJalleria.Open()

            ' Amounts stay as trimmed text here. They become fixed-width digit fields when the
            ' message is built, and numbers only for the insert parameters.
            telefono = Trim(nodoTeller.Item("QN08-NO.-DE-TELEFONO").InnerXml)
            cheque = Trim(nodoTeller.Item("NO-CHEQUE").InnerXml)

            efe = Trim(nodoTeller.Item("EFECTIVO").InnerXml)
            chequepro = Trim(nodoTeller.Item("CHEQUE-PROPIO").InnerXml)
            chequeotros = Trim(nodoTeller.Item("CHEQUES-O-BANCOS").InnerXml)
            valorTrn = Trim(nodoTeller.Item("QN10-VALOR").InnerXml)
            agencia = jTellerDoc.ChildNodes(1).Attributes("agencia").InnerText
            ' Only the first four characters are kept, which is the width of the cashier field in
            ' the message. The "0" test below therefore matches only an attribute that is exactly
            ' "0".
            cajero = Mid(jTellerDoc.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)

            ' For agency 9999 with cashier "0", a prepaid payment reuses the SECUENCIAL element
            ' and expects its row to exist already, so further down that row is updated rather
            ' than inserted. Every other payment draws a new number from ObtenerSecuencial for the
            ' JALLERIA queue. This sequence is both the queue key for the reply and the row key in
            ' bv_pagos_jalleria.
            If agencia = "9999" And cajero = "0" And tipo_pago = TipoPagoJalleria.Prepago Then
                secuencia = Trim(nodoTeller.Item("SECUENCIAL").InnerXml)
            Else
                secuencia = MQSeries.ObtenerSecuencial(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "JALLERIA")
            End If

            ' Prepaid payments from agencies 9999 and 259 first go through the validation stored
            ' procedure in mode 2. The procedure receives phone, amount, account and login, and
            ' returns @o_retorno and @o_mensaje as outputs.
            If (agencia = "9999" Or agencia = "259") And tipo_pago = TipoPagoJalleria.Prepago Then

                usuarioclaro = Trim(nodoTeller.Item("Usuario").InnerXml)
                cuentaclaro = Trim(nodoTeller.Item("NoCuenta").InnerXml)
                direcionIPclaro = Trim(nodoTeller.Item("RemoteIP").InnerXml)

                ' The connection was opened before the field reads, so this only reopens it if it
                ' has been closed since.
                If conJalleria.State = ConnectionState.Closed Then
                    conJalleria.Open()
                End If

                Dim SpRecargasClaro As New Sybase.Data.AseClient.AseCommand("psp_valida_recargas_claro", conJalleria)
                SpRecargasClaro.CommandType = CommandType.StoredProcedure

                Dim ParMensajeAplicar As New Sybase.Data.AseClient.AseParameter("@o_retorno", Sybase.Data.AseClient.AseDbType.Integer)
                ParMensajeAplicar.Direction = ParameterDirection.Output

                Dim RetornoSpClaro As New Sybase.Data.AseClient.AseParameter("@o_mensaje", Sybase.Data.AseClient.AseDbType.VarChar, 254)
                RetornoSpClaro.Direction = ParameterDirection.Output

                SpRecargasClaro.Parameters.Clear()

                SpRecargasClaro.Parameters.Add("@i_modo", 2) 'se pasa el numero de la accion que se va realizar

                SpRecargasClaro.Parameters.Add("@i_telefono", telefono)
                ' CDbl fails on a non-numeric amount, and the method's Catch turns that into an
                ' error reply.
                SpRecargasClaro.Parameters.Add("@i_monto", CDbl(valorTrn))
                SpRecargasClaro.Parameters.Add("@i_cuenta", cuentaclaro)
                SpRecargasClaro.Parameters.Add("@i_login", usuarioclaro) 'Nombre Usuario

                SpRecargasClaro.Parameters.Add(ParMensajeAplicar)
                SpRecargasClaro.Parameters.Add(RetornoSpClaro)

                SpRecargasClaro.ExecuteNonQuery()

                ' A non-zero @o_retorno means the procedure refused the request. A notification
                ' mail lists the request details, and @o_mensaje is returned as the error text
                ' with code 1 and "N". The method exits before anything is queued or written to
                ' the payments table; Exit Function still runs the Finally block.
                If ParMensajeAplicar.Value <> 0 Then
                    mensajeclaro &= "Dirección IP----------->: " & direcionIPclaro & vbCrLf
                    mensajeclaro &= "Teléfono consulta--->: " & telefono & vbCrLf
                    mensajeclaro &= "Usuario---------------->: " & usuarioclaro & vbCrLf
                    mensajeclaro &= "Cuenta----------------->: " & cuentaclaro & vbCrLf
                    mensajeclaro &= "Monto------------------>: " & CDbl(valorTrn) & vbCrLf
                    mensajeclaro &= "Fecha------------------>: " & CStr(Date.Now) & vbCrLf
                    mensajeclaro &= "Mensaje Validación->: " & RetornoSpClaro.Value
                    SendMailDrameRix(DestinatarioNombre, DestinatarioEmail, DestinatarioCCNombre, DestinatarioCCemail, "Notificación Regargas CLARO", mensajeclaro)

                    addJTellerNodes(jTellerDoc, 1, RetornoSpClaro.Value, "N", "0")
                    conJalleria.Close()
                    SpRecargasClaro.Dispose()

                    PagoJalleria = jTellerDoc.OuterXml
                    Exit Function
                End If
            End If

            ' The prepaid body is built from these fields: phone (10 digits), the fixed code
            ' "082", the timestamp (14), the fixed "007", agency (4), cashier (4), cash (13),
            ' own-bank cheques (13), other-bank cheques (13), cheque number (12), sequence (11)
            ' and 16 zeros. That totals 116 characters when no value is wider than its field. For
            ' example, cash "25.5" goes through CantidadSinDecimales to "2550" and is padded to
            ' "0000000002550".
            If tipo_pago = TipoPagoJalleria.Prepago Then
                mensajeJalleria = relleno(100, " ") & relleno(10 - Len(telefono), "0") & telefono & "082" & FechaFormateada(Now(), True) _
                    & "007" & relleno(4 - Len(agencia), "0") & agencia & relleno(4 - Len(cajero), "0") & cajero _
                    & relleno(13 - Len(Trim(CantidadSinDecimales(efe))), "0") & CantidadSinDecimales(efe) _
                    & relleno(13 - Len(Trim(CantidadSinDecimales(chequepro))), "0") & CantidadSinDecimales(chequepro) _
                    & relleno(13 - Len(Trim(CantidadSinDecimales(chequeotros))), "0") & CantidadSinDecimales(chequeotros) _
                    & relleno(12 - Len(cheque), "0") & cheque _
                    & relleno(11 - Len(secuencia), "0") & secuencia & relleno(16, "0")
                ' A prepaid top-up has no invoice, so the invoice element is blanked to a single
                ' space.
                jTellerDoc.ChildNodes.Item(1).Item("QN10-FACTURA").InnerXml = " "
                jornada = "1"
            ElseIf tipo_pago = TipoPagoJalleria.Postpago Or tipo_pago = TipoPagoJalleria.Residencial Then
                If tipo_pago = TipoPagoJalleria.Postpago Then
                    jornada = "2"
                Else
                    jornada = "3"
                End If
                ' The postpaid and residential body matches the prepaid one up to the cheque
                ' number, using "062" as its fixed code. It then ends with the 13-digit total
                ' amount instead of the sequence and the zero filler, for 102 characters.
                mensajeJalleria = relleno(100, " ") & relleno(10 - Len(telefono), "0") & telefono & "062" & FechaANSI(Now(), True) _
                    & "007" & relleno(4 - Len(agencia), "0") & agencia & relleno(4 - Len(cajero), "0") & cajero _
                    & relleno(13 - Len(CantidadSinDecimales(efe)), "0") & CantidadSinDecimales(efe) _
                    & relleno(13 - Len(CantidadSinDecimales(chequepro)), "0") & CantidadSinDecimales(chequepro) _
                    & relleno(13 - Len(CantidadSinDecimales(chequeotros)), "0") & CantidadSinDecimales(chequeotros) _
                    & relleno(12 - Len(cheque), "0") & cheque _
                    & relleno(13 - Len(CantidadSinDecimales(valorTrn)), "0") & CantidadSinDecimales(valorTrn)
            End If

            ' Only the body after the 100-space header, starting at character 101, is stored as
            ' the sent message.
            If agencia = "9999" And cajero = "0" And tipo_pago = TipoPagoJalleria.Prepago Then
                strInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria set fecha_envio_pago = GETDATE(),mensaje_envio_pago = @mensaje where secuencial = @secuencial"
                EjecutaJalleria(cmdJalleria, strInsertJalleria, Mid(mensajeJalleria, 101, Len(mensajeJalleria) - 100), secuencia)
            Else
                ' jornada is spliced into the SQL as a literal 1, 2 or 3 set above; every other
                ' value is bound as a parameter. A new row starts with estado 20 and the send
                ' time, and later updates change estado according to the reply.
                strInsertJalleria = "INSERT into cob_remesas..bv_pagos_jalleria(secuencial,telefono,tipo_pago,fecha_pago,agencia,cajero,efectivo,cheques_banco,cheques_otros_bancos,total_operacion,estado,fecha_envio_pago,mensaje_envio_pago)" _
                    & " values(@secuencial,@telefono," & jornada & ",getdate(),"
                strInsertJalleria &= "@agencia,@cajero,@efectivo,@cheques_banco,@cheques_otros_bancos,@total_operacion,20,GETDATE(),@mensaje)"
                ' The parameter list is cleared because cmdJalleria is shared with
                ' EjecutaJalleria, which rebinds it on every call.
                cmdJalleria.Parameters.Clear()
                cmdJalleria.CommandText = strInsertJalleria
                cmdJalleria.Parameters.Add("@secuencial", CDec(secuencia))
                cmdJalleria.Parameters.Add("@telefono", telefono)
                cmdJalleria.Parameters.Add("@agencia", CInt(agencia))
                cmdJalleria.Parameters.Add("@cajero", CInt(cajero))
                cmdJalleria.Parameters.Add("@efectivo", CDec(efe))
                cmdJalleria.Parameters.Add("@cheques_banco", CDec(chequepro))
                cmdJalleria.Parameters.Add("@cheques_otros_bancos", CDec(chequeotros))
                cmdJalleria.Parameters.Add("@total_operacion", CDec(valorTrn))
                cmdJalleria.Parameters.Add("@mensaje", Mid(mensajeJalleria, 101, Len(mensajeJalleria) - 100))
                cmdJalleria.ExecuteNonQuery()
            End If

            ' Only prepaid traffic is written to the daily log file; the other types are tracked
            ' only in the table.
            If tipo_pago = TipoPagoJalleria.Prepago Then
                Call IngresaLog("[SEND_PAGO   ] [" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "] [" & agencia & "] [" & cajero & "] [" & telefono & "] [" & valorTrn & "] [" & secuencia & "] [" & mensajeJalleria & "]")
            End If

            ' PutMessage returning "1" means the message was handed to the queue. Any other value
            ' skips polling and reports "ERROR EN ENVIO DE PAGO A JALLERIA", leaving the row as it
            ' was inserted.
            StrReplyPagoJalleria = MQSeries.PutMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "JALLERIA", Trim(secuencia), mensajeJalleria)

            If StrReplyPagoJalleria = "1" Then
                longitud = 0
                Dim h As Integer = 0

                ' Presetting the reply to "-1" makes the loop run at least once when the attempt
                ' setting is positive.
                StrReplyPagoJalleria = "-1"
                ' Each round sleeps TiempoEsperaJALLERIA seconds, then reads the reply keyed by
                ' the same sequence. The loop stops at the first reply that is neither "-1" nor
                ' starts with "ERROR", or after NoIntentosJALLERIA rounds. With settings 3 and 2,
                ' that is up to three reads over at least six seconds. If nothing usable arrives,
                ' the text is still "-1" or the last ERROR reply.
                While h < CDbl(ConfigurationSettings.AppSettings.Get("NoIntentosJALLERIA")) And (StrReplyPagoJalleria = "-1" Or Mid(StrReplyPagoJalleria, 1, 5) = "ERROR")
                    System.Threading.Thread.Sleep(CDbl(ConfigurationSettings.AppSettings.Get("TiempoEsperaJALLERIA")) * 1000)
                    StrReplyPagoJalleria = MQSeries.GetMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "JALLERIA", secuencia, longitud)
                    h = h + 1
                End While
                Dim t As Threading.Thread = Nothing
                ' For replies longer than 100 characters, the header is dropped, the body trimmed
                ' and cut to 80 characters. Positions below count from the first body character.
                ' Short texts such as "-1" are kept as they are.
                If Len(StrReplyPagoJalleria) > 100 Then
                    StrReplyPagoJalleria = Mid(Trim(Mid(StrReplyPagoJalleria, 101, Len(StrReplyPagoJalleria) - 100)), 1, 80)
                End If

                If tipo_pago = TipoPagoJalleria.Prepago Then

                    Call IngresaLog("[RECV_PAGO   ] [" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "] [" & agencia & "] [" & cajero & "] [" & telefono & "] [" & valorTrn & "] [" & secuencia & "] [" & StrReplyPagoJalleria & "]")

                End If

                ' SECUENCIA is written before the result is examined because ReversionJalleria
                ' reads the payment's row key from this element when the timeout branch calls it.
                nodoTeller.Item("SECUENCIA").InnerXml = Trim(secuencia)

                If tipo_pago = TipoPagoJalleria.Prepago Then

                    ' A reply of "-1" does not start with ERROR, so it takes this branch.
                    ' Mid("-1", 76, 4) is "", so it ends in the rejection path with estado -3.
                    If Mid(StrReplyPagoJalleria, 1, 5) <> "ERROR" Then
                        ' Code "0000" at positions 76–79 marks success and sets estado 10. The
                        ' stored response is the 11 characters at 31–41 plus the code, and those
                        ' 11 characters are what ReversionJalleria later reads as the reference
                        ' for a prepaid reversal.
                        If Mid(StrReplyPagoJalleria, 76, 4) = "0000" Then
                            strInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET estado = 10,fecha_respuesta_pago = GETDATE()" _
                              & ",mensaje_respuesta_pago = @mensaje" _
                              & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "

                            Call IngresaLog("[PAGO_OK     ] [" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "] [" & agencia & "] [" & cajero & "] [" & telefono & "] [" & valorTrn & "] [" & secuencia & "] [" & strInsertJalleria & "]")

                            EjecutaJalleria(cmdJalleria, strInsertJalleria, Mid(StrReplyPagoJalleria, 31, 11) & Mid(StrReplyPagoJalleria, 76, 4), secuencia)
                            addJTellerNodes(jTellerDoc, 0, "", "S", "0")
                        Else
                            ' Any other code sets estado -3 and stores the same reference and
                            ' code. The caller gets code 1 with "N".
                            strInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET estado = -3,fecha_respuesta_pago = GETDATE()" _
                              & ",mensaje_respuesta_pago = @mensaje" _
                              & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "

                            Call IngresaLog("[PAGO_ERROR  ] [" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "] [" & agencia & "] [" & cajero & "] [" & telefono & "] [" & valorTrn & "] [" & secuencia & "] [" & strInsertJalleria & "]")

                            EjecutaJalleria(cmdJalleria, strInsertJalleria, Mid(StrReplyPagoJalleria, 31, 11) & Mid(StrReplyPagoJalleria, 76, 4), secuencia)


                            addJTellerNodes(jTellerDoc, 1, "ERROR1:RECARGA NO ACEPTADA EN CLARO PREPAGO", "N", "0")

                        End If
                    Else

                        ' Only ERROR replies reach this branch. The first 30 characters are stored
                        ' without changing estado, and a reversal is sent at once. The reversal's
                        ' first 11 characters of that stored text become its reference, and its
                        ' document replaces this one as the result.
                        Call IngresaLog("[TIMEOUT_PAGO] [" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "] [" & agencia & "] [" & cajero & "] [" & telefono & "] [" & valorTrn & "] [" & secuencia & "] [" & StrReplyPagoJalleria & "]")

                        strInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET fecha_respuesta_pago = GETDATE()" _
                         & ",mensaje_respuesta_pago = @mensaje" _
                         & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "
                        EjecutaJalleria(cmdJalleria, strInsertJalleria, Mid(StrReplyPagoJalleria, 1, 30), secuencia)

                        ' ReversionJalleria uses its own connection; this method's connection
                        ' stays open until its own Finally block.
                        Dim ReversaJalleria As String = ReversionJalleria(jTellerDoc.OuterXml, TipoPagoJalleria.Prepago)
                        jTellerDoc.LoadXml(ReversaJalleria)

                    End If
                ElseIf tipo_pago = TipoPagoJalleria.Postpago Or tipo_pago = TipoPagoJalleria.Residencial Then
                    ' For postpaid and residential, the result code sits at positions 7–10, and
                    ' only the first 10 characters are stored.
                    If Mid(StrReplyPagoJalleria, 1, 5) <> "ERROR" Then
                        If Mid(StrReplyPagoJalleria, 7, 4) = "0000" Then
                            strInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET estado = 10,fecha_respuesta_pago = GETDATE()" _
                              & ",mensaje_respuesta_pago = @mensaje" _
                              & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "
                            EjecutaJalleria(cmdJalleria, strInsertJalleria, Mid(StrReplyPagoJalleria, 1, 10), secuencia)

                            addJTellerNodes(jTellerDoc, 0, "", "S", "0")

                        Else
                            ' A code other than "0000" sets estado -2 and is reported as rejected.
                            strInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET estado = -2,fecha_respuesta_pago = GETDATE()" _
                              & ",mensaje_respuesta_pago = @mensaje" _
                                & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "
                            EjecutaJalleria(cmdJalleria, strInsertJalleria, Mid(StrReplyPagoJalleria, 1, 10), secuencia)

                            ' se pone null el valor de la secuencia, para diferenciar una transacción erronea por parte del BEX
                            nodoTeller.Item("SECUENCIA").InnerXml = " "

                            ' se termina el ws porque el pago no ha sido efectivo en jalleria
                            addJTellerNodes(jTellerDoc, 1, "PAGO NO ACEPTADO EN JALLERIA", "N", "0")
                        End If
                    Else

                        ' An ERROR reply for these types is recorded with estado 10 and reported
                        ' with 0 and "S", the same as a "0000" reply. No reversal is sent here.
                        strInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET estado = 10,fecha_respuesta_pago = GETDATE()" _
                            & ",mensaje_respuesta_pago = @mensaje" _
                            & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "
                        EjecutaJalleria(cmdJalleria, strInsertJalleria, Mid(StrReplyPagoJalleria, 1, 10), secuencia)
                        addJTellerNodes(jTellerDoc, 0, "", "S", "0")
                    End If
                End If

            Else

                addJTellerNodes(jTellerDoc, 1, "ERROR EN ENVIO DE PAGO A JALLERIA", "N", "0")

            End If

            ' The result is the input document with the outcome nodes added by addJTellerNodes.
            PagoJalleria = jTellerDoc.OuterXml

        Catch ex As Exception
            ' Any exception after the XML is loaded lands here, such as non-numeric amounts in
            ' CDbl, CDec or CInt, database errors or queue errors. Prepaid errors are logged with
            ' the source and stack trace. SECUENCIA is blanked, and the exception message goes
            ' back with code "1".
            If tipo_pago = TipoPagoJalleria.Prepago Then
                Call IngresaLog("[ERROR_PAGO  ] [" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "] [" & agencia & "] [" & cajero & "] [" & telefono & "] [" & valorTrn & "] [" & secuencia & "] [" & ex.Message & " " & ex.Source & " " & ex.StackTrace & "]")
            End If
            nodoTeller.Item("SECUENCIA").InnerXml = " "
            addJTellerNodes(jTellerDoc, "1", ex.Message, "N", "0")
            PagoJalleria = jTellerDoc.OuterXml
        Finally
            ' The Finally block runs on every exit, including the early Exit Function returns, so
            ' the connection opened above is closed there.
            conJalleria.Close()
            cmdJalleria.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Sends the undo message for a payment. The original row key comes from the SECUENCIA element,
    ''' while a fresh sequence (seudo) serves only as the queue key and log tag. For prepaid, it
    ''' first finds today's payment row to get the reference to send. The row is marked estado -20
    ''' before sending and then updated from the reply. A successful prepaid reversal is reported
    ''' with code 1 and "N", so the caller treats the payment as not made. A refused or timed-out
    ''' one is reported with 0 and "S", meaning the payment stands.
    ''' </summary>
    <WebMethod()> Public Shared Function ReversionJalleria(ByVal jTellerXml As String, ByVal tipo_pago As String) As String
        Dim agencia As String, cajero As String
        Dim longitud As Long
        Dim MQSeries As New MQ.MQSERIES
        Dim seudo As String
        Dim nodoTeller As Xml.XmlNode
        Dim resultadoTeller As String
        Dim comando As Object
        Dim telefono As String, mensajeJalleria As String
        Dim efe As String, chequepro As String
        Dim chequeotro As String
        Dim cheque As String
        Dim valorTrn As String
        Dim StrInsertJalleria As String, StrReplyRvsJalleria As String, secuencia As String
        Dim fechaString As String = FechaANSI(Now(), False)

        Dim JTellerDoc As New XmlDocument

        'Conexión con Jalleria
        Dim conJalleria As New Sybase.Data.AseClient.AseConnection(ConfigurationSettings.AppSettings.Get("ConexionJalleria"))
        Dim cmdJalleria As New Sybase.Data.AseClient.AseCommand

        JTellerDoc.LoadXml(jTellerXml)
        cmdJalleria.Connection = conJalleria
        nodoTeller = JTellerDoc.ChildNodes.Item(1)


        Try

            ' The invoice element is set to "0" before anything else, so it reads "0" on every
            ' path, errors included.
            JTellerDoc.ChildNodes.Item(1).Item("QN10-FACTURA").InnerXml = "0"
            telefono = Trim(nodoTeller.Item("QN08-NO.-DE-TELEFONO").InnerXml)
            cheque = Trim(nodoTeller.Item("NO-CHEQUE").InnerXml)
            efe = Trim(nodoTeller.Item("EFECTIVO").InnerXml)
            chequepro = Trim(nodoTeller.Item("CHEQUE-PROPIO").InnerXml)
            chequeotro = Trim(nodoTeller.Item("CHEQUES-O-BANCOS").InnerXml)
            valorTrn = Trim(nodoTeller.Item("QN10-VALOR").InnerXml)
            agencia = JTellerDoc.ChildNodes(1).Attributes("agencia").InnerText
            cajero = Mid(JTellerDoc.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)

            ' seudo is used only for the queue put and get and in the log lines. Every table
            ' statement uses secuencia.
            seudo = CStr(MQSeries.ObtenerSecuencial(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "JALLERIA"))

            ' CDec is applied to this text in the lookup and in EjecutaJalleria, so a blank
            ' SECUENCIA, as left by a failed payment, raises into the Catch.
            secuencia = Trim(nodoTeller.Item("SECUENCIA").InnerXml)


            If tipo_pago = TipoPagoJalleria.Prepago Then
                Dim readerSecuencia As Sybase.Data.AseClient.AseDataReader
                Dim cuentaClaro As String

                ' Style 101 turns getdate() into a date-only string, so the filter matches
                ' payments made from midnight today onward. A payment from an earlier day finds no
                ' row and gets "NUMERO DE SECUENCIAL NO EXISTE".
                resultadoTeller = "select mensaje_respuesta_pago from cob_remesas..bv_pagos_jalleria where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "
                conJalleria.Open()
                comando = New Sybase.Data.AseClient.AseCommand(resultadoTeller, conJalleria)
                comando.Parameters.Add("@secuencial", CDec(secuencia))

                ' comando is declared as Object, so these calls are late bound; the reader is cast
                ' back to the Sybase type on assignment.
                readerSecuencia = comando.ExecuteReader()
                If Not readerSecuencia.HasRows Then
                    readerSecuencia.Close()
                    addJTellerNodes(JTellerDoc, 1, "NUMERO DE SECUENCIAL NO EXISTE", "N", "0")
                    ReversionJalleria = JTellerDoc.OuterXml
                    Exit Function
                End If

                readerSecuencia.Read()

                ' The reference is the first 11 characters of the stored response. After a
                ' successful payment these are reply positions 31–41; after a timeout they are the
                ' start of the ERROR text. A null value or a read error falls back to the sequence
                ' left-padded with zeros, e.g. "4521" becomes "00000004521".
                Try
                    If IsDBNull(readerSecuencia.Item(0)) Then
                        cuentaClaro = secuencia.PadLeft(11, "0")
                    Else
                        cuentaClaro = Mid(Trim(readerSecuencia.Item(0)), 1, 11)
                    End If
                Catch ex As Exception
                    cuentaClaro = secuencia.PadLeft(11, "0")
                End Try

                readerSecuencia.Close()

                ' The prepaid reversal body is built from phone (10), the fixed "084007",
                ' timestamp (14), agency (4), cashier (4), amount (13) and reference (11), for 62
                ' characters. Amount "10" becomes "1000" and then "0000000001000".
                mensajeJalleria = relleno(100, " ") & relleno(10 - Len(Trim(telefono)), "0") & Trim(telefono) _
                       & "084007" & FechaFormateada(Now(), True) & relleno(4 - Len(Trim(agencia)), "0") & Trim(agencia) _
                       & relleno(4 - Len(Trim(cajero)), "0") & Trim(cajero) _
                       & relleno(13 - Len(Trim(CantidadSinDecimales(valorTrn))), "0") & CantidadSinDecimales(valorTrn) _
                       & relleno(11 - Len(Trim(cuentaClaro)), "0") & cuentaClaro
            ElseIf tipo_pago = TipoPagoJalleria.Postpago Or tipo_pago = TipoPagoJalleria.Residencial Then
                ' The postpaid and residential reversal body holds phone (10), the fixed "064007",
                ' timestamp (14), amount (13) and four zeros, for 47 characters, with no agency or
                ' cashier.
                mensajeJalleria = relleno(100, " ") & relleno(10 - Len(Trim(telefono)), "0") & Trim(telefono) _
                   & "064007" & FechaFormateada(Now(), True) & relleno(13 - Len(Trim(CantidadSinDecimales(valorTrn))), "0") & CantidadSinDecimales(valorTrn) _
                                  & "0000"
            End If

            ' The row is marked estado -20, with the send time and message, before the queue put,
            ' so the table shows the reversal attempt even if sending fails.
            StrInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET estado = -20,fecha_envio_reversa = GETDATE()" _
                        & ",mensaje_envio_reversa = @mensaje" _
                        & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "

            If tipo_pago = TipoPagoJalleria.Prepago Then
                Call IngresaLog("[REVERSA] [" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "] [" & agencia & "] [" & cajero & "] [" & telefono & "] [" & valorTrn & "] [" & seudo & "] [" & StrInsertJalleria & "]")
            End If

            ' A prepaid reversal has already opened the connection to read the payment's reference.
            If conJalleria.State <> ConnectionState.Open Then conJalleria.Open()
            ' Keyed by the original payment's secuencia, not by seudo, so the payment's own row is
            ' updated.
            EjecutaJalleria(cmdJalleria, StrInsertJalleria, Mid(mensajeJalleria, 101, Len(mensajeJalleria) - 100), secuencia)

            If tipo_pago = TipoPagoJalleria.Prepago Then
                Call IngresaLog("[SEND_REVS   ] [" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "] [" & agencia & "] [" & cajero & "] [" & telefono & "] [" & valorTrn & "] [" & seudo & "] [" & mensajeJalleria & "]")
            End If

            ' The reply is read back under the same trimmed-or-not seudo value used here as the
            ' key.
            StrReplyRvsJalleria = MQSeries.PutMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "JALLERIA", Trim(seudo), mensajeJalleria)
            If StrReplyRvsJalleria = "1" Then
                longitud = 0

                Dim j As Integer = 0
                StrReplyRvsJalleria = "-1"
                ' This is the same polling rule as for payments: stop at the first reply that is
                ' not "-1" and does not start with ERROR, or after the configured number of
                ' attempts.
                While j < CDbl(ConfigurationSettings.AppSettings.Get("NoIntentosJALLERIA")) And (StrReplyRvsJalleria = "-1" Or Mid(StrReplyRvsJalleria, 1, 5) = "ERROR")
                    System.Threading.Thread.Sleep(CDbl(ConfigurationSettings.AppSettings.Get("TiempoEsperaJALLERIA")) * 1000)
                    StrReplyRvsJalleria = MQSeries.GetMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "JALLERIA", seudo, longitud)
                    j = j + 1
                End While
                Dim t As Threading.Thread = Nothing
                ' The header is dropped, the body trimmed and cut to 58 characters. The prepaid
                ' code is then read at 55–58 and the postpaid code at 31–34.
                If Len(StrReplyRvsJalleria) > 100 Then
                    StrReplyRvsJalleria = Mid(Trim(Mid(StrReplyRvsJalleria, 101, Len(StrReplyRvsJalleria) - 100)), 1, 58)
                End If

                If tipo_pago = TipoPagoJalleria.Prepago Then
                    Call IngresaLog("[RECV_REVS   ] [" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "] [" & agencia & "] [" & cajero & "] [" & telefono & "] [" & valorTrn & "] [" & seudo & "] [" & StrReplyRvsJalleria & "]")
                End If


                If tipo_pago = TipoPagoJalleria.Prepago Then
                    If Mid(StrReplyRvsJalleria, 1, 5) <> "ERROR" Then
                        ' A prepaid "0000" sets estado -10 and stores the first 10 reply
                        ' characters plus the code. The reply "REVERSA APLICADA CON EXITO" goes
                        ' back with code 1 and "N".
                        If Mid(StrReplyRvsJalleria, 55, 4) = "0000" Then

                            StrInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET estado = -10,fecha_respuesta_reversa = GETDATE()" _
                             & ",mensaje_respuesta_reversa = @mensaje" _
                             & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "

                            Call IngresaLog("[REVS_OK     ] [" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "] [" & agencia & "] [" & cajero & "] [" & telefono & "] [" & valorTrn & "] [" & seudo & "] [" & StrInsertJalleria & "]")

                            EjecutaJalleria(cmdJalleria, StrInsertJalleria, Mid(StrReplyRvsJalleria, 1, 10) & Mid(StrReplyRvsJalleria, 55, 4), secuencia)

                            addJTellerNodes(JTellerDoc, 1, "REVERSA APLICADA CON EXITO", "N", "0")
                        Else
                            ' A refused prepaid reversal puts estado back to 10 and reports 0 with
                            ' "S", since the payment remains in force. A leftover "-1" also lands
                            ' here, because its characters at 55–58 are empty.
                            StrInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET estado = 10,fecha_respuesta_reversa = GETDATE()" _
                                & ",mensaje_respuesta_reversa = @mensaje" _
                                & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "

                            Call IngresaLog("[REVS_ERROR  ] [" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "] [" & agencia & "] [" & cajero & "] [" & telefono & "] [" & valorTrn & "] [" & seudo & "] [" & StrInsertJalleria & "]")

                            EjecutaJalleria(cmdJalleria, StrInsertJalleria, Mid(StrReplyRvsJalleria, 1, 10) & Mid(StrReplyRvsJalleria, 55, 4), secuencia)

                            addJTellerNodes(JTellerDoc, 0, "", "S", "0")

                        End If
                    Else

                        ' A prepaid reversal that gets only ERROR replies stores the whole reply
                        ' text, sets estado 10 and reports 0 with "S".
                        Call IngresaLog("[TIMEOUT_REVS] [" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "] [" & agencia & "] [" & cajero & "] [" & telefono & "] [" & valorTrn & "] [" & seudo & "] [" & StrReplyRvsJalleria & "]")

                        StrInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET estado = 10,fecha_respuesta_reversa = GETDATE()" _
                                    & ",mensaje_respuesta_reversa = @mensaje" _
                                    & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "
                        EjecutaJalleria(cmdJalleria, StrInsertJalleria, StrReplyRvsJalleria.Substring(0), secuencia)
                        addJTellerNodes(JTellerDoc, 0, "", "S", "0")

                    End If
                ElseIf tipo_pago = TipoPagoJalleria.Postpago Or tipo_pago = TipoPagoJalleria.Residencial Then
                    ' For postpaid and residential, "0000" sets estado -10 and reports "S"; any
                    ' other code sets estado 0 and reports a rejection. An ERROR reply is treated
                    ' like "0000".
                    If Mid(StrReplyRvsJalleria, 1, 5) <> "ERROR" Then
                        If Mid(StrReplyRvsJalleria, 31, 4) = "0000" Then

                            StrInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET estado = -10,fecha_respuesta_reversa = GETDATE()" _
                                & ",mensaje_respuesta_reversa = @mensaje" _
                                & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "
                            EjecutaJalleria(cmdJalleria, StrInsertJalleria, Mid(StrReplyRvsJalleria, 1, 10), secuencia)

                            addJTellerNodes(JTellerDoc, 0, "", "S", "0")

                        Else
                            StrInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET estado = 0,fecha_respuesta_reversa = GETDATE()" _
                                & ",mensaje_respuesta_reversa = @mensaje" _
                                & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "
                            EjecutaJalleria(cmdJalleria, StrInsertJalleria, Mid(StrReplyRvsJalleria, 1, 10), secuencia)

                            addJTellerNodes(JTellerDoc, 1, "REVERSION NO ACEPTADA EN JALLERIA", "N", "0")

                        End If
                    Else

                        StrInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET estado = -10,fecha_respuesta_reversa = GETDATE()" _
                                    & ",mensaje_respuesta_reversa = @mensaje" _
                                    & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "
                        EjecutaJalleria(cmdJalleria, StrInsertJalleria, StrReplyRvsJalleria.Substring(0), secuencia)
                        addJTellerNodes(JTellerDoc, 0, "", "S", "0")

                    End If
                End If

            Else

                ' If the put fails, estado is set to 0 and the first 10 characters of PutMessage's
                ' return value are stored as the reversal response.
                StrInsertJalleria = "UPDATE cob_remesas..bv_pagos_jalleria SET estado = 0,fecha_respuesta_reversa = GETDATE()" _
                        & ",mensaje_respuesta_reversa = @mensaje" _
                        & " where secuencial = @secuencial and fecha_pago >= convert(varchar(101),getdate(),101) "
                EjecutaJalleria(cmdJalleria, StrInsertJalleria, StrReplyRvsJalleria.Substring(0, 10), secuencia)
                addJTellerNodes(JTellerDoc, 1, "ERROR EN ENVIO DE REVERSION A JALLERIA", "N", "0")

            End If

            ReversionJalleria = JTellerDoc.OuterXml


        Catch ex As Exception

            ' Only the exception message is logged here. Unlike the other two methods, this Catch
            ' leaves SECUENCIA untouched.
            If tipo_pago = TipoPagoJalleria.Prepago Then
                Call IngresaLog("[ERROR_REVS  ] [" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "] [" & agencia & "] [" & cajero & "] [" & telefono & "] [" & valorTrn & "] [" & seudo & "] [" & ex.Message & "]")
            End If
            addJTellerNodes(JTellerDoc, "1", ex.Message, "N", "0")
            ReversionJalleria = JTellerDoc.OuterXml
        Finally
            conJalleria.Close()
            cmdJalleria.Dispose()
        End Try




    End Function

    ''' <summary>
    ''' Validates the phone number and asks for a balance. Prepaid numbers are checked against a
    ''' range table on the Sybase connection. Postpaid and residential numbers are looked up in a
    ''' phone-type table on a SQL Server connection, and the looked-up type must match the requested
    ''' payment type. A balance reply for postpaid or residential is turned into readable text and
    ''' written into the invoice, balance and, for agency 9999, invoice-date elements. A prepaid
    ''' request only confirms that the queue answered, and it is also recorded in a log table
    ''' through logConsultaClaro before and after the exchange.
    ''' </summary>
    <WebMethod()> Public Shared Function ConsultaJalleria(ByVal jTellerXml As String, ByVal tipo_pago As String) As String

        Dim agencia As String, cajero As String
        ' Obtiene secuencial nuevo
        Dim MQSeries As New MQ.MQSERIES
        Dim seudo As String
        Dim longitud As Long
        Dim nodoTeller As Xml.XmlNode
        Dim resultadoTeller As String
        Dim comando As Object
        Dim telefono As String, mensajeJalleria As String
        Dim StrReturnSaldoJalleria As String
        Dim jTellerDoc As New XmlDocument
        Dim fechaString As String = FechaANSI(Now(), False)


        'Conexión con Jalleria
        Dim conJalleria As New Sybase.Data.AseClient.AseConnection(ConfigurationSettings.AppSettings.Get("ConexionJalleria"))

        'Conexion con base bv_telefonos_jalleria
        Dim conSQLJalleria As New SqlClient.SqlConnection(ConfigurationSettings.AppSettings.Get("ConexionJalleriaSQL"))


        Dim cmdJalleria As New Sybase.Data.AseClient.AseCommand


        'Variables para el envio de mails
        Dim DestinatarioNombre As String = ConfigurationSettings.AppSettings.Get("NombreDestinatario")
        Dim DestinatarioEmail As String = ConfigurationSettings.AppSettings.Get("EmailDestinatario")
        Dim DestinatarioCCNombre As String = ConfigurationSettings.AppSettings.Get("NombreCC")
        Dim DestinatarioCCemail As String = ConfigurationSettings.AppSettings.Get("EmailCC")
        Dim PermiteRecargasClaroPrepago As Boolean = True
        Dim usuarioclaro As String = ""
        Dim cuentaclaro As String = ""
        Dim direcionIPclaro As String = ""
        Dim mensajeclaro As String = ""
        Dim intConsulta As Integer

        jTellerDoc.LoadXml(jTellerXml)
        cmdJalleria.Connection = conJalleria

        nodoTeller = jTellerDoc.ChildNodes.Item(1)

        Try

            ' This connection is opened before the sequence is drawn. The Finally block closes it
            ' on every return, including the early rejections.
            conJalleria.Open()

            telefono = Trim(nodoTeller.Item("QN08-NO.-DE-TELEFONO").InnerXml)

            agencia = jTellerDoc.ChildNodes(1).Attributes("agencia").InnerText
            cajero = Mid(jTellerDoc.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)

            ' seudo is the queue key for this request only; no payments row is written for a
            ' balance request.
            seudo = CStr(MQSeries.ObtenerSecuencial(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "JALLERIA"))

            ' The invoice element starts blank and is filled only after a successful postpaid or
            ' residential balance.
            jTellerDoc.ChildNodes.Item(1).Item("QN10-FACTURA").InnerXml = " "

            ' User and IP are read only for online prepaid requests, where the validation
            ' procedure and the notification mail need them.
            If (agencia = "9999" Or agencia = "259") And tipo_pago = TipoPagoJalleria.Prepago Then
                usuarioclaro = Trim(nodoTeller.Item("Usuario").InnerXml)
                direcionIPclaro = Trim(nodoTeller.Item("RemoteIP").InnerXml)
            End If

            If tipo_pago = TipoPagoJalleria.Prepago Then
                ' This is the same validation as in PagoJalleria, except that the account is fixed
                ' at "999999", no amount is sent and the message output is wider.
                If (agencia = "9999" Or agencia = "259") Then
                    If conJalleria.State = ConnectionState.Closed Then
                        conJalleria.Open()
                    End If

                    Dim SpRecargasClaro As New Sybase.Data.AseClient.AseCommand("psp_valida_recargas_claro", conJalleria)
                    SpRecargasClaro.CommandType = CommandType.StoredProcedure

                    Dim ParMensajeAplicar As New Sybase.Data.AseClient.AseParameter("@o_retorno", Sybase.Data.AseClient.AseDbType.Integer)
                    ParMensajeAplicar.Direction = ParameterDirection.Output

                    Dim RetornoSpClaro As New Sybase.Data.AseClient.AseParameter("@o_mensaje", Sybase.Data.AseClient.AseDbType.VarChar, 500)
                    RetornoSpClaro.Direction = ParameterDirection.Output

                    SpRecargasClaro.Parameters.Clear()

                    SpRecargasClaro.Parameters.Add("@i_modo", 2) 'se pasa el numero de la accion que se va realizar
                    SpRecargasClaro.Parameters.Add("@i_telefono", telefono)
                    SpRecargasClaro.Parameters.Add("@i_cuenta", "999999")
                    SpRecargasClaro.Parameters.Add("@i_login", usuarioclaro) 'Nombre Usuario


                    SpRecargasClaro.Parameters.Add(ParMensajeAplicar)
                    SpRecargasClaro.Parameters.Add(RetornoSpClaro)

                    SpRecargasClaro.ExecuteNonQuery()

                    ' A non-zero return mails the details and reports the procedure's message with
                    ' code 1 before anything is queued.
                    If ParMensajeAplicar.Value <> 0 Then
                        mensajeclaro &= "Dirección IP----------->: " & direcionIPclaro & vbCrLf
                        mensajeclaro &= "Teléfono consulta--->: " & telefono & vbCrLf
                        mensajeclaro &= "Usuario---------------->: " & usuarioclaro & vbCrLf
                        mensajeclaro &= "Fecha------------------>: " & CStr(Date.Now) & vbCrLf
                        mensajeclaro &= "Mensaje Validación->: " & RetornoSpClaro.Value
                        SendMailDrameRix(DestinatarioNombre, DestinatarioEmail, DestinatarioCCNombre, DestinatarioCCemail, "Notificación Regargas CLARO", mensajeclaro)

                        addJTellerNodes(jTellerDoc, 1, RetornoSpClaro.Value, "N", "0")
                        conJalleria.Close()
                        SpRecargasClaro.Dispose()

                        ConsultaJalleria = jTellerDoc.OuterXml
                        Exit Function
                    End If
                End If
                ' The prepaid request body carries ten zeros in place of the phone, the fixed
                ' "010007" and the timestamp, for 30 characters; the number itself is not sent.
                mensajeJalleria = relleno(100, " ") & relleno(10, "0") _
                   & "010007" & FechaFormateada(Now(), True)
            ElseIf tipo_pago = TipoPagoJalleria.Postpago Or tipo_pago = TipoPagoJalleria.Residencial Then
                ' The postpaid and residential request body holds phone (10), the fixed "060007"
                ' and the timestamp, also 30 characters.
                mensajeJalleria = relleno(100, " ") & relleno(10 - Len(Trim(telefono)), "0") & Trim(telefono) _
                   & "060007" & FechaFormateada(Now(), True)
            Else
                ' Any numeric type other than the three enum values ends here. A non-numeric type
                ' has already raised into the Catch at the first comparison.
                addJTellerNodes(jTellerDoc, 1, "DEBE INGRESAR TIPO DE PAGO", "N", "0")
                ConsultaJalleria = jTellerDoc.OuterXml
                Exit Function
            End If

            ' The phone is left-padded to 8 characters ("1234567" becomes "01234567") and tested
            ' against the start and end of each range. count(1) returns one row even when nothing
            ' matches, so the zero test below does the actual rejecting.
            If tipo_pago = TipoPagoJalleria.Prepago Then
                resultadoTeller = "select count(1) from bv_rangos_claro_prepago where @telefono between numero_inicio and numero_fin"
                comando = New Sybase.Data.AseClient.AseCommand(resultadoTeller, conJalleria)
                comando.Parameters.Add("@telefono", telefono.PadLeft(8, "0"))

                Dim readerPrepago As Sybase.Data.AseClient.AseDataReader
                readerPrepago = comando.ExecuteReader()
                If Not readerPrepago.HasRows Then
                    readerPrepago.Close()
                    addJTellerNodes(jTellerDoc, 1, "NUMERO NO VALIDO EN CLARO PREPAGO", "N", "0")
                    ConsultaJalleria = jTellerDoc.OuterXml
                    Exit Function
                End If

                readerPrepago.Read()

                If CInt(Trim(readerPrepago.Item(0))) = 0 Then
                    addJTellerNodes(jTellerDoc, 1, "NUMERO NO VALIDO EN CLARO PREPAGO", "N", "0")
                    ConsultaJalleria = jTellerDoc.OuterXml
                    Exit Function
                End If

                readerPrepago.Close()

            Else

                ' The SQL Server connection is opened only for these two types and is closed in
                ' the Finally block.
                conSQLJalleria.Open()
                Dim comandoSQLJalleria As SqlClient.SqlCommand
                Dim readerSQLJalleria As SqlClient.SqlDataReader
                comandoSQLJalleria = New SqlClient.SqlCommand("select tipo_telefono from cob_bvirtual..bv_telefonos_jalleria where telefono = @telefono", conSQLJalleria)
                comandoSQLJalleria.Parameters.Add(New SqlClient.SqlParameter("@telefono", telefono.PadLeft(8, "0")))
                readerSQLJalleria = comandoSQLJalleria.ExecuteReader()

                ' A number with no row in the phone-type table is refused as not active.
                If Not readerSQLJalleria.HasRows Then
                    readerSQLJalleria.Close()
                    addJTellerNodes(jTellerDoc, 1, "NUMERO NO VALIDO EN LÍNEAS ACTIVAS", "N", "0")
                    ConsultaJalleria = jTellerDoc.OuterXml
                    Exit Function
                End If

                readerSQLJalleria.Read()

                ' Type 0 is refused for Postpago and type 1 for Residencial. Any other stored
                ' value passes both tests.
                If CInt(Trim(readerSQLJalleria.Item(0))) = 0 And tipo_pago = TipoPagoJalleria.Postpago Then
                    addJTellerNodes(jTellerDoc, 1, "TIPO DE PAGO INCORRECTO: NUMERO NO CORRESPONDE A CLARO POSTPAGO ES LÍNEA DE JALLERIA", "N", "0")
                    ConsultaJalleria = jTellerDoc.OuterXml
                    Exit Function
                End If

                If CInt(Trim(readerSQLJalleria.Item(0))) = 1 And tipo_pago = TipoPagoJalleria.Residencial Then
                    addJTellerNodes(jTellerDoc, 1, "TIPO DE PAGO INCORRECTO: NUMERO DE TELEFONO CORRESPONDE LINEA CLARO POSTPAGO", "N", "0")
                    ConsultaJalleria = jTellerDoc.OuterXml
                    Exit Function
                End If

                readerSQLJalleria.Close()

            End If

            ' The request body is logged first and the returned id kept, so the reply can later be
            ' written into the same log row.
            If tipo_pago = TipoPagoJalleria.Prepago Then
                ' Se agrega bitacorizacion
                intConsulta = CInt(logConsultaClaro(1, Mid(mensajeJalleria, 101, Len(mensajeJalleria) - 100), CInt(agencia), CInt(cajero), telefono))
            End If


            ' The put status "1" means the request was queued; anything else reports "ERROR EN
            ' ENVIO DE CONSULTA A JALLERIA".
            StrReturnSaldoJalleria = MQSeries.PutMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "JALLERIA", Trim(seudo), mensajeJalleria)

            If StrReturnSaldoJalleria = "1" Then
                longitud = 0
                Dim i As Integer = 0
                StrReturnSaldoJalleria = "-1"
                ' This is the same polling rule as for payments, except that each read is cut to
                ' the first longitud characters, using longitud as it stands after GetMessage
                ' returns.
                While i < CDbl(ConfigurationSettings.AppSettings.Get("NoIntentosJALLERIA")) And (StrReturnSaldoJalleria = "-1" Or Mid(StrReturnSaldoJalleria, 1, 5) = "ERROR")
                    System.Threading.Thread.Sleep(CDbl(ConfigurationSettings.AppSettings.Get("TiempoEsperaJALLERIA")) * 1000)
                    ' Modificacion 22/10/08
                    StrReturnSaldoJalleria = Mid(MQSeries.GetMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "JALLERIA", seudo, longitud), 1, longitud)
                    i = i + 1
                End While
                Dim t As Threading.Thread = Nothing
                ' Only the header is removed here. Without trimming, field positions below count
                ' from the first body character.
                If Len(StrReturnSaldoJalleria) > 100 Then
                    StrReturnSaldoJalleria = Mid(StrReturnSaldoJalleria, 101, Len(StrReturnSaldoJalleria) - 100)
                End If

                If tipo_pago = TipoPagoJalleria.Prepago Then
                    ' Updates the log row created before sending, matched by intConsulta.
                    Call logConsultaClaro(2, StrReturnSaldoJalleria, CInt(agencia), CInt(cajero), telefono, intConsulta)
                End If

                If tipo_pago = TipoPagoJalleria.Prepago Then
                    ' Prepaid checks only for the ERROR prefix. Any other text, including the "-1"
                    ' left when nothing arrives, is reported as "OK" with 0 and "S".
                    If Mid(StrReturnSaldoJalleria, 1, 5) <> "ERROR" Then

                        Dim strSerialSaldo As String = ""
                        strSerialSaldo = "OK"
                        addJTellerNodes(jTellerDoc, 0, "", "S", strSerialSaldo)

                    Else
                        addJTellerNodes(jTellerDoc, 1, "EN ESTOS MOMENTOS NO SE PUEDE REALIZAR LA RECARGA", "N", "0")
                    End If
                ElseIf tipo_pago = TipoPagoJalleria.Postpago Or tipo_pago = TipoPagoJalleria.Residencial Then

                    If Mid(StrReturnSaldoJalleria, 1, 5) <> "ERROR" Then
                        ' The body layout is: phone at 1–10, balance integer part at 17–27,
                        ' decimals at 28–29, year at 30–33, month at 34–35, day at 36–37, invoice
                        ' at 38–47, client name at 48–77, and the result code at 78–81.
                        If Mid(StrReturnSaldoJalleria, 78, 4) = "0000" Then
                            Dim strSerialSaldo As String = ""

                            ' The result is multi-line text joined with vbCrLf. The phone goes
                            ' through quita_ceros to drop its zero padding.
                            strSerialSaldo = "Telefono: " & quita_ceros(Mid(StrReturnSaldoJalleria, 1, 10)) & vbCrLf
                            strSerialSaldo = strSerialSaldo & "Cliente: " & Trim(Mid(StrReturnSaldoJalleria, 48, 30)) & vbCrLf
                            strSerialSaldo = strSerialSaldo & "No Factura: " & Trim(Mid(StrReturnSaldoJalleria, 38, 10)) & vbCrLf
                            ' The integer part and decimals are joined with a dot and then
                            ' stripped, so "00000012345" and "67" become "12345.67".
                            strSerialSaldo = strSerialSaldo & "Saldo: " & quita_ceros(Mid(StrReturnSaldoJalleria, 17, 11) & "." & Mid(StrReturnSaldoJalleria, 28, 2)) & vbCrLf
                            ' The year, month and day fields are rearranged into day/month/year
                            ' text.
                            strSerialSaldo = strSerialSaldo & "Fecha Factura: " & Mid(StrReturnSaldoJalleria, 36, 2) & "/" & Mid(StrReturnSaldoJalleria, 34, 2) & "/" & Mid(StrReturnSaldoJalleria, 30, 4)

                            ' After this, the invoice number is written into QN10-FACTURA through
                            ' CInt, which drops leading zeros ("0000012345" becomes "12345") and
                            ' limits it to the Integer range.
                            addJTellerNodes(jTellerDoc, 0, "", "S", strSerialSaldo)

                            ' se agrega al servidor del host que se invoca el numero de factura
                            jTellerDoc.ChildNodes.Item(1).Item("QN10-FACTURA").InnerXml = CStr(CInt(Trim(Mid(StrReturnSaldoJalleria, 38, 10))))
                            ' Oficina 9999 para que requiera fecha
                            If agencia = "9999" Then
                                ' Only agency 9999 gets the invoice date as its own element.
                                jTellerDoc.ChildNodes.Item(1)("FECHA-FACTURA").InnerXml = Mid(StrReturnSaldoJalleria, 36, 2) & "/" & Mid(StrReturnSaldoJalleria, 34, 2) & "/" & Mid(StrReturnSaldoJalleria, 30, 4)
                            End If
                            ' se manda mayor presicion del saldo en el nodo saldo mayor presicion
                            nodoTeller.Item("SALDO").InnerXml = quita_ceros(Mid(StrReturnSaldoJalleria, 17, 11) & "." & Mid(StrReturnSaldoJalleria, 28, 2))
                        Else
                            ' A reply without "0000" still returns code 0, but with "N", and puts
                            ' the same notice in both text slots; the ERROR case below does the
                            ' same.
                            addJTellerNodes(jTellerDoc, 0, "SALDO NO DISPONIBLE ACTUALMENTE", "N", "SALDO NO DISPONIBLE ACTUALMENTE")
                        End If

                    Else
                        addJTellerNodes(jTellerDoc, 0, "SALDO NO DISPONIBLE ACTUALMENTE", "N", "SALDO NO DISPONIBLE ACTUALMENTE")
                    End If
                End If
            Else
                addJTellerNodes(jTellerDoc, 1, "ERROR EN ENVIO DE CONSULTA A JALLERIA", "N", "0")
            End If

            ConsultaJalleria = jTellerDoc.OuterXml
        Catch ex As Exception
            ' As in PagoJalleria, SECUENCIA is blanked and the exception text returned with code
            ' "1".
            nodoTeller.Item("SECUENCIA").InnerXml = " "
            addJTellerNodes(jTellerDoc, "1", ex.Message, "N", "0")
            ConsultaJalleria = jTellerDoc.OuterXml
        Finally
            ' Both connections are closed on every exit, and the SQL Server one is also disposed.
            conJalleria.Close()
            cmdJalleria.Dispose()
            If conSQLJalleria.State = ConnectionState.Open Then conSQLJalleria.Close()
            conSQLJalleria.Dispose()
            conSQLJalleria = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Keeps only the digits, counts how many come after the first dot, and adds zeros until there
    ''' are two, giving the amount in hundredths without a separator. "12.5" gives "1250", "12"
    ''' gives "1200", and "1,250.5" gives "125050". With three decimals, as in "12.345", nothing is
    ''' added and "12345" comes back.
    ''' </summary>
    Private Shared Function CantidadSinDecimales(ByVal cantidad As String) As String
        ' funcion que convierte una cantidad en separada de punto sin decimales
        ' <para @params>: <parametro de entrada> --> cantidad
        '                 <parametro de salida> --> cantidad
        ' <retorna> cantidad sin punto, con dos decimales
        ' fecha escritura   26/01/2004

        Dim num As String
        Dim numdecimal As Integer
        Dim i As Integer
        Dim ban As Boolean

        numdecimal = 0
        ban = False
        num = ""

        ' Commas, spaces and signs are dropped. Any dot only switches on the decimal count and is
        ' never copied.
        For i = 1 To Len(cantidad)   'verifica que no ingrese un valor con punto
            If IsNumeric(Mid(cantidad, i, 1)) Then
                num = num & Mid(cantidad, i, 1)
                If ban Then
                    numdecimal = numdecimal + 1
                End If
            ElseIf Mid(cantidad, i, 1) = "." Then
                ban = True
            End If
        Next

        ' relleno returns "" for a count of zero or less, so surplus decimals are kept as they
        ' are.
        num = num & relleno(2 - numdecimal, "0")
        CantidadSinDecimales = num

    End Function

    ''' <summary>
    ''' Runs CantidadSinDecimales and puts a dot before the last two digits: "7" gives "700" and
    ''' then "7.00", and "12.5" gives "12.50".
    ''' </summary>
    Private Shared Function CantidadConDecimales(ByVal cantidad As String) As String
        ' funcion que convierte una cantidad en separada de punto con dos decimales
        ' <para @params>: <parametro de entrada> --> cantidad
        '                 <parametro de salida> --> cantidad
        ' <retorna> cantidad en punto y dos decimales
        ' fecha escritura   26/01/2004

        CantidadConDecimales = CantidadSinDecimales(cantidad)
        CantidadConDecimales = Mid(CantidadConDecimales, 1, Len(CantidadConDecimales) - 2) & "." & Mid(CantidadConDecimales, Len(CantidadConDecimales) - 1, Len(CantidadConDecimales))


        ' <retorna> cantidad en punto y dos decimales

    End Function

    ''' <summary>
    ''' Returns hilera repeated no_veces times, and "" for zero or a negative count. Callers pass
    ''' "width minus length" to left-pad a field, so a value already wider than its width gets no
    ''' padding and is written whole. k is declared as Object, so the loop counter is late bound.
    ''' </summary>
    Private Shared Function relleno(ByVal no_veces As Integer, ByVal hilera As String) As String
        ' FUNCION relleno   ESCRIBE UNA HILERA "hilera"  NO_VECES  
        ' <para @params>: <parametro de entrada> --> no_veces, hilera
        '                 <parametro de salida> --> relleno
        ' <retorna> relleno
        ' fecha escritura   26/01/2004

        Dim aux As String, k As Object

        aux = ""
        For k = 1 To no_veces
            aux = aux & hilera
        Next
        relleno = aux

        ' <retorna> relleno

    End Function

    Private Shared Sub EjecutaJalleria(ByVal cmd As Sybase.Data.AseClient.AseCommand, ByVal sentencia As String, ByVal mensaje As String, ByVal secuencia As String)
        ' ejecuta una sentencia sobre bv_pagos_jalleria con el mensaje y el secuencial como parametros
        cmd.Parameters.Clear()
        cmd.CommandText = sentencia
        cmd.Parameters.Add("@mensaje", mensaje)
        cmd.Parameters.Add("@secuencial", CDec(secuencia))
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Appends message as one line to the given file, creating the file if it does not exist; the
    ''' function returns no value.
    ''' </summary>
    Private Shared Function log(ByVal textfile As String, ByVal message As String)

        Dim w As IO.StreamWriter = New System.IO.StreamWriter(textfile, True)

        w.WriteLine(message)
        w.Close()

    End Function



    ''' <summary>
    ''' For intTipo 1, inserts a log row and then returns the id of the latest row for that phone
    ''' today, ordered by hora_consulta, or Nothing if none is found, which CInt turns into 0 for
    ''' the caller. For intTipo 2, writes the trimmed reply into the row with id ID and returns ID
    ''' as text. Each call opens its own SQL Server connection.
    ''' </summary>
    Private Shared Function logConsultaClaro(ByVal intTipo As Integer, ByVal strMensaje As String, ByVal intAgencia As Integer, ByVal intCajero As Integer, ByVal strTelefono As String, Optional ByVal ID As Integer = 0) As String

        Dim strDate As String

        Dim strSqlConnection As New SqlClient.SqlConnection(ConfigurationSettings.AppSettings.Get("sqlServerCLARO"))
        Dim strExecute As String
        Dim cmd As New SqlClient.SqlCommand
        Dim comando As Object
        Dim reader As SqlClient.SqlDataReader

        Select Case intTipo
            Case 1 ' se esta consultando un serial
                ' The insert has no column list, so these values must follow the table's column
                ' order. Agency and cashier are Integers spliced in as digits, while the message
                ' and phone are bound.
                strExecute = "insert into bv_bitacora_claro values(convert(varchar(10),getdate(),101),getdate(),@mensaje," & CStr(intAgencia) & "," & CStr(intCajero) & ",@telefono,null,null,null)"
                cmd.Parameters.Add(New SqlClient.SqlParameter("@mensaje", strMensaje))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@telefono", strTelefono))
            Case 2 ' se esta actualizando la consulta
                ' ID defaults to 0 when a caller omits it.
                strExecute = "update bv_bitacora_claro set mensaje_respuesta = @mensaje, fecha_respuesta = convert(varchar(10),getdate(),101), hora_respuesta = getdate() where id = " & CStr(ID)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@mensaje", Trim(strMensaje)))
        End Select

        strSqlConnection.Open()

        cmd.Connection = strSqlConnection
        cmd.CommandText = strExecute
        cmd.ExecuteNonQuery()

        If intTipo = 1 Then

            strDate = CStr(CStr(Now.Year) & "/" & CStr(Now.Month) & "/" & CStr(Now.Day))
            strExecute = "select top 1 id from bv_bitacora_claro where convert(nvarchar,fecha_consulta,111)=convert(nvarchar,getdate(),111) and numero_telefono = @telefono order by hora_consulta desc"

            comando = New SqlClient.SqlCommand(strExecute, strSqlConnection)
            comando.Parameters.Add(New SqlClient.SqlParameter("@telefono", strTelefono))
            reader = comando.ExecuteReader()

            If Not reader.HasRows Then
                reader.Close()
            Else
                reader.Read()
                logConsultaClaro = Trim(reader.Item(0))
                strSqlConnection.Close()
                Return logConsultaClaro
            End If
        Else
            strSqlConnection.Close()
            Return CStr(ID)
        End If


        strSqlConnection.Close()

    End Function

    ''' <summary>
    ''' This lock is shared across every request in the process, so log lines from concurrent calls
    ''' are not interleaved.
    ''' </summary>
    Private Shared LogLock As New Object

    ''' <summary>
    ''' Appends one line to a daily file whose path is PathLogWS, a fixed prefix and the date in
    ''' yyyyMMdd. Errors while writing are swallowed. Opening the file happens before the Try, so an
    ''' error there propagates to the caller.
    ''' </summary>
    Private Shared Sub IngresaLog(ByVal texto As String)

        SyncLock LogLock
        Dim file As New IO.StreamWriter(ConfigurationSettings.AppSettings.Get("PathLogWS") & "claro_prepago" & Date.Now.ToString("yyyyMMdd") & ".txt", True)
        Try
            file.WriteLine(texto)
        Catch ex As Exception
        Finally
            file.Close()
            file = Nothing
        End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Builds a request XML with fixed header elements plus recipients, subject and message
    ''' inserted as raw text, sends it through e_mail.XMLIn and parses the reply. It returns
    ''' "code^text", e.g. "0^MENSAJE ENVIADO CON EXITO", or the reply's CodigoError and
    ''' MensajeError. On an exception it uses the reply's MensajeError if one was parsed, otherwise
    ''' the exception text. Both callers ignore the result, so a mail failure does not change the
    ''' payment or balance outcome.
    ''' </summary>
    Private Shared Function SendMailDrameRix(ByVal NombreDestinatarios As String, ByVal EmailDestinatario As String, ByVal NombreCC As String, ByVal EmailCC As String, ByVal Asunto As String, ByVal Mensaje As String) As String

        Dim resultado As String = ""
        Dim StrTransaccion As String = ""
        Dim StrRcv As String = ""
        Dim Doc As Xml.XmlDocument = Nothing
        Dim strLectura As IO.TextReader = Nothing : Dim CodError As Integer = 0
        Dim DescError As String = ""
        Dim e_mail As New TALLETRA_ESB.DrameRix


        Try

            StrTransaccion &= "<Transaccion Codigo='92004' TipoMensaje='IN'>"
            StrTransaccion &= "<Canal>DrameRix</Canal>"
            StrTransaccion &= "<Usuario>wsPagosEnLinea</Usuario>"
            StrTransaccion &= "<Filial>0</Filial>"
            StrTransaccion &= "<Rol>0</Rol>"
            StrTransaccion &= "<RemoteIP>127.0.0.1</RemoteIP>"
            StrTransaccion &= "<Agencia>259</Agencia>"
            StrTransaccion &= "<NombresDestinatarios>" & NombreDestinatarios & "</NombresDestinatarios>"
            StrTransaccion &= "<Emails>" & EmailDestinatario & "</Emails>"
            StrTransaccion &= "<NombresCc>" & NombreCC & "</NombresCc>"
            StrTransaccion &= "<EmailsCc>" & EmailCC & "</EmailsCc>"
            StrTransaccion &= "<Prioridad>3</Prioridad>"
            StrTransaccion &= "<Asunto>" & Asunto & "</Asunto>"
            StrTransaccion &= "<Mensaje>" & Mensaje & "</Mensaje>"
            StrTransaccion &= "</Transaccion>"

            ' The reply must be XML containing Transaccion/CodigoError; anything else raises and
            ' is handled by the Catch.
            StrRcv = e_mail.XMLIn(StrTransaccion)
            Doc = New System.Xml.XmlDocument
            Doc.LoadXml(StrRcv)

            CodError = CInt(Doc.SelectSingleNode("//Transaccion/CodigoError").InnerText)

            If CodError = 0 Then
                Mensaje = "MENSAJE ENVIADO CON EXITO"
                resultado &= String.Format("{0}^{1}", CodError, Mensaje)
            Else
                Mensaje = Doc.SelectSingleNode("//Transaccion/MensajeError").InnerText
                resultado &= String.Format("{0}^{1}", CodError, Mensaje)
            End If

        Catch exe As Exception
            ' CodError keeps 0 when the failure happens before the code is parsed, so the result
            ' then reads "0^" followed by the error text.
            If Doc Is Nothing OrElse Doc.SelectSingleNode("//Transaccion/MensajeError") Is Nothing Then
                Mensaje = exe.Message
            Else
                Mensaje = Doc.SelectSingleNode("//Transaccion/MensajeError").InnerText
            End If
            resultado &= String.Format("{0}^{1}", CodError, Mensaje)
        End Try

        Return resultado

    End Function

End Class
