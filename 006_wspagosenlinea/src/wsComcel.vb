' Runs teller payments, reversals and balance queries against a mobile carrier by sending
' fixed-width text messages through an MQSERIES object and recording each payment in
' cob_remesas..bv_pagos_comcel. Each public method loads the teller XML and reads fields from the
' document's second top-level node. It builds a prepaid or postpaid message with relleno,
' FechaFormateada and CantidadSinDecimales, puts the message under a sequence number, polls
' GetMessage with a configured retry count and wait, and reads the reply at fixed positions. The
' outcome is appended through jTellerCommon.addJTellerNodes, and the changed document is returned
' as OuterXml, including when an exception inside the Try is caught. PagoComcel hands its sequence
' back in SECUENCIA, which ReversionComcel reads to update the same table row; both methods move
' that row through the estado values they write.
Imports System.Configuration
Imports System.Globalization
Imports System.Xml
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports MQ
Imports System.Threading
Imports Sybase.Data.AseClient
'NECESITA AGREGAR REFERENCIA A Sybase.Data.AseClient
'NECESITA AGREGAR LIBRERIAS en bin: Interop.ClienteTrjOcci.dll, Interop.TELEFONICA.dll

Public Class wsComcel

    ''' <summary>
    ''' tipo_pago arrives as a string, and each method compares CDbl(tipo_pago) with these values.
    ''' 84 selects the prepaid layouts (reply code at positions 63-64) and 85 the postpaid ones
    ''' (reply code at 107-108); any other value follows neither branch.
    ''' </summary>
    Private Enum TipoPagoComcel
        Prepago = 84
        Postpago = 85
    End Enum

    ''' <summary>
    ''' Strips leading zeros, spaces and minus signs from a fixed-width number, restores one minus
    ''' sign, and folds a dot that has exactly three characters after it. For example "-0012.50"
    ''' becomes "-12.50", and "0001.234" becomes "1234".
    ''' </summary>
    Public Shared Function quita_ceros(ByVal hilera As String) As String

        Dim hilera_temporal As String
        hilera_temporal = ""

        ' Mid on an empty string returns "", so an all-zero input leaves the loop with an empty
        ' string. A minus sign anywhere in the leading run, such as in "0-05", is remembered once
        ' and put back at the end.
        Do While Mid(hilera, 1, 1) = "0" Or Mid(hilera, 1, 1) = " " Or Mid(hilera, 1, 1) = "-"
            If Mid(hilera, 1, 1) = "-" Then
                hilera = Mid(hilera, 2, Len(hilera))
                hilera_temporal = "-"
            Else
                hilera = Mid(hilera, 2, Len(hilera))
            End If
        Loop
        ' A value that started with zeros before the decimal point, such as "000.75", is reduced
        ' to ".75" and gets one zero back, giving "0.75".
        If Mid(hilera, 1, 1) = "." Then
            hilera = "0" & hilera
        End If
        ' The string must keep four or more characters here, because a start below 1 makes Mid
        ' throw. With "12.345" the dot sits at Len-3, so it is removed and the result is "12345";
        ' "12.34" has a digit there and is left as it is.
        If Mid(hilera, Len(hilera) - 3, 1) = "." Then
            hilera = Mid(hilera, 1, Len(hilera) - 4) + Mid(hilera, Len(hilera) - 2, 3)
        End If

        hilera = hilera_temporal & hilera
        Return hilera

    End Function

    ''' <summary>
    ''' Builds yyyyMMdd, plus HHmmss when hora is True, padding each one-digit part with a leading
    ''' zero (month 3 becomes "03"). The hour comes from Date.Hour, so it is on a 24-hour clock.
    ''' </summary>
    Private Shared Function FechaANSI(ByVal fecha As Date, ByVal hora As Boolean) As String
        Dim anio As Integer, mes As Integer, dia As Integer, hor As Integer, min As Integer, seg As Integer
        anio = fecha.Year
        mes = fecha.Month
        dia = fecha.Day
        hor = fecha.Hour
        min = fecha.Minute
        seg = fecha.Second
        Dim fecha_ansi As String
        fecha_ansi = CStr(anio)

        If mes < 10 Then
            fecha_ansi &= "0" & CStr(mes)
        Else
            fecha_ansi &= CStr(mes)
        End If

        If dia < 10 Then
            fecha_ansi &= "0" & CStr(dia)
        Else
            fecha_ansi &= CStr(dia)
        End If

        If hora Then
            If hor < 10 Then
                fecha_ansi &= "0" & CStr(hor)
            Else
                fecha_ansi &= CStr(hor)
            End If

            If min < 10 Then
                fecha_ansi &= "0" & CStr(min)
            Else
                fecha_ansi &= CStr(min)
            End If

            If seg < 10 Then
                fecha_ansi &= "0" & CStr(seg)
            Else
                fecha_ansi &= CStr(seg)
            End If
        End If

        FechaANSI = fecha_ansi
    End Function

    ''' <summary>
    ''' Builds MM/dd/yyyy (10 characters), plus HHmmss with no separator when hora is True, for 16
    ''' characters in all. The postpaid builders depend on this split and cut it with Mid(...,1,10)
    ''' for the date and Mid(...,11,6) for the time.
    ''' </summary>
    Private Shared Function FechaFormateada(ByVal fecha As Date, ByVal hora As Boolean) As String
        Dim anio As Integer, mes As Integer, dia As Integer, hor As Integer, min As Integer, seg As Integer
        anio = fecha.Year
        mes = fecha.Month
        dia = fecha.Day
        hor = fecha.Hour
        min = fecha.Minute
        seg = fecha.Second
        Dim fecha_formateada As String
        If mes < 10 Then
            fecha_formateada = "0" & CStr(mes) & "/"
        Else
            fecha_formateada = CStr(mes) & "/"
        End If

        If dia < 10 Then
            fecha_formateada &= "0" & CStr(dia) & "/"
        Else
            fecha_formateada &= CStr(dia) & "/"
        End If

        ' CStr of a four-digit year keeps the date part at exactly 10 characters, which the fixed
        ' positions 1-10 and 11-16 used by the callers rely on.
        fecha_formateada &= CStr(anio)

        If hora Then
            If hor < 10 Then
                fecha_formateada &= "0" & CStr(hor)
            Else
                fecha_formateada &= CStr(hor)
            End If

            If min < 10 Then
                fecha_formateada &= "0" & CStr(min)
            Else
                fecha_formateada &= CStr(min)
            End If

            If seg < 10 Then
                fecha_formateada &= "0" & CStr(seg)
            Else
                fecha_formateada &= CStr(seg)
            End If
        End If

        FechaFormateada = fecha_formateada
    End Function

    ''' <summary>
    ''' Sends one payment and reports the carrier's answer inside the returned teller XML. The flow
    ''' is: read the fields, insert the row at estado 20, put the message, poll for a reply, then
    ''' update the row to 10 when accepted or -2 when rejected, or send an automatic reversal when
    ''' no usable reply arrives.
    ''' </summary>
    Public Shared Function PagoComcel(ByVal jTellerXml As String, ByVal tipo_pago As String) As String
        Dim obj_comcel As New MQSERIES
        Dim message As String
        Dim Doc_XML As New XmlDocument()
        Dim fechaenvio As String = FechaANSI(Now, False)
        Dim sql As String
        ' The connection object is created here but opened only just before the INSERT, so a
        ' failure while reading fields never opens it.
        Dim conn_bdd As New AseConnection(ConfigurationSettings.AppSettings.Get("Conexioncomcel"))
        Dim cmd As New AseCommand()

        Dim tipopago As String

        Dim telefono As String
        Dim factura As String
        Dim efectivo As String
        Dim chequesPropios As String
        Dim chequesOtrosBancos As String
        Dim agencia As String
        Dim cajero As String
        Dim cliente As String
        Dim resultado As String
        Dim longitud_resultado_get As Long
        Dim total As String
        Dim total_2 As String
        Dim secuencial As String

        ' LoadXml runs before the Try, so malformed XML is raised to the caller instead of being
        ' turned into an error node.
        Doc_XML.LoadXml(jTellerXml)
        cmd.Connection = conn_bdd
        ' Index 1 is the second top-level node of the document. It must be the element that holds
        ' the named child fields and the agencia and cajero attributes read below.
        Dim Elem As XmlNode = Doc_XML.ChildNodes.Item(1)

        Try
            telefono = Trim(Elem("QN08-NO.-DE-TELEFONO").InnerXml)
            factura = Trim(Elem("QN10-FACTURA").InnerXml)
            ' Commas are removed so that Decimal.Parse with the invariant culture reads "1,234.50"
            ' as 1234.50.
            efectivo = Trim(Elem("EFECTIVO").InnerXml).Replace(",", "")
            chequesPropios = Trim(Elem("CHEQUE-PROPIO").InnerXml).Replace(",", "")
            chequesOtrosBancos = Trim(Elem("CHEQUES-O-BANCOS").InnerXml).Replace(",", "")
            cliente = Trim(Elem("NOMBRE").InnerXml)
            ' total_2 is the amount in cents for the message, so "1,234.50" becomes "123450".
            ' total keeps the decimal text for the database column.
            total_2 = CantidadSinDecimales(Trim(Elem("TOTAL").InnerXml)).Replace(",", "")
            total = Trim(Elem("TOTAL").InnerXml).Replace(",", "")
            agencia = Doc_XML.ChildNodes.Item(1).Attributes("agencia").InnerText
            ' Only the first four characters of the cajero attribute are kept, and CLng later
            ' converts them, so they must be numeric.
            cajero = Mid(Doc_XML.ChildNodes.Item(1).Attributes("cajero").InnerText, 1, 4)
            ' The sequence from obj_comcel is the row key, the queue key for PutMessage and
            ' GetMessage, and a field inside the message. All of those must stay in step for the
            ' reply to match the row.
            secuencial = CStr(obj_comcel.ObtenerSecuencial(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "COMCEL"))

            ' cliente was read before this line, so the inserted value stays empty while the
            ' returned document carries a single space.
            If Elem("NOMBRE").InnerXml = "" Then
                Elem("NOMBRE").InnerXml = " "
            End If

            If CDbl(tipo_pago) = TipoPagoComcel.Prepago Then
                ' Prepaid layout: "01PELMENIX" (9) + sequence (15) + date and time (16) + agency
                ' (4) + phone (10) + amount in cents (12) + 115 spaces = 181 characters. relleno
                ' returns nothing for a zero or negative count, so an over-long field is sent
                ' whole and shifts every field after it.
                message = "01PELMENIX" & relleno(15 - Len(secuencial), "0") & secuencial & FechaFormateada(Now, True) & relleno(4 - Len(agencia), "0") & agencia & relleno(10 - Len(Trim(telefono)), "0") & telefono & relleno(12 - Len(Trim(total_2)), "0") & Trim(total_2) & relleno(115, " ")
                tipopago = "1"
            ElseIf CDbl(tipo_pago) = TipoPagoComcel.Postpago Then
                ' Postpaid layout: phone 10, zeros 13, amount in cents 12, "am", zeros 24, date
                ' 10, operation letter, time 6, agency 8, sequence 15, "00PELMENIX" = 110
                ' characters. The letter sits between date and time; the other builders put R
                ' there for a reversal and C for a query.
                message = relleno(10 - Len(Trim(telefono)), "0") & Trim(telefono) & relleno(13, "0") & relleno(12 - Len(Trim(total_2)), "0") & Trim(total_2) & "am" & relleno(24, "0") & Mid(FechaFormateada(Now, True), 1, 10) & "P" & Mid(FechaFormateada(Now, True), 11, 6) & relleno(8 - Len(agencia), "0") & agencia & relleno(15 - Len(secuencial), "0") & secuencial & "00PELMENIX"
                tipopago = "2"
            End If


            ' The row is written at estado 20 with the outgoing message before anything is sent,
            ' so a trace exists even if the put or the poll fails. Only secuencial and tipopago
            ' are concatenated into the text; the other values are bound parameters. For a
            ' tipo_pago other than 84 or 85, tipopago stays Nothing, the value list gets an empty
            ' slot, and execution fails into the Catch.
            sql = "INSERT into cob_remesas..bv_pagos_comcel(" & _
                  "secuencial," & _
                  "telefono," & _
                  "no_factura," & _
                  "cliente," & _
                  "tipo_pago," & _
                  "agencia," & _
                  "cajero," & _
                  "fecha_pago," & _
                  "efectivo," & _
                  "cheques_banco," & _
                  "cheques_otros_bancos," & _
                  "total_operacion," & _
                  "estado," & _
                  "fecha_envio_pago," & _
                  "mensaje_envio_pago" & _
                  ") values(" & secuencial & "," & _
                  "@telefono," & _
                  "@factura," & _
                  "@cliente," & _
                  tipopago & "," & _
                  "@agencia," & _
                  "@cajero,getdate()," & _
                  "@efectivo," & _
                  "@cheques_banco," & _
                  "@cheques_otros_bancos," & _
                  "@total_operacion,20,getdate(),@mensaje_envio)"

            ' The Open sits after the message is built, so any conversion error in the fields
            ' above skips the database entirely.
            conn_bdd.Open()
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro(cmd, "@telefono", telefono)
            AgregarParametro(cmd, "@factura", factura)
            AgregarParametro(cmd, "@cliente", cliente)
            AgregarParametro(cmd, "@agencia", CLng(agencia))
            AgregarParametro(cmd, "@cajero", CLng(cajero))
            AgregarParametro(cmd, "@efectivo", Decimal.Parse(efectivo, CultureInfo.InvariantCulture))
            AgregarParametro(cmd, "@cheques_banco", Decimal.Parse(chequesPropios, CultureInfo.InvariantCulture))
            AgregarParametro(cmd, "@cheques_otros_bancos", Decimal.Parse(chequesOtrosBancos, CultureInfo.InvariantCulture))
            AgregarParametro(cmd, "@total_operacion", Decimal.Parse(total, CultureInfo.InvariantCulture))
            AgregarParametro(cmd, "@mensaje_envio", message)
            cmd.ExecuteNonQuery()

            ' Only the string "1" counts as an accepted put. Any other result goes to the final
            ' Else, and the row stays at estado 20.
            resultado = obj_comcel.PutMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "COMCEL", Trim(secuencial), message)

            If resultado = "1" Then

                Dim i As Integer = 0
                ' Seeding "-1" forces at least one read when NoIntentosCOMCEL is 1 or more. If it
                ' is 0, no read happens, resultado stays "-1", and the automatic reversal branch
                ' runs.
                resultado = "-1"
                Do While i < CDbl(ConfigurationSettings.AppSettings.Get("NoIntentosCOMCEL")) And (resultado = "-1" Or Mid(resultado, 1, 5) = "ERROR")
                    ' The wait comes before each read. With TiempoEsperaCOMCEL "2" and
                    ' NoIntentosCOMCEL "5", the method can block for up to 10 seconds of sleep.
                    ' The loop stops early once a reply is neither "-1" nor starts with ERROR.
                    Thread.Sleep(CDbl(ConfigurationSettings.AppSettings.Get("TiempoEsperaCOMCEL")) * 1000)
                    ' The reply is cut to longitud_resultado_get characters, so the fixed
                    ' positions read below count from the start of that cut text.
                    resultado = Mid(obj_comcel.GetMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "COMCEL", secuencial, longitud_resultado_get), 1, longitud_resultado_get)
                    i += 1
                Loop

                Dim elem_thread As Thread = Nothing

                ' Returning the sequence in SECUENCIA lets ReversionComcel find this row later.
                ' Each rejection path below blanks it again.
                Elem("SECUENCIA").InnerXml = Trim(secuencial)

                If CDbl(tipo_pago) = TipoPagoComcel.Prepago Then
                    If Mid(resultado, 1, 5) <> "ERROR" And resultado <> "-1" Then
                        ' A prepaid reply carries its result code at positions 63-64, and "00" is
                        ' the only accepted code. Codes 01 to 05 have their own message for the
                        ' teller.
                        If Mid(resultado, 63, 2) = "00" Then

                            sql = "UPDATE cob_remesas..bv_pagos_comcel SET estado = 10,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta where secuencial = " & secuencial
                            cmd.CommandText = sql
                            cmd.Parameters.Clear()
                            AgregarParametro(cmd, "@mensaje_respuesta", resultado)
                            cmd.ExecuteNonQuery()

                            jTellerCommon.addJTellerNodes(Doc_XML, CStr(0), "", "S", "0")
                        Else
                            sql = "UPDATE cob_remesas..bv_pagos_comcel SET estado = -2,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta where secuencial = " & secuencial
                            cmd.CommandText = sql
                            cmd.Parameters.Clear()
                            AgregarParametro(cmd, "@mensaje_respuesta", resultado)
                            cmd.ExecuteNonQuery()

                            Elem("SECUENCIA").InnerXml = " "
                            If Mid(resultado, 63, 2) = "01" Then
                                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "TELEFONO NO EXISTE O NO ES DE COMCEL", "N", "0")
                            ElseIf Mid(resultado, 63, 2) = "02" Then
                                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "CELULAR NO PREPAGO", "N", "0")
                            ElseIf Mid(resultado, 63, 2) = "03" Then
                                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "PAGO YA EFECTUADO EN EL MISMO DIA", "N", "0")
                            ElseIf Mid(resultado, 63, 2) = "04" Then
                                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "REVERSION NO CORRESPONDE A RECARGA", "N", "0")
                            ElseIf Mid(resultado, 63, 2) = "05" Then
                                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "CANTIDAD INVALIDA", "N", "0")
                            Else
                                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "PAGO NO ACEPTADO EN COMCEL", "N", "0")
                            End If
                        End If
                    Else

                        'Envia reversa automatica
                        message = "03PELMENIX" & relleno(15 - Len(secuencial), "0") & secuencial & FechaFormateada(Now, True) & relleno(4 - Len(agencia), "0") & agencia & relleno(10 - Len(Trim(telefono)), "0") & telefono & relleno(12 - Len(Trim(total_2)), "0") & Trim(total_2) & relleno(115, " ")
                        ' The first reply is kept in resultado_pago because the next line
                        ' overwrites resultado with the result of putting the reversal. That put
                        ' result is not checked, and no reply to the reversal is polled.
                        Dim resultado_pago As Object = resultado

                        resultado = obj_comcel.PutMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "COMCEL", Trim(secuencial), message)
                        ' A prepaid automatic reversal leaves the row at estado 3, storing both
                        ' the failed reply and the reversal message. The postpaid path writes -2
                        ' instead.
                        sql = "UPDATE cob_remesas..bv_pagos_comcel SET estado = 3,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta,fecha_envio_reversa = GETDATE(),mensaje_envio_reversa = @mensaje_reversa where secuencial = " & secuencial
                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        AgregarParametro(cmd, "@mensaje_respuesta", resultado_pago)
                        AgregarParametro(cmd, "@mensaje_reversa", message)
                        cmd.ExecuteNonQuery()

                        Elem("SECUENCIA").InnerXml = " "

                        jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "PAGO NO ACEPTADO EN COMCEL", "N", "0")
                    End If

                ElseIf CDbl(tipo_pago) = TipoPagoComcel.Postpago Then

                    If Mid(resultado, 1, 5) <> "ERROR" And resultado <> "-1" Then
                        ' A postpaid reply holds its result code at 107-108 and a six-character
                        ' authorization number at 109-114.
                        If Mid(resultado, 107, 2) = "00" Then

                            sql = "UPDATE cob_remesas..bv_pagos_comcel SET no_autorizacion = @no_autorizacion,estado = 10,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta where secuencial = " & secuencial
                            cmd.CommandText = sql
                            cmd.Parameters.Clear()
                            ' CLng on the authorization runs before ExecuteNonQuery. A non-numeric
                            ' value therefore throws, the row stays at estado 20, and the Catch
                            ' returns the exception text.
                            AgregarParametro(cmd, "@no_autorizacion", CLng(Mid(resultado, 109, 6)))
                            ' Single quotes are stripped from the stored reply only on this
                            ' success path. The other updates store the reply unchanged.
                            AgregarParametro(cmd, "@mensaje_respuesta", resultado.Replace("'", ""))
                            cmd.ExecuteNonQuery()

                            jTellerCommon.addJTellerNodes(Doc_XML, CStr(0), "", "S", "0")
                        Else
                            sql = "UPDATE cob_remesas..bv_pagos_comcel SET estado = -2,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta where secuencial = " & secuencial
                            cmd.CommandText = sql
                            cmd.Parameters.Clear()
                            AgregarParametro(cmd, "@mensaje_respuesta", resultado)
                            cmd.ExecuteNonQuery()

                            Elem("SECUENCIA").InnerXml = " "
                            ' On a postpaid rejection, the carrier's own text at positions 115-154
                            ' is passed on to the teller as the error message.
                            jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), Trim(Mid(resultado, 115, 40)), "N", "0")

                        End If
                    Else

                        'Envia reversa automatica
                        message = relleno(10 - Len(Trim(telefono)), "0") & Trim(telefono) & relleno(13, "0") & relleno(12 - Len(Trim(total_2)), "0") & Trim(total_2) & "am" & relleno(24, "0") & Mid(FechaFormateada(Now, True), 1, 10) & "R" & Mid(FechaFormateada(Now, True), 11, 6) & relleno(8 - Len(agencia), "0") & agencia & relleno(15 - Len(secuencial), "0") & secuencial & "00PELMENIX"
                        Dim resultado_pago As Object = resultado

                        resultado = obj_comcel.PutMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "COMCEL", Trim(secuencial), message)
                        sql = "UPDATE cob_remesas..bv_pagos_comcel SET estado = -2,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta,fecha_envio_reversa = GETDATE(),mensaje_envio_reversa = @mensaje_reversa where secuencial = " & secuencial
                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        AgregarParametro(cmd, "@mensaje_respuesta", resultado_pago)
                        AgregarParametro(cmd, "@mensaje_reversa", message)
                        cmd.ExecuteNonQuery()

                        Elem("SECUENCIA").InnerXml = " "
                        jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "PAGO NO ACEPTADO EN COMCEL", "N", "0")

                    End If


                End If
            Else

                ' No reply was requested, so the row inserted earlier keeps estado 20 and its sent
                ' message.
                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "ERROR EN ENVIO DE PAGO A COMCEL", "N", "0")

            End If

            ' The result is the input document plus whatever nodes and fields were changed above.
            PagoComcel = Doc_XML.OuterXml
        Catch ex As Exception
            ' Any exception blanks SECUENCIA. A later ReversionComcel on this document then fails
            ' at CLng of an empty sequence before it writes anything.
            Elem("SECUENCIA").InnerXml = " "
            jTellerCommon.addJTellerNodes(Doc_XML, "1", ex.Message, "N", "0")
            PagoComcel = Doc_XML.OuterXml
        Finally
            ' The Finally closes the connection and disposes the command on every exit from the
            ' Try, including the Catch.
            conn_bdd.Close()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reverses a payment that PagoComcel already recorded, located through the sequence the teller
    ''' returns in SECUENCIA. The row goes to estado -20 before sending, then to -10 when the
    ''' carrier accepts, or to 0 when the carrier rejects, returns ERROR, or the put fails.
    ''' </summary>
    Public Shared Function ReversionComcel(ByVal jTellerXml As String, ByVal tipo_pago As String) As String
        Dim obj_comcel As New MQSERIES
        Dim message As String
        Dim Doc_XML As New XmlDocument()
        Dim fechaenvio As String = FechaANSI(Now, False)
        Dim sql As String
        Dim conn_bdd As New AseConnection(ConfigurationSettings.AppSettings.Get("Conexioncomcel"))
        Dim cmd As New AseCommand()

        Dim telefono As String
        Dim factura As String
        Dim efectivo As String
        Dim chequesPropios As String
        Dim chequesOtrosBancos As String
        Dim agencia As String
        Dim cajero As String
        Dim cliente As String
        Dim resultado As String
        Dim longitud_resultado_get As Long
        Dim total As String
        Dim secuencial As String
        ' The reversal gets its own new sequence for the queue exchange, while secuencial keeps
        ' the payment's sequence for the message body and the WHERE clause.
        Dim secuencial_reversa As String

        Doc_XML.LoadXml(jTellerXml)
        cmd.Connection = conn_bdd
        Dim Elem As XmlNode = Doc_XML.ChildNodes.Item(1)

        Try
            telefono = Trim(Elem("QN08-NO.-DE-TELEFONO").InnerXml)
            factura = Trim(Elem("QN10-FACTURA").InnerXml)
            efectivo = Trim(Elem("EFECTIVO").InnerXml)
            chequesPropios = Trim(Elem("CHEQUE-PROPIO").InnerXml)
            chequesOtrosBancos = Trim(Elem("CHEQUES-O-BANCOS").InnerXml)
            cliente = Trim(Elem("NOMBRE").InnerXml)
            ' CantidadSinDecimales keeps only digits and the dot, so commas drop out here without
            ' the Replace used in PagoComcel.
            total = CantidadSinDecimales(Trim(Elem("TOTAL").InnerXml))
            agencia = Doc_XML.ChildNodes.Item(1).Attributes("agencia").InnerText
            cajero = Mid(Doc_XML.ChildNodes.Item(1).Attributes("cajero").InnerText, 1, 4)
            secuencial_reversa = CStr(obj_comcel.ObtenerSecuencial(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "COMCEL"))
            ' The value comes from the SECUENCIA field written by PagoComcel. If it is blank, CLng
            ' fails below and the Catch returns the error before the table changes.
            secuencial = Trim(Elem("SECUENCIA").InnerXml)

            If Elem("NOMBRE").InnerXml = "" Then
                Elem("NOMBRE").InnerXml = " "
            End If

            If CDbl(tipo_pago) = TipoPagoComcel.Prepago Then
                ' Prepaid reversal: same 181-character layout as the payment, with the 03 prefix
                ' and the original payment's sequence.
                message = "03PELMENIX" & relleno(15 - Len(secuencial), "0") & secuencial & FechaFormateada(Now, True) & relleno(4 - Len(agencia), "0") & agencia & relleno(10 - Len(Trim(telefono)), "0") & telefono & relleno(12 - Len(Trim(total)), "0") & Trim(total) & relleno(115, " ")

            ElseIf CDbl(tipo_pago) = TipoPagoComcel.Postpago Then
                message = relleno(10 - Len(Trim(telefono)), "0") & Trim(telefono) & relleno(13, "0") & relleno(12 - Len(Trim(total)), "0") & Trim(total) & "am" & relleno(24, "0") & Mid(FechaFormateada(Now, True), 1, 10) & "R" & Mid(FechaFormateada(Now, True), 11, 6) & relleno(8 - Len(agencia), "0") & agencia & relleno(15 - Len(secuencial), "0") & secuencial & "00PELMENIX"
            End If

            ' The estado -20 update and the reversal message are stored before the put, so the row
            ' shows a reversal in progress even if the exchange fails.
            sql = "UPDATE cob_remesas..bv_pagos_comcel SET estado = -20,fecha_envio_reversa = GETDATE(),mensaje_envio_reversa = @mensaje_reversa where secuencial = @secuencial"

            conn_bdd.Open()
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro(cmd, "@mensaje_reversa", message)
            AgregarParametro(cmd, "@secuencial", CLng(secuencial))
            cmd.ExecuteNonQuery()

            ' Putting under secuencial_reversa, and polling with the same key, keeps this reply
            ' apart from any reply left under the payment's sequence.
            resultado = obj_comcel.PutMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "COMCEL", Trim(secuencial_reversa), message)

            If resultado = "1" Then

                Dim i As Integer = 0
                resultado = "-1"
                Do While i < CDbl(ConfigurationSettings.AppSettings.Get("NoIntentosCOMCEL")) And (resultado = "-1" Or Mid(resultado, 1, 5) = "ERROR")
                    Thread.Sleep(CDbl(ConfigurationSettings.AppSettings.Get("TiempoEsperaCOMCEL")) * 1000)
                    resultado = Mid(obj_comcel.GetMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "COMCEL", secuencial_reversa, longitud_resultado_get), 1, longitud_resultado_get)
                    i += 1
                Loop
                Dim elem_thread As Thread = Nothing

                If CDbl(tipo_pago) = TipoPagoComcel.Prepago Then
                    ' Unlike the payment path, only a reply starting with ERROR is treated as a
                    ' failed exchange here. Any other text is judged by its code at positions
                    ' 63-64.
                    If Mid(resultado, 1, 5) <> "ERROR" Then
                        If Mid(resultado, 63, 2) = "00" Then

                            ' estado -10 marks an accepted reversal. The same value is written for
                            ' postpaid at 499.
                            sql = "UPDATE cob_remesas..bv_pagos_comcel SET estado = -10,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta where secuencial = @secuencial"
                            cmd.CommandText = sql
                            cmd.Parameters.Clear()
                            AgregarParametro(cmd, "@mensaje_respuesta", resultado)
                            AgregarParametro(cmd, "@secuencial", CLng(secuencial))
                            cmd.ExecuteNonQuery()

                            jTellerCommon.addJTellerNodes(Doc_XML, CStr(0), "", "S", "0")
                        Else

                            ' A refused prepaid reversal returns the row to estado 0 and keeps the
                            ' carrier's reply. Only codes 01 to 05 produce a teller message.
                            sql = "UPDATE cob_remesas..bv_pagos_comcel SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta where secuencial = @secuencial"
                            cmd.CommandText = sql
                            cmd.Parameters.Clear()
                            AgregarParametro(cmd, "@mensaje_respuesta", resultado)
                            AgregarParametro(cmd, "@secuencial", CLng(secuencial))
                            cmd.ExecuteNonQuery()

                            If Mid(resultado, 63, 2) = "01" Then
                                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "TELEFONO NO EXISTE O NO ES DE COMCEL", "N", "0")
                            ElseIf Mid(resultado, 63, 2) = "02" Then
                                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "CELULAR NO PREPAGO", "N", "0")
                            ElseIf Mid(resultado, 63, 2) = "03" Then
                                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "PAGO YA EFECTUADO EN EL MISMO DIA", "N", "0")
                            ElseIf Mid(resultado, 63, 2) = "04" Then
                                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "REVERSION NO CORRESPONDE A RECARGA", "N", "0")
                            ElseIf Mid(resultado, 63, 2) = "05" Then
                                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "CANTIDAD INVALIDA", "N", "0")
                            End If
                        End If
                    Else

                        sql = "UPDATE cob_remesas..bv_pagos_comcel SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta where secuencial = @secuencial"
                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        AgregarParametro(cmd, "@mensaje_respuesta", resultado)
                        AgregarParametro(cmd, "@secuencial", CLng(secuencial))
                        cmd.ExecuteNonQuery()

                        jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "REVERSION NO ACEPTADA EN COMCEL", "N", "0")
                    End If

                ElseIf CDbl(tipo_pago) = TipoPagoComcel.Postpago Then

                    If Mid(resultado, 1, 5) <> "ERROR" Then
                        If Mid(resultado, 107, 2) = "00" Then

                            sql = "UPDATE cob_remesas..bv_pagos_comcel SET estado = -10,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta where secuencial = @secuencial"
                            cmd.CommandText = sql
                            cmd.Parameters.Clear()
                            AgregarParametro(cmd, "@mensaje_respuesta", resultado)
                            AgregarParametro(cmd, "@secuencial", CLng(secuencial))
                            cmd.ExecuteNonQuery()

                            jTellerCommon.addJTellerNodes(Doc_XML, CStr(0), "", "S", "0")
                        Else

                            ' A rejected postpaid reversal writes estado 0 with the carrier's
                            ' reply.
                            sql = "UPDATE cob_remesas..bv_pagos_comcel SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta where secuencial = @secuencial"
                            cmd.CommandText = sql
                            cmd.Parameters.Clear()
                            AgregarParametro(cmd, "@mensaje_respuesta", resultado)
                            AgregarParametro(cmd, "@secuencial", CLng(secuencial))
                            cmd.ExecuteNonQuery()

                            jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), Trim(Mid(resultado, 115, 40)), "N", "0")
                        End If
                    Else

                        sql = "UPDATE cob_remesas..bv_pagos_comcel SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta where secuencial = @secuencial"
                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        AgregarParametro(cmd, "@mensaje_respuesta", resultado)
                        AgregarParametro(cmd, "@secuencial", CLng(secuencial))
                        cmd.ExecuteNonQuery()

                        jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "REVERSION NO ACEPTADA EN COMCEL", "N", "0")
                    End If
                End If
            Else
                ' Here resultado holds the put result rather than a carrier reply, and that is
                ' what gets stored as mensaje_respuesta_reversa.
                cmd.CommandText = "UPDATE cob_remesas..bv_pagos_comcel SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta where secuencial = @secuencial"
                cmd.Parameters.Clear()
                AgregarParametro(cmd, "@mensaje_respuesta", resultado)
                AgregarParametro(cmd, "@secuencial", CLng(secuencial))
                cmd.ExecuteNonQuery()

                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "ERROR EN ENVIO DE REVERSION A COMCEL", "N", "0")

            End If

            ReversionComcel = Doc_XML.OuterXml
        Catch ex As Exception
            jTellerCommon.addJTellerNodes(Doc_XML, "1", ex.Message, "N", "0")
            ReversionComcel = Doc_XML.OuterXml
        Finally
            conn_bdd.Close()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up a phone's account. Prepaid is answered at once with success. Postpaid sends a query
    ''' message and copies the customer name and balance from the reply into NOMBRE, SALDO-ANTERIOR
    ''' and a receipt text. No database row is written: the connection is created but never opened.
    ''' </summary>
    Public Shared Function ConsultaComcel(ByVal jTellerXml As String, ByVal tipo_pago As String) As String
        Dim obj_comcel As New MQSERIES
        Dim message As String
        Dim Doc_XML As New XmlDocument()
        Dim fechaenvio As String = FechaANSI(Now, False)
        Dim conn_bdd As New AseConnection(ConfigurationSettings.AppSettings.Get("Conexioncomcel"))
        Dim cmd As New AseCommand()

        Dim telefono As String
        Dim factura As String
        Dim efectivo As String
        Dim chequesPropios As String
        Dim chequesOtrosBancos As String
        Dim agencia As String
        Dim cajero As String
        Dim cliente As String
        Dim resultado As String
        Dim longitud_resultado_get As Long
        Dim total As String
        Dim secuencial As String

        Doc_XML.LoadXml(jTellerXml)
        cmd.Connection = conn_bdd
        Dim Elem As XmlNode = Doc_XML.ChildNodes.Item(1)

        Try
            telefono = Trim(Elem("QN08-NO.-DE-TELEFONO").InnerXml)
            factura = Trim(Elem("QN10-FACTURA").InnerXml)
            efectivo = Trim(Elem("EFECTIVO").InnerXml)
            chequesPropios = Trim(Elem("CHEQUE-PROPIO").InnerXml)
            chequesOtrosBancos = Trim(Elem("CHEQUES-O-BANCOS").InnerXml)
            cliente = Trim(Elem("NOMBRE").InnerXml)
            total = CantidadSinDecimales(Trim(Elem("TOTAL").InnerXml))
            agencia = Doc_XML.ChildNodes.Item(1).Attributes("agencia").InnerText
            cajero = Mid(Doc_XML.ChildNodes.Item(1).Attributes("cajero").InnerText, 1, 4)
            ' These defaults are set before any exchange, so an early return or an error still
            ' carries a name and a zero balance.
            Doc_XML.ChildNodes.Item(1).Item("NOMBRE").InnerXml = "."
            Doc_XML.ChildNodes.Item(1).Item("SALDO-ANTERIOR").InnerXml = "0.00"

            ' The sequence is taken before the type check, so prepaid and invalid types also use
            ' up a number.
            secuencial = CStr(obj_comcel.ObtenerSecuencial(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "COMCEL"))

            If CDbl(tipo_pago) = TipoPagoComcel.Prepago Then
                Doc_XML.ChildNodes.Item(1).Item("NOMBRE").InnerXml = " "
                jTellerCommon.addJTellerNodes(Doc_XML, CStr(0), "", "S", "0")
                ConsultaComcel = Doc_XML.OuterXml
                Exit Function
            ElseIf CDbl(tipo_pago) = TipoPagoComcel.Postpago Then

                ' Same layout as the postpaid payment, but with C between date and time and the
                ' entered amount in cents.
                message = relleno(10 - Len(Trim(telefono)), "0") & Trim(telefono) & relleno(13, "0") & relleno(12 - Len(Trim(total)), "0") & Trim(total) & "am" & relleno(24, "0") & Mid(FechaFormateada(Now, True), 1, 10) & "C" & Mid(FechaFormateada(Now, True), 11, 6) & relleno(8 - Len(agencia), "0") & agencia & relleno(15 - Len(secuencial), "0") & secuencial & "00PELMENIX"
            Else
                ' Any tipo_pago other than 84 or 85 ends here with the DEBE INGRESAR CAUSA message
                ' and no exchange.
                Doc_XML.ChildNodes.Item(1).Item("NOMBRE").InnerXml = " "
                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "DEBE INGRESAR CAUSA", "N", "0")
                ConsultaComcel = Doc_XML.OuterXml
                Exit Function
            End If

            resultado = obj_comcel.PutMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "COMCEL", Trim(secuencial), message)

            If resultado = "1" Then

                Dim i As Integer = 0
                resultado = "-1"
                Do While i < CDbl(ConfigurationSettings.AppSettings.Get("NoIntentosCOMCEL")) And (resultado = "-1" Or Mid(resultado, 1, 5) = "ERROR")
                    Thread.Sleep(CDbl(ConfigurationSettings.AppSettings.Get("TiempoEsperaCOMCEL")) * 1000)
                    ' Unlike the payment and reversal loops, the reply is not cut to
                    ' longitud_resultado_get here.
                    resultado = obj_comcel.GetMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "COMCEL", secuencial, longitud_resultado_get)
                    i += 1
                Loop

                Dim elem_thread As Thread = Nothing
                Elem("NOMBRE").InnerXml = " "

                If CDbl(tipo_pago) = TipoPagoComcel.Prepago Then
                    If Mid(resultado, 1, 5) <> "ERROR" Then
                        If Mid(resultado, 63, 2) = "00" Then
                            Dim mensaje_recibo As String
                            mensaje_recibo = "Telefono: " & quita_ceros(Mid(resultado, 41, 10)) & vbCrLf
                            mensaje_recibo = mensaje_recibo & "Saldo: " & quita_ceros(Mid(resultado, 65, 10) & "." & Mid(resultado, 75, 2))
                            jTellerCommon.addJTellerNodes(Doc_XML, CStr(0), "", "S", mensaje_recibo)
                        Else
                            jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "INFORMACION NO ENCONTRADA", "N", "0")
                        End If
                    Else
                        jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "INFORMACION NO ENCONTRADA", "N", "0")
                    End If

                ElseIf CDbl(tipo_pago) = TipoPagoComcel.Postpago Then

                    If Mid(resultado, 1, 5) <> "ERROR" Then
                        If Mid(resultado, 107, 2) = "00" Then
                            ' The full reply is written to the log through common.writeToBULog
                            ' only when the code is 00.
                            common.writeToBULog("COMCEL - Trama de respuesta: " & resultado)

                            Dim str_cliente As String = ""
                            ' The name at positions 115-154 is assigned through InnerXml, which
                            ' parses markup, so a bare & would throw an XmlException. An empty
                            ' name becomes one space.
                            str_cliente = Trim(Mid(resultado, 115, 40)).Replace("&", "")
                            str_cliente = str_cliente.Replace("'", "")
                            If str_cliente.Trim.Length = 0 Then
                                str_cliente = " "
                            End If
                            Elem("NOMBRE").InnerXml = str_cliente

                            Doc_XML.ChildNodes.Item(1).Item("NOMBRE").InnerXml = str_cliente
                            ' The balance is nine integer digits at 155-163 and two cents at
                            ' 164-165. For example "000012345" & "." & "67" becomes "12345.67"
                            ' after quita_ceros, and all zeros become "0.00".
                            Doc_XML.ChildNodes.Item(1).Item("SALDO-ANTERIOR").InnerXml = quita_ceros(Mid(resultado, 155, 9) & "." & Mid(resultado, 164, 2))

                            ' For agency 9999 only, the balance is also copied into TOTAL.
                            If agencia = "9999" Then
                                Elem("TOTAL").InnerXml = quita_ceros(Mid(resultado, 155, 9) & "." & Mid(resultado, 164, 2))
                            End If
                            'Parchado quito de consulta espacios y &
                            Dim mensaje_recibo As String
                            ' The receipt text is passed as the last argument of addJTellerNodes.
                            ' The phone number comes from reply positions 1-10, and the name here
                            ' has only & removed, since it is not parsed as markup.
                            mensaje_recibo = "Telefono: " & quita_ceros(Mid(resultado, 1, 10)) & vbCrLf
                            mensaje_recibo = mensaje_recibo & "Cliente: " & Trim(Mid(resultado, 115, 40)).Replace("&", "") & vbCrLf
                            mensaje_recibo = mensaje_recibo & "Saldo: " & quita_ceros(Mid(resultado, 155, 9) & "." & Mid(resultado, 164, 2))

                            jTellerCommon.addJTellerNodes(Doc_XML, CStr(0), "", "S", mensaje_recibo)
                        Else
                            ' A refused query passes the carrier's text at 115-154 to the teller
                            ' as the error message.
                            jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), Trim(Mid(resultado, 115, 40)), "N", "0")
                        End If
                    Else
                        jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "INFORMACION NO ENCONTRADA", "N", "0")
                    End If
                End If

            Else
                ' Any put result other than "1" ends with this message, and no reply is read.
                jTellerCommon.addJTellerNodes(Doc_XML, CStr(1), "ERROR EN ENVIO DE CONSULTA A COMCEL", "N", "0")
            End If

            ConsultaComcel = Doc_XML.OuterXml
        Catch ex As System.Exception
            Elem("SECUENCIA").InnerXml = " "
            jTellerCommon.addJTellerNodes(Doc_XML, "1", ex.Message, "N", "0")
            ConsultaComcel = Doc_XML.OuterXml
        Finally
            conn_bdd.Close()
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Adds a named parameter whose type the provider infers from the value's runtime type, for
    ''' example Long from CLng or Decimal from Decimal.Parse. Nothing is replaced by an empty
    ''' string, so the parameter always carries a value.
    ''' </summary>
    Private Shared Sub AgregarParametro(ByVal cmd As AseCommand, ByVal nombre As String, ByVal valor As Object)
        Dim parametro As New AseParameter
        parametro.ParameterName = nombre
        If valor Is Nothing Then
            parametro.Value = ""
        Else
            parametro.Value = valor
        End If
        cmd.Parameters.Add(parametro)
    End Sub

    ''' <summary>
    ''' Turns a decimal amount into whole cents as a digit string. Every character that is not a
    ''' digit or a dot is dropped, including commas and signs, and the digits after the first dot
    ''' are counted. "1,234.5" becomes "123450" and "1,234" becomes "123400".
    ''' </summary>
    Private Shared Function CantidadSinDecimales(ByVal cantidad As String) As String
        Dim i As Integer
        Dim posicion_punto As Integer = 0
        Dim ya_se_encontro_punto As Boolean = False
        Dim cantidad_nueva As String = ""
        For i = 1 To Len(cantidad)
            If IsNumeric(Mid(cantidad, i, 1)) Then
                cantidad_nueva &= Mid(cantidad, i, 1)
                If ya_se_encontro_punto Then
                    posicion_punto += 1
                End If
            ElseIf Mid(cantidad, i, 1) = "." Then
                ya_se_encontro_punto = True
            End If
        Next
        ' With three or more decimals, relleno gets a zero or negative count and adds nothing.
        ' "12.345" stays "12345", with no rounding.
        cantidad_nueva &= relleno(2 - posicion_punto, "0")
        CantidadSinDecimales = cantidad_nueva
    End Function

    ''' <summary>
    ''' Reformats an amount with two decimals by converting it to cents first, then putting a dot
    ''' before the last two digits. "1,234.5" gives "1234.50", and an empty string gives ".00",
    ''' because CantidadSinDecimales pads it to "00".
    ''' </summary>
    Private Shared Function CantidadConDecimales(ByVal cantidad As String) As String

        cantidad = CantidadSinDecimales(cantidad)
        cantidad = Mid(cantidad, 1, Len(cantidad) - 2) + "." + Mid(cantidad, Len(cantidad) - 1, Len(cantidad))
        CantidadConDecimales = cantidad

    End Function

    ''' <summary>
    ''' Repeats hilera no_veces times. A zero or negative count gives an empty string, and the
    ''' message builders subtract field lengths from widths based on that.
    ''' </summary>
    Private Shared Function relleno(ByVal no_veces As Integer, ByVal hilera As String) As String

        Dim n
        Dim hilera_resultado As String
        hilera_resultado = ""

        For n = 1 To no_veces
            hilera_resultado &= hilera
        Next
        relleno = hilera_resultado

    End Function

    ''' <summary>
    ''' Calls the stored procedure named by the sp_actualiza_secuencial_COMCEL setting on the
    ''' ConexionCOMCEL connection, and returns the procedure's RETURN_VALUE as the sequence.
    ''' </summary>
    Private Shared Function ObtenerSecuencial() As Long

        Dim cn_bdd As New AseConnection(ConfigurationSettings.AppSettings.Get("ConexionCOMCEL"))
        Dim comm As New AseCommand("", cn_bdd)
        Dim RetVal As New AseParameter

        Try
            cn_bdd.Open()
            comm.CommandType = CommandType.StoredProcedure
            comm.CommandText = ConfigurationSettings.AppSettings.Get("sp_actualiza_secuencial_COMCEL")
            RetVal.ParameterName = "RETURN_VALUE"
            ' RETURN_VALUE has to be declared with the ReturnValue direction, or the provider does
            ' not fill it after ExecuteNonQuery.
            RetVal.AseDbType = AseDbType.Integer
            RetVal.Direction = ParameterDirection.ReturnValue
            comm.Parameters.Add(RetVal)
            comm.ExecuteNonQuery()
            ObtenerSecuencial = comm.Parameters("RETURN_VALUE").Value
        Catch ex As Exception
            ObtenerSecuencial = CLng(ex.Message)
        Finally
            cn_bdd.Close()
            cn_bdd = Nothing
            comm.Connection.Close()
            comm.Dispose()
            comm = Nothing
            RetVal = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Opens the file in append mode for each call, writes message on its own line, and closes the
    ''' file again, so consecutive calls add lines in order.
    ''' </summary>
    Private Shared Function log(ByVal textfile As String, ByVal message As String) As Object
        Dim objStreamWriter As System.IO.StreamWriter = New System.IO.StreamWriter(textfile, True)
        objStreamWriter.WriteLine(message)
        objStreamWriter.Close()
    End Function

End Class
