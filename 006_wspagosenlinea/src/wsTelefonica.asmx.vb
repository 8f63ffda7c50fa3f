Imports System.Configuration
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class wsTelefonica
    Private Shared Function FechaANSI(ByVal fecha As Date, ByVal hora As Boolean) As String
        Dim a, m, d, h, s, sg As Integer
        Dim fecha_ansi As String

        a = fecha.Year
        m = fecha.Month
        d = fecha.Day
        h = fecha.Hour
        s = fecha.Minute
        sg = fecha.Second

        fecha_ansi = CStr(a)
        If m < 10 Then
            fecha_ansi = fecha_ansi + "0" + CStr(m)
        Else
            fecha_ansi = fecha_ansi + CStr(m)
        End If

        If d < 10 Then
            fecha_ansi = fecha_ansi + "0" + CStr(d)
        Else
            fecha_ansi = fecha_ansi + CStr(d)
        End If

        If hora Then
            If h < 10 Then
                fecha_ansi = fecha_ansi + "0" + CStr(h)
            Else
                fecha_ansi = fecha_ansi + CStr(h)
            End If

            If s < 10 Then
                fecha_ansi = fecha_ansi + "0" + CStr(s)
            Else
                fecha_ansi = fecha_ansi + CStr(s)
            End If

            If sg < 10 Then
                fecha_ansi = fecha_ansi + "0" + CStr(sg)
            Else
                fecha_ansi = fecha_ansi + CStr(sg)
            End If
        End If

        FechaANSI = fecha_ansi
        Return FechaANSI
    End Function

    Public Shared Function ConsultaTelefonica(ByVal telefono As String, ByVal tipo_telefono As Integer) As String
        Dim tamano_in As Long
        Dim respuesta As String

        Dim tamano_out, sec, Fecha, cadena, telefono_valida As String
        Dim mensaje_brim As String
        Dim objMQ As New MQ.MQSERIES
        Dim resp As String

        Dim cn_telefonica As New Sybase.Data.AseClient.AseConnection(ConfigurationSettings.AppSettings.Get("ConexionTelefonica"))
        Dim cmd As New Sybase.Data.AseClient.AseCommand
        Dim dr As Sybase.Data.AseClient.AseDataReader
        Dim cm As Sybase.Data.AseClient.AseCommand
        Dim ad As Sybase.Data.AseClient.AseDataAdapter
        Dim dt As DataTable
        Dim NombreDestinatario, EmailDestinatario, NombreCC, EmailCC As String

        cadena = ""
        telefono_valida = ""
        Dim msg As String = ""

        NombreDestinatario = ConfigurationSettings.AppSettings.Get("NombreDestinatario")
        EmailDestinatario = ConfigurationSettings.AppSettings.Get("EmailDestinatario")
        NombreCC = ConfigurationSettings.AppSettings.Get("NombreCC")
        EmailCC = ConfigurationSettings.AppSettings.Get("EmailCC")

        cmd.Connection = cn_telefonica

        Try
            If tipo_telefono = 1 Then
                Dim cmd_valida As Sybase.Data.AseClient.AseCommand

                Dim RetornoValida As Sybase.Data.AseClient.AseParameter
                Dim MensajeValida As Sybase.Data.AseClient.AseParameter

                mensaje_brim = ""

                cn_telefonica.Open()
                cmd_valida = New Sybase.Data.AseClient.AseCommand("psp_valida_recargas", cn_telefonica)
                cmd_valida.CommandType = CommandType.StoredProcedure

                RetornoValida = New Sybase.Data.AseClient.AseParameter("@o_retorno", Sybase.Data.AseClient.AseDbType.Integer)
                RetornoValida.Direction = ParameterDirection.Output
                MensajeValida = New Sybase.Data.AseClient.AseParameter("@o_mensaje", Sybase.Data.AseClient.AseDbType.VarChar, 254)
                MensajeValida.Direction = ParameterDirection.Output

                cmd_valida.Parameters.Clear()
                cmd_valida.Parameters.Add("@i_telefono", telefono)
                cmd_valida.Parameters.Add(RetornoValida)
                cmd_valida.Parameters.Add(MensajeValida)

                cmd_valida.ExecuteNonQuery()

                If RetornoValida.Value <> 0 Then
                    msg &= "Teléfono consulta--->: " & telefono & vbCrLf
                    msg &= "Fecha------------------>: " & CStr(Date.Now) & vbCrLf
                    msg &= "Mensaje Validación->: " & MensajeValida.Value

                    SendMailDrameRix(NombreDestinatario, EmailDestinatario, NombreCC, EmailCC, "Notificación Regargas TELEFONICA", msg)

                    mensaje_brim = RetornoValida.Value & "|" & MensajeValida.Value & "|" & MensajeValida.Value

                End If

                cn_telefonica.Close()
                cmd_valida.Dispose()

                If mensaje_brim <> "" Then
                    ConsultaTelefonica = mensaje_brim
                    Return ConsultaTelefonica
                End If
            End If

            'Obtiene el secuencial para la transaccion
            sec = objMQ.ObtenerSecuencial(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "TELEFONICA")

            'Obtiene la fecha
            cmd.CommandText = "SELECT CONVERT(VARCHAR,GETDATE(),112)+SUBSTRING(CONVERT(VARCHAR,GETDATE(),108),1,2)+SUBSTRING(CONVERT(VARCHAR,GETDATE(),108),4,2)+SUBSTRING(CONVERT(VARCHAR,GETDATE(),108),7,2) 'DATETIME'"
            cn_telefonica.Open()
            Fecha = cmd.ExecuteScalar()
            cn_telefonica.Close()

            If tipo_telefono = 1 Then
                cadena = sec.PadLeft(10, " "c) + telefono.PadLeft(10, " "c) + Space(80) + "005706" + Fecha + "12345678901204-CALVARA" + telefono.PadLeft(15, "0"c)
            ElseIf tipo_telefono = 2 Then
                cadena = sec.PadLeft(10, " "c) + Space(90) + telefono.PadLeft(10, "0"c) + "0500000000000000DRARETRA0000000000" + Fecha
            End If

            resp = objMQ.PutMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "TELEFONICA", Trim(sec), cadena)

            If resp = "1" Then 'Mensaje enviado con exito

                Dim loop_tmp As Integer = 0
                resp = "-1"
                While loop_tmp < CDbl(ConfigurationSettings.AppSettings.Get("NoIntentosTelefonica")) And (resp = "-1" Or Mid(resp, 1, 5) = "ERROR")
                    Threading.Thread.Sleep(CDbl(ConfigurationSettings.AppSettings.Get("TiempoEsperaTelefonica")) * 1000)
                    resp = Mid(objMQ.GetMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "TELEFONICA", sec, tamano_in), 1, tamano_in)
                    loop_tmp = loop_tmp + 1
                End While

                Dim hilo As Thread
                hilo = Nothing

                If Mid(resp, 1, 5) = "ERROR" Then
                    ConsultaTelefonica = "18001|El proveedor de servicio no contestó a la consulta. Por favor intente mas tarde.|NO SE OBTUVO RESPUESTA DE TELEFONICA"
                Else
                    If tipo_telefono = 1 Then
                        ConsultaTelefonica = "0" + "|" + telefono + "|" & quita_ceros(Mid(resp, 19, 10)) & "." & Mid(resp, 30, 2)
                    ElseIf tipo_telefono = 2 Then
                        ConsultaTelefonica = "0" + "|" + telefono + "|" & quita_ceros(Mid(resp, 47, 11)) & "." & Mid(resp, 58, 2) & "|" & quita_ceros(Mid(resp, 68, 10)) & "|" & Mid(resp, 66, 2) & "/" & Mid(resp, 64, 2) & "/" & Mid(resp, 60, 4)
                    End If

                End If
            Else
                ConsultaTelefonica = "18000|No se puedo establecer comunicación con Movistar. Por favor intente mas tarde.|NO SE PUDO ENVIAR EL MENSAJE A TELEFONICA"
            End If

        Catch ex As Exception
            ConsultaTelefonica = "18009|" & "Existió un problema al realizar la consulta. Por favor intente mas tarde." & "|" & ex.Message
        Finally
            cn_telefonica.Close()
        End Try

        Return ConsultaTelefonica
    End Function

    Public Shared Function quita_ceros(ByVal hilera)
        Dim negativo = 0

        If Mid(hilera, 1, 1) = "-" Then
            negativo = 1
            hilera = Mid(hilera, 2, Len(hilera))
        End If
        While (Mid(hilera, 1, 1) = "0")
            hilera = Mid(hilera, 2, Len(hilera))
        End While
        If Len(hilera) = 0 Then
            hilera = "0"
        End If
        If (negativo = 0) Then
            quita_ceros = hilera
        ElseIf (negativo = 1) Then
            quita_ceros = "-" & hilera
        End If
    End Function


    Public Shared Function EnviaPagoTelefonica(ByVal xml As String) As String
        Dim doc As New XmlDocument
        Dim mensaje As String
        Dim tamano_in As Long
        Dim tamano_out As Long
        Dim transaccion As String
        Dim hora As String
        Dim numero_tel As String
        Dim efectivo As String
        Dim cheque_propio As String
        Dim cheque_otro_banco As String
        Dim no_cuenta As String
        Dim valor_telefonica As String
        Dim numero_autorizacion As String
        Dim tarjeta As String
        Dim correlativo As String
        Dim validacion As String
        Dim objMQ As New MQ.MQSERIES
        Dim resp As String
        Dim cadena As String

        doc.LoadXml(xml)
        Dim cn_telefonica As New Sybase.Data.AseClient.AseConnection(ConfigurationSettings.AppSettings.Get("ConexionTelefonica"))
        Dim cmd As New Sybase.Data.AseClient.AseCommand
        cmd.Connection = cn_telefonica
        Dim dr As Sybase.Data.AseClient.AseDataReader
        Dim cm As Sybase.Data.AseClient.AseCommand
        Dim ad As Sybase.Data.AseClient.AseDataAdapter
        Dim dt As DataTable
        Dim rs As XmlNode = doc.ChildNodes.Item(1)
        Dim agencia, caja, secuencia, sql, consulta_sql, referencia, autorizacion, retorno, mensaje_respuesta_pago As String
        Dim tipo_proceso, telefono_valida, tipo_pago, sec, Fecha As String
        Dim montos As String()
        Dim hilo As Thread

        Dim NombreDestinatario, EmailDestinatario, NombreCC, EmailCC As String

        NombreDestinatario = ConfigurationSettings.AppSettings.Get("NombreDestinatario")
        EmailDestinatario = ConfigurationSettings.AppSettings.Get("EmailDestinatario")
        NombreCC = ConfigurationSettings.AppSettings.Get("NombreCC")
        EmailCC = ConfigurationSettings.AppSettings.Get("EmailCC")

        Dim fecha_actual As String
        fecha_actual = FechaANSI(Now(), False)

        Dim userId As String = ""
        Dim RemoteIP As String = ""
        Dim mensaje_validacion As String = ""
        Dim cuenta As String

        With rs
            Try
                transaccion = Trim(.Item("QN02-CAUSAS-TELEFONICA").InnerXml)
                numero_tel = Trim(.Item("QN08-NO.-DE-TELEFONO").InnerXml)
                correlativo = Trim(.Item("QN10-CORRELATIVO-TELEFONICA").InnerXml)
                no_cuenta = Trim(.Item("QA10-NO.-CUENTA-TELEFONICA").InnerXml)
                efectivo = Trim(.Item("EFECTIVO").InnerXml)
                cheque_propio = Trim(.Item("CHEQUE-PROPIO").InnerXml)
                cheque_otro_banco = Trim(.Item("CHEQUES-O-BANCOS").InnerXml)
                valor_telefonica = Trim(.Item("QN10-VALOR").InnerXml)
                tarjeta = Trim(.Item("QN16-NUMERO-DE-TARJETA").InnerXml)
                numero_autorizacion = Trim(.Item("QN10-NUMERO-AUTORIZACION").InnerXml)
                validacion = Trim(.Item("QN10-VALOR-TELEFONICA").InnerXml)

                agencia = doc.ChildNodes.Item(1).Attributes("agencia").InnerText
                caja = Mid(doc.ChildNodes.Item(1).Attributes("cajero").InnerText, 1, 4)

                'Obtener secuencia de transacciones
                secuencia = objMQ.ObtenerSecuencial(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "TELEFONICA")

                If CDbl(transaccion) = 1 Or CDbl(transaccion) = 4 Then
                    tipo_proceso = 1 'Recargas
                Else
                    tipo_proceso = 2 'Facturas
                End If

                If (agencia = "259" Or agencia = "9999") And CDbl(tipo_proceso) = 1 Then
                    cuenta = Trim(rs.Item("NoCuenta").InnerXml)
                    userId = Trim(rs.Item("Usuario").InnerXml)
                    RemoteIP = Trim(rs.Item("RemoteIP").InnerXml)

                    telefono_valida = ""

                    cn_telefonica.Open()
                    Dim cmd_valida As Sybase.Data.AseClient.AseCommand

                    Dim RetornoValida As Sybase.Data.AseClient.AseParameter
                    Dim MensajeValida As Sybase.Data.AseClient.AseParameter

                    cmd_valida = New Sybase.Data.AseClient.AseCommand("psp_valida_recargas", cn_telefonica)
                    cmd_valida.CommandType = CommandType.StoredProcedure

                    RetornoValida = New Sybase.Data.AseClient.AseParameter("@o_retorno", Sybase.Data.AseClient.AseDbType.Integer)
                    RetornoValida.Direction = ParameterDirection.Output
                    MensajeValida = New Sybase.Data.AseClient.AseParameter("@o_mensaje", Sybase.Data.AseClient.AseDbType.VarChar, 500)
                    MensajeValida.Direction = ParameterDirection.Output

                    cmd_valida.Parameters.Clear()
                    cmd_valida.Parameters.Add("@i_modo", 2)
                    cmd_valida.Parameters.Add("@i_telefono", numero_tel)
                    cmd_valida.Parameters.Add("@i_monto", CDbl(valor_telefonica))
                    cmd_valida.Parameters.Add("@i_cuenta", cuenta)
                    cmd_valida.Parameters.Add("@i_login", userId)
                    cmd_valida.Parameters.Add(RetornoValida)
                    cmd_valida.Parameters.Add(MensajeValida)

                    cmd_valida.ExecuteNonQuery()

                    If RetornoValida.Value <> 0 Then
                        mensaje_validacion &= "Dirección IP----------->: " & RemoteIP & vbCrLf
                        mensaje_validacion &= "Teléfono consulta--->: " & numero_tel & vbCrLf
                        mensaje_validacion &= "Usuario---------------->: " & userId & vbCrLf
                        mensaje_validacion &= "Cuenta----------------->: " & cuenta & vbCrLf
                        mensaje_validacion &= "Monto------------------>: " & CStr(CDbl(valor_telefonica)) & vbCrLf
                        mensaje_validacion &= "Fecha------------------>: " & CStr(Date.Now) & vbCrLf
                        mensaje_validacion &= "Mensaje Validación->: " & MensajeValida.Value

                        SendMailDrameRix(NombreDestinatario, EmailDestinatario, NombreCC, EmailCC, "Notificación Regargas TELEFONICA", mensaje_validacion)

                        telefono_valida = RetornoValida.Value & "|" & MensajeValida.Value
                    End If

                    cn_telefonica.Close()
                    cmd_valida.Dispose()

                    If telefono_valida <> "" Then
                        .Item("SECUENCIA").InnerXml = " "
                        jTellerCommon.addJTellerNodes(doc, 1, telefono_valida, "N", "0")
                        EnviaPagoTelefonica = doc.OuterXml
                        Exit Function
                    End If
                End If

                If CDbl(transaccion) = 4 Or CDbl(transaccion) = 8 Or CDbl(transaccion) = 9 Then
                    tipo_pago = 2 'cheque otros bancos
                ElseIf (CDbl(cheque_otro_banco) > 0) Then
                    tipo_pago = 1 'medio mixto
                Else
                    tipo_pago = 0 ' efectivo
                End If

                Dim es_Numero As Boolean

                'Valida que el tipo de proceso sea recarga
                If CDbl(tipo_proceso) = 1 Then
                    es_Numero = False
                    Dim i_loop As Integer = 0

                    montos = ConfigurationSettings.AppSettings.Item("MontosTelefonica").Split("|"c)
                    While i_loop < montos.Length - 1 And es_Numero = False
                        If CDbl(montos(i_loop)) = CDbl(valor_telefonica) Then
                            es_Numero = True
                        End If

                        i_loop = i_loop + 1
                    End While

                    If es_Numero = False Then
                        .Item("SECUENCIA").InnerXml = " "
                        jTellerCommon.addJTellerNodes(doc, 1, "MONTO DE PREPAGO INVALIDO", "N", "0")
                        EnviaPagoTelefonica = doc.OuterXml
                        Exit Function
                    End If
                End If

                'Valida que el numero de telefono contenga numeros
                es_Numero = IsNumeric(numero_tel)
                If es_Numero = False Then
                    .Item("SECUENCIA").InnerXml = " "
                    jTellerCommon.addJTellerNodes(doc, 1, "EL NUMERO DE TELEFONO ES INCORRECTO YA QUE NO ES NUMERICO", "N", "0")
                    EnviaPagoTelefonica = doc.OuterXml
                    Exit Function
                End If

                'Valida el numero de digitos validos
                If numero_tel <> "0" And numero_tel.Trim.Length <> 8 Then
                    .Item("SECUENCIA").InnerXml = " "
                    jTellerCommon.addJTellerNodes(doc, 1, "EL NUMERO DE TELEFONO DEBE DE SER DE 8 DIGITOS", "N", "0")
                    EnviaPagoTelefonica = doc.OuterXml
                    Exit Function
                End If

                If CDbl(cheque_otro_banco) > 0 And CDbl(tipo_proceso) = 1 Then
                    .Item("SECUENCIA").InnerXml = " "
                    jTellerCommon.addJTellerNodes(doc, 1, "PAGOS PREPAGO SOLO EN EFECTIVO", "N", "0")
                    EnviaPagoTelefonica = doc.OuterXml
                    Exit Function
                End If

                If no_cuenta <> "0" And CDbl(tipo_proceso) = 1 Then
                    .Item("SECUENCIA").InnerXml = " "
                    jTellerCommon.addJTellerNodes(doc, 1, "PREPAGO SOLO POR TELEFONO", "N", "0")
                    EnviaPagoTelefonica = doc.OuterXml
                    Exit Function
                End If

                If (numero_tel <> "0" And no_cuenta <> "0") Or (numero_tel = "0" And no_cuenta = "0") Then
                    .Item("SECUENCIA").InnerXml = " "
                    jTellerCommon.addJTellerNodes(doc, 1, "DEBE INGRESAR TELEFONO O CUENTA", "N", "0")
                    EnviaPagoTelefonica = doc.OuterXml
                    Exit Function
                End If

                If no_cuenta <> "0" And correlativo = "0" Then
                    .Item("SECUENCIA").InnerXml = " "
                    jTellerCommon.addJTellerNodes(doc, 1, "DEBE INGRESAR INGRESAR EL CORRELATIVO CUANDO SE INGRESA NUMERO DE CUENTA", "N", "0")
                    EnviaPagoTelefonica = doc.OuterXml
                    Exit Function
                End If

                If no_cuenta = "0" And correlativo <> "0" Then
                    .Item("SECUENCIA").InnerXml = " "
                    jTellerCommon.addJTellerNodes(doc, 1, "DEBE INGRESAR INGRESAR EL NUMERO DE CUENTA SI SE INGRESA CORRELATIVO", "N", "0")
                    EnviaPagoTelefonica = doc.OuterXml
                    Exit Function
                End If

                If CDbl(tipo_proceso) = 1 Then
                    'PARA RECARGAS
                    cadena = secuencia + relleno(100 - Len(secuencia), " ") + "013404" + FechaANSI(Now(), True) + relleno(12 - Len(secuencia), "0") + Trim(secuencia) + "04-CALVARA" _
                        + relleno(15 - Len(numero_tel), "0") + numero_tel _
                        + relleno(13 - Len(Trim(CantidadConDecimales(efectivo))), "0") + Trim(CantidadConDecimales(efectivo)) _
                        + relleno(13 - Len(Trim(CantidadConDecimales(cheque_propio))), "0") + Trim(CantidadConDecimales(cheque_propio)) _
                        + relleno(13 - Len(Trim(CantidadConDecimales(cheque_otro_banco))), "0") + Trim(CantidadConDecimales(cheque_otro_banco)) _
                        + relleno(13 - Len(Trim(CantidadConDecimales(valor_telefonica))), "0") + Trim(CantidadConDecimales(valor_telefonica)) _
                        + Trim(tipo_pago) + relleno(20 - Len(Trim(secuencia)), "0") + Trim(secuencia) + "1230"

                ElseIf CDbl(tipo_proceso) = 2 Then

                    cadena = secuencia + relleno(100 - Len(Trim(secuencia)), " ") + "04"

                    If Trim(no_cuenta) = "0" Then
                        cadena = cadena + relleno(10 - Len(Trim(numero_tel)), "0") + Trim(numero_tel)
                    Else
                        cadena = cadena + relleno(10 - Len(Trim(no_cuenta)), "0") + Trim(no_cuenta)
                    End If
                    cadena = cadena + relleno(4 - Len(Trim(agencia)), "0") + Trim(agencia)
                    cadena = cadena + relleno(4 - Len(Trim(caja)), "0") + Trim(caja) + "042" + FechaANSI(Now(), True)

                    If Trim(no_cuenta) = "0" Then
                        cadena = cadena + relleno(10, "0")
                    Else
                        cadena = cadena + relleno(10 - Len(Trim(correlativo)), "0") + Trim(correlativo)
                    End If

                    cadena = cadena + relleno(10 - Len(numero_tel), "0") + Trim(numero_tel) + relleno(10 - Len(Trim(retorno)), "0") + Trim(retorno)
                    cadena = cadena + relleno(12 - Len(CantidadSinDecimales(Trim(efectivo))), "0") + CantidadSinDecimales(Trim(efectivo))
                    cadena = cadena + relleno(12 - Len(CantidadSinDecimales(Trim(cheque_propio))), "0") + CantidadSinDecimales(Trim(cheque_propio))
                    cadena = cadena + relleno(12 - Len(CantidadSinDecimales(Trim(cheque_otro_banco))), "0") + CantidadSinDecimales(Trim(cheque_otro_banco))
                    cadena = cadena + relleno(8 - Len(Trim(autorizacion)), "0") + Trim(autorizacion)
                    cadena = cadena + relleno(12 - Len(CantidadSinDecimales(Trim(valor_telefonica))), "0") + CantidadSinDecimales(Trim(valor_telefonica))

                End If

                sql = "INSERT into cob_remesas..bv_pagos_telefonica(agencia,cajero,fecha_consulta,fecha_pago,secuencial,no_autorizacion,no_referencia,telefono,no_cuenta,no_factura,saldo,tipo_pago,efectivo,cheques_banco,cheques_otros_bancos,total_operacion,estado,fecha_envio_pago,mensaje_envio_pago) values(@agencia,@cajero, GETDATE(),GETDATE(),"
                sql = sql + "@secuencial,@no_autorizacion,@no_referencia,@telefono,@no_cuenta,@no_factura,@saldo"
                sql = sql + ",@tipo_pago,@efectivo,@cheques_banco,@cheques_otros_bancos,@total_operacion,20,getdate(),@mensaje_envio_pago)"

                cmd.Parameters.Clear()
                cmd.Parameters.Add("@agencia", CDec(agencia))
                cmd.Parameters.Add("@cajero", CDec(caja))
                cmd.Parameters.Add("@secuencial", CDec(secuencia))
                cmd.Parameters.Add("@no_autorizacion", CDec(numero_autorizacion))
                cmd.Parameters.Add("@no_referencia", CDec(secuencia))
                cmd.Parameters.Add("@telefono", numero_tel)
                cmd.Parameters.Add("@no_cuenta", no_cuenta)
                cmd.Parameters.Add("@no_factura", correlativo)
                cmd.Parameters.Add("@saldo", CDec(valor_telefonica))
                cmd.Parameters.Add("@tipo_pago", CDec(tipo_proceso))
                cmd.Parameters.Add("@efectivo", CDec(efectivo))
                cmd.Parameters.Add("@cheques_banco", CDec(cheque_propio))
                cmd.Parameters.Add("@cheques_otros_bancos", CDec(cheque_otro_banco))
                cmd.Parameters.Add("@total_operacion", CDec(valor_telefonica))
                cmd.Parameters.Add("@mensaje_envio_pago", Mid(cadena, 101, Len(cadena) - 100))

                cn_telefonica.Open()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

                resp = objMQ.PutMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "TELEFONICA", Trim(secuencia), cadena)

                If resp = "1" Then 'Mensaje enviado con exito

                    Dim loop_tmp As Integer = 0
                    resp = "-1"
                    While loop_tmp < CDbl(ConfigurationSettings.AppSettings.Get("NoIntentosTelefonica")) And (resp = "-1" Or Mid(resp, 1, 5) = "ERROR")
                        Threading.Thread.Sleep(CDbl(ConfigurationSettings.AppSettings.Get("TiempoEsperaTelefonica")) * 1000)
                        resp = Mid(objMQ.GetMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "TELEFONICA", secuencia, tamano_in), 1, tamano_in)
                        loop_tmp = loop_tmp + 1
                    End While

                    hilo = Nothing
                    .Item("SECUENCIA").InnerXml = Trim(secuencia)

                    IngresaLog("[" & Now().ToString & "][MENSAJE|" & cadena & "][RESULTADO|" & resp & "]")

                    If CDbl(tipo_proceso) = 1 Then
                        'PARA RECARGAS
                        If Mid(resp, 1, 5) <> "ERROR" And Mid(resp, 5, 2) = "54" Then
                            If Mid(resp, 25, 2) = "00" Then 'Autorización otorgada
                                sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = 10,pago_libre = 0,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta_pago where secuencial = @secuencial"
                                IngresaLog("[" & Now().ToString & "][" & sql & "][" & Mid(Replace(resp, "'", ""), 1, 26) & "|" & secuencia & "]")
                                ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_pago", Mid(Replace(resp, "'", ""), 1, 26), secuencia)
                                .Item("QA01-PAGO-LIBRE").InnerXml = "0"
                                jTellerCommon.addJTellerNodes(doc, 0, "", "S", "0")
                            Else
                                sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = 5,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta_pago where secuencial = @secuencial"
                                IngresaLog("[" & Now().ToString & "][" & sql & "][" & Mid(Replace(resp, "'", ""), 1, 26) & "|" & secuencia & "]")
                                ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_pago", Mid(Replace(resp, "'", ""), 1, 26), secuencia)
                                .Item("SECUENCIA").InnerXml = " "
                                jTellerCommon.addJTellerNodes(doc, 1, "PAGO NO ACEPTADO EN TELEFONICA", "N", "0")
                            End If
                        Else
                            If Mid(resp, 1, 5) = "ERROR" Then
                                sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = 10,pago_libre = 1,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta_pago where secuencial = @secuencial"
                                IngresaLog("[" & Now().ToString & "][" & sql & "][" & Replace(resp, "'", "") & "|" & secuencia & "]")
                                ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_pago", Replace(resp, "'", ""), secuencia)
                                .Item("QA01-PAGO-LIBRE").InnerXml = "1"
                                jTellerCommon.addJTellerNodes(doc, 0, "", "S", "0")
                            Else
                                sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = -2,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta_pago where secuencial = @secuencial"
                                IngresaLog("[" & Now().ToString & "][" & sql & "][" & Replace(resp, "'", "") & "|" & secuencia & "]")
                                ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_pago", Replace(resp, "'", ""), secuencia)
                                .Item("SECUENCIA").InnerXml = " "
                                jTellerCommon.addJTellerNodes(doc, 1, "PAGO NO ACEPTADO EN TELEFONICA", "N", "0")
                            End If
                        End If
                    ElseIf CDbl(tipo_proceso) = 2 Then
                        'PARA FACTURAS
                        If Mid(resp, 1, 5) <> "ERROR" And Mid(resp, 1, 3) = "043" Then
                            If Mid(resp, 4, 4) = "0000" Then 'Autorización otorgada
                                sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = 10,pago_libre = 0,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta_pago where secuencial = @secuencial"
                                IngresaLog("[" & Now().ToString & "][" & sql & "][" & Replace(resp, "'", "") & "|" & secuencia & "]")
                                ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_pago", Replace(resp, "'", ""), secuencia)
                                .Item("QA01-PAGO-LIBRE").InnerXml = "0"
                                jTellerCommon.addJTellerNodes(doc, 0, "", "S", "0")
                            Else
                                sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = -2,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta_pago where secuencial = @secuencial"
                                IngresaLog("[" & Now().ToString & "][" & sql & "][" & Replace(resp, "'", "") & "|" & secuencia & "]")
                                ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_pago", Replace(resp, "'", ""), secuencia)
                                .Item("SECUENCIA").InnerXml = " "
                                jTellerCommon.addJTellerNodes(doc, 1, "PAGO NO ACEPTADO EN TELEFONICA", "N", "0")
                            End If
                        Else
                            If Mid(resp, 1, 5) = "ERROR" Then
                                sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = 10,pago_libre = 1,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta_pago where secuencial = @secuencial"
                                IngresaLog("[" & Now().ToString & "][" & sql & "][" & Replace(resp, "'", "") & "|" & secuencia & "]")
                                ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_pago", Replace(resp, "'", ""), secuencia)
                                .Item("QA01-PAGO-LIBRE").InnerXml = "1"
                                jTellerCommon.addJTellerNodes(doc, 0, "", "S", "0")
                            Else
                                sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = -2,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta_pago where secuencial = @secuencial"
                                IngresaLog("[" & Now().ToString & "][" & sql & "][" & Replace(resp, "'", "") & "|" & secuencia & "]")
                                ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_pago", Replace(resp, "'", ""), secuencia)
                                .Item("SECUENCIA").InnerXml = " "
                                jTellerCommon.addJTellerNodes(doc, 1, "PAGO NO ACEPTADO EN TELEFONICA", "N", "0")
                            End If
                        End If
                    End If
                Else
                    .Item("QA01-PAGO-LIBRE").InnerXml = "1"
                    jTellerCommon.addJTellerNodes(doc, 1, "ERROR EN ENVIO DE PAGO A TELEFONICA", "N", "0")
                End If

                EnviaPagoTelefonica = doc.OuterXml
            Catch ex As Exception
                .Item("SECUENCIA").InnerXml = " "
                jTellerCommon.addJTellerNodes(doc, "1", ex.Message, "N", "0")

                EnviaPagoTelefonica = doc.OuterXml
            Finally
                cn_telefonica.Close()
                cmd.Dispose()
            End Try

        End With
    End Function

    Public Shared Function EnviaReversionTelefonica(ByVal xml As String) As String
        Dim doc As New XmlDocument
        Dim cadena As String
        Dim tamano_out As Long
        Dim tamano_in As Long
        Dim transaccion As String
        Dim hora As String
        Dim numero_tel As String
        Dim no_cuenta As String
        Dim valor_telefonica As String
        Dim numero_autorizacion As String
        Dim correlativo As String
        Dim observacion As String
        Dim validacion As String
        Dim objMQ As New MQ.MQSERIES
        Dim resp As String

        doc.LoadXml(xml)

        Dim rs As XmlNode = doc.ChildNodes.Item(1)
        Dim agencia, caja, secuencia, tipo_proceso, sql As String
        Dim hilo As Thread

        hora = FechaANSI(Now(), False)

        Dim cn_telefonica As New Sybase.Data.AseClient.AseConnection(ConfigurationSettings.AppSettings.Get("ConexionTelefonica"))
        Dim cmd As New Sybase.Data.AseClient.AseCommand

        transaccion = Trim(rs.Item("QN02-CAUSAS-TELEFONICA").InnerXml)
        numero_tel = Trim(rs.Item("QN08-NO.-DE-TELEFONO").InnerXml)
        no_cuenta = Trim(rs.Item("QA10-NO.-CUENTA-TELEFONICA").InnerXml)
        valor_telefonica = Trim(rs.Item("QN10-VALOR").InnerXml)
        numero_autorizacion = Trim(rs.Item("QN10-NUMERO-AUTORIZACION").InnerXml)
        secuencia = Trim(rs.Item("SECUENCIA").InnerXml)
        validacion = Trim(rs.Item("VALIDACION").InnerXml)

        agencia = doc.ChildNodes.Item(1).Attributes("agencia").InnerText
        caja = Mid(doc.ChildNodes.Item(1).Attributes("cajero").InnerText, 1, 4)

        If CDbl(transaccion) = 1 Or CDbl(transaccion) = 4 Then
            tipo_proceso = 1 'Recargas
        Else
            tipo_proceso = 2 'Facturas
        End If

        Try
            cmd.Connection = cn_telefonica

            If tipo_proceso = 1 Then
                'PARA RECARGAS
                cadena = Trim(secuencia) & "000" & relleno(100 - Len(Trim(secuencia) & "000"), " ") + "011305" + FechaANSI(Now(), True) + relleno(12 - Len(secuencia), "0") + Trim(secuencia) + "04-CALVARA" _
                    & relleno(15 - Len(Trim(numero_tel)), "0") & Trim(numero_tel) _
                    & relleno(13 - Len(Trim(FormatNumber(valor_telefonica, 2, TriState.False, TriState.False, TriState.False))), "0") & Trim(FormatNumber(valor_telefonica, 2, TriState.False, TriState.False, TriState.False)) _
                    & relleno(21, "0") & "0612" & relleno(6 - Len(Trim(numero_autorizacion)), "0") & Trim(numero_autorizacion) & relleno(12 - Len(Trim(secuencia)), "0") & Trim(secuencia)

            ElseIf tipo_proceso = 2 Then
                'PARA FACTURAS
                cadena = Trim(secuencia) & "000" & relleno(100 - Len(Trim(secuencia) & "000"), " ")

                If Trim(no_cuenta) = "0" Then
                    cadena = cadena & relleno(10 - Len(Trim(numero_tel)), "0") & Trim(numero_tel)
                Else
                    cadena = cadena & relleno(10 - Len(Trim(no_cuenta)), "0") & Trim(no_cuenta)
                End If

                cadena = cadena + "044" + Date.Now.ToString("yyyyMMddHHmmss")

                cadena = cadena + "04" + relleno(12 - Len(CantidadSinDecimales(Trim(valor_telefonica))), "0") + CantidadSinDecimales(Trim(valor_telefonica)) + relleno(4 - Len(Trim(caja)), "0") + Trim(caja)
            End If

            sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = -20,fecha_envio_reversa = GETDATE(),mensaje_envio_reversa = @mensaje_envio_reversa where secuencial = @secuencial"
            cmd.Parameters.Add("@mensaje_envio_reversa", Mid(cadena, 101, Len(cadena) - 100))
            cmd.Parameters.Add("@secuencial", CDec(secuencia))
            cn_telefonica.Open()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.RemoveAt(0)
            resp = objMQ.PutMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "TELEFONICA", Trim(secuencia) & "000", cadena)

            IngresaLog("[" & Now().ToString & "][MENSAJE|" & cadena & "][RESULTADO|" & resp & "]")

            If resp = "1" Then 'Mensaje enviado con exito
                Dim loop_tmp As Integer = 0
                resp = "-1"
                While loop_tmp < CDbl(ConfigurationSettings.AppSettings.Get("NoIntentosTelefonica")) And (resp = "-1" Or Mid(resp, 1, 5) = "ERROR")
                    Threading.Thread.Sleep(CDbl(ConfigurationSettings.AppSettings.Get("TiempoEsperaTelefonica")) * 1000)
                    resp = Mid(objMQ.GetMessage(ConfigurationSettings.AppSettings.Get("ConexionBDDMQ"), "TELEFONICA", secuencia & "000", tamano_in), 1, tamano_in)
                    loop_tmp = loop_tmp + 1
                End While

                hilo = Nothing

                If tipo_proceso = 1 Then
                    'PARA RECARGAS
                    If Mid(resp, 1, 5) <> "ERROR" Then
                        If Mid(resp, 19, 2) = "00" Then 'Autorización otorgada
                            sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = -10,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                            ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_reversa", Mid(resp.Replace("'", "").Replace(vbCrLf, ""), 10, 21), secuencia)
                            jTellerCommon.addJTellerNodes(doc, 0, "", "S", "0")
                        Else
                            If Mid(resp, 19, 2) <> "00" Then
                                If CBool(ConfigurationSettings.AppSettings.Get("AceptarReversosRechazadosporTelefonica")) Then
                                    sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = -10,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                                    ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_reversa", Mid(resp.Replace("'", "").Replace(vbCrLf, ""), 10, 21), secuencia)
                                    jTellerCommon.addJTellerNodes(doc, 0, "", "S", "0")
                                Else
                                    sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                                    ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_reversa", Mid(resp.Replace("'", "").Replace(vbCrLf, ""), 10, 21), secuencia)
                                    jTellerCommon.addJTellerNodes(doc, 1, "REVERSION NO ACEPTADA EN TELEFONICA", "N", "0")
                                End If
                            End If
                        End If
                    Else
                        If Mid(resp, 1, 5) = "ERROR" Then
                            sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = -10,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                            ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_reversa", Mid(resp.Replace("'", "").Replace(vbCrLf, ""), 10, 21), secuencia)
                            jTellerCommon.addJTellerNodes(doc, "0", "", "S", "0")
                        Else
                            If CBool(ConfigurationSettings.AppSettings.Get("AceptarReversosRechazadosporTelefonica")) Then
                                sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = -10,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                                ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_reversa", Mid(resp.Replace("'", "").Replace(vbCrLf, ""), 10, 21), secuencia)
                                jTellerCommon.addJTellerNodes(doc, 0, "", "S", "0")
                            Else
                                sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                                ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_reversa", Mid(resp.Replace("'", "").Replace(vbCrLf, ""), 10, 21), secuencia)
                                jTellerCommon.addJTellerNodes(doc, 1, "REVERSION NO ACEPTADA EN TELEFONICA", "N", "0")
                            End If
                        End If
                    End If
                ElseIf tipo_proceso = 2 Then
                    'PARA FACTURAS
                    If Mid(resp, 1, 5) <> "ERROR" And Mid(resp, 1, 3) = "045" Then
                        If Mid(resp, 4, 4) = "0000" Then 'Autorización otorgada
                            sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = -10,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                            ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_reversa", Mid(resp.Replace("'", "").Replace(vbCrLf, ""), 4, 4), secuencia)
                            jTellerCommon.addJTellerNodes(doc, "0", "", "S", "0")
                        Else
                            If Mid(resp, 4, 4) <> "0000" Then
                                If CBool(ConfigurationSettings.AppSettings.Get("AceptarReversosRechazadosporTelefonica")) Then
                                    sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = -10,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                                    ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_reversa", Mid(resp.Replace("'", "").Replace(vbCrLf, ""), 4, 4), secuencia)
                                    jTellerCommon.addJTellerNodes(doc, 0, "", "S", "0")
                                Else
                                    sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                                    ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_reversa", Mid(resp.Replace("'", "").Replace(vbCrLf, ""), 4, 4), secuencia)
                                    jTellerCommon.addJTellerNodes(doc, 1, "REVERSION NO ACEPTADA EN TELEFONICA", "N", "0")
                                End If
                            End If
                        End If
                    Else
                        If Mid(resp, 1, 5) = "ERROR" Then
                            sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = -10,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                            ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_reversa", Mid(resp.Replace("'", "").Replace(vbCrLf, ""), 4, 4), secuencia)
                            jTellerCommon.addJTellerNodes(doc, "0", "", "S", "0")
                        Else
                            If CBool(ConfigurationSettings.AppSettings.Get("AceptarReversosRechazadosporTelefonica")) Then
                                sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = -10,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                                ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_reversa", Mid(resp.Replace("'", "").Replace(vbCrLf, ""), 4, 4), secuencia)
                                jTellerCommon.addJTellerNodes(doc, 0, "", "S", "0")
                            Else
                                sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                                ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_reversa", Mid(resp.Replace("'", "").Replace(vbCrLf, ""), 4, 4), secuencia)
                                jTellerCommon.addJTellerNodes(doc, 1, "REVERSION NO ACEPTADA EN TELEFONICA", "N", "0")
                            End If
                        End If
                    End If
                End If
            Else
                sql = "UPDATE cob_remesas..bv_pagos_telefonica SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                ActualizaRespuesta(cmd, sql, "@mensaje_respuesta_reversa", Mid(resp.Replace("'", "").Replace(vbCrLf, ""), 4, 4), secuencia)

                jTellerCommon.addJTellerNodes(doc, 1, "ERROR EN ENVIO DE REVERSION A TELEFONICA", "N", "0")
            End If

            EnviaReversionTelefonica = doc.OuterXml
        Catch ex As Exception
            rs.Item("SECUENCIA").InnerXml = " "
            jTellerCommon.addJTellerNodes(doc, "1", ex.Message, "N", "0")
            EnviaReversionTelefonica = doc.OuterXml
        Finally
            cn_telefonica.Close()
            cmd.Dispose()
        End Try
    End Function

    Private Shared Sub ActualizaRespuesta(ByVal cmd As Sybase.Data.AseClient.AseCommand, ByVal sql As String, ByVal nombre_mensaje As String, ByVal mensaje As String, ByVal secuencial As String)
        cmd.Parameters.Clear()
        cmd.Parameters.Add(nombre_mensaje, mensaje)
        cmd.Parameters.Add("@secuencial", CDec(secuencial))
        cmd.CommandText = sql
        cmd.ExecuteNonQuery()
    End Sub

    Private Shared Function CantidadSinDecimales(ByVal cantidad As String) As String
        Dim i As Integer
        Dim no_decimales As Integer = 0
        Dim hay_ceros As Boolean = False
        Dim resultado As String = ""

        For i = 1 To Len(cantidad)
            If IsNumeric(Mid(cantidad, i, 1)) Then
                resultado = resultado + Mid(cantidad, i, 1)
                If hay_ceros Then no_decimales = no_decimales + 1
            ElseIf Mid(cantidad, i, 1) = "." Then
                hay_ceros = True
            End If
        Next

        resultado = resultado & relleno(2 - no_decimales, "0")

        CantidadSinDecimales = resultado
    End Function

    Private Shared Function CantidadConDecimales(ByVal cantidad As String) As String
        Dim resultado As String
        resultado = CantidadSinDecimales(cantidad)
        resultado = Mid(resultado, 1, Len(resultado) - 2) + "." + Mid(resultado, Len(resultado) - 1, Len(resultado))
        CantidadConDecimales = resultado
    End Function

    Private Shared Function relleno(ByVal no_veces As Integer, ByVal hilera As String) As String
        Dim i As Object
        Dim resultado As String = ""
        For i = 1 To no_veces
            resultado = resultado & hilera
        Next
        relleno = resultado
    End Function

    Private Shared Function IsNumeric(ByVal str As String) As Boolean
        Dim match As Match
        Dim regEx As New Regex("^\d+$")
        match = regEx.Match(str)

        If match.Success Then
            Return True
        Else

            Return False
        End If
    End Function

    Private Shared Sub IngresaLog(ByVal texto As String)
        Dim strFileName As String = ConfigurationSettings.AppSettings.Get("PathLogWS") + "telefonica" + Date.Now.ToString("yyyyMMdd") + ".txt"
        Dim sw As StreamWriter = Nothing
        Try
            sw = New StreamWriter(strFileName, True)
            sw.WriteLine(texto)
        Catch ex As Exception

        End Try
        'Close The File
        If Not sw Is Nothing Then sw.Close()
        sw = Nothing
    End Sub

    'Envia mensaje de correo electronico

    Private Shared Function SendMailDrameRix(ByVal NombreDestinatarios As String, ByVal EmailDestinatario As String, ByVal NombreCC As String, ByVal EmailCC As String, _
                          ByVal Asunto As String, ByVal Mensaje As String) As String

        Dim returnValue As String = String.Empty
        Dim request As String = String.Empty
        Dim respuesta As String = String.Empty

        Dim xmlDoc As System.Xml.XmlDocument = Nothing
        Dim objReader As TextReader = Nothing

        Dim CodigoError As Integer = 0
        Dim mensaje_respuesta As String = ""

        Dim TALLETRA As TALLETRA_ESB.DrameRix = New TALLETRA_ESB.DrameRix

        Try
            'construir peticion
            request &= "<Transaccion Codigo='92004' TipoMensaje='IN'>"
            request &= "<Canal>DrameRix</Canal>"
            request &= "<Usuario>wsPagosEnLinea</Usuario>"
            request &= "<Filial>0</Filial>"
            request &= "<Rol>0</Rol>"
            request &= "<RemoteIP>127.0.0.1</RemoteIP>"
            request &= "<Agencia>259</Agencia>"
            request &= "<NombresDestinatarios>" & NombreDestinatarios & "</NombresDestinatarios>"
            request &= "<Emails>" & EmailDestinatario & "</Emails>"
            request &= "<NombresCc>" & NombreCC & "</NombresCc>"
            request &= "<EmailsCc>" & EmailCC & "</EmailsCc>"
            request &= "<Prioridad>3</Prioridad>"
            request &= "<Asunto>" & Asunto & "</Asunto>"
            request &= "<Mensaje>" & Mensaje & "</Mensaje>"
            request &= "</Transaccion>"

            respuesta = TALLETRA.XMLIn(request)

            xmlDoc = New System.Xml.XmlDocument
            xmlDoc.LoadXml(respuesta)
            CodigoError = CInt(xmlDoc.SelectSingleNode("//Transaccion/CodigoError").InnerText)

            If (CodigoError = 0) Then
                Mensaje = "MENSAJE ENVIADO CON EXITO"
                returnValue &= String.Format("{0}^{1}", CodigoError, Mensaje)
            Else
                Mensaje = xmlDoc.SelectSingleNode("//Transaccion/MensajeError").InnerText
                returnValue &= String.Format("{0}^{1}", CodigoError, Mensaje)
            End If
        Catch ex As Exception
            If Not xmlDoc Is Nothing AndAlso Not xmlDoc.SelectSingleNode("//Transaccion/MensajeError") Is Nothing Then
                Mensaje = xmlDoc.SelectSingleNode("//Transaccion/MensajeError").InnerText
            Else
                Mensaje = ex.Message
            End If
            returnValue &= String.Format("{0}^{1}", CodigoError, Mensaje)
        End Try

        Return returnValue
    End Function

End Class
