' Handles credit card bill payments for a teller system against a remote card service. Consulta
' looks up a card's holder, balance and minimum payment, Pago records and sends a payment, and
' Reversion undoes one. Each takes the teller's XML as a string, works on the second top-level
' node of that document, fills fields in it, appends the outcome through
' jTellerCommon.addJTellerNodes and returns the document's XML. Pago and Reversion also log each
' step in cob_remesas..bv_pagos_tarjeta_occidente, keyed by a sequence number that Pago writes
' into SECUENCIA. Reversion relies on the SECUENCIA, AUTORIZACION and ESTADO_ONOFF values that
' Pago put in its returned document, so a reversal must be built from that output.
Imports System.Xml
Imports System.Web.Services
Imports System.Configuration
Imports Sybase.Data.AseClient

Public Class wsTarjetaOccidente
    ''' <summary>
    ''' Numeric currency codes that match ISO 4217 (320 for the quetzal, 840 for the US dollar); the
    ''' value goes to the card service calls and, through CInt, into the moneda_pago column.
    ''' </summary>
    Enum Moneda
        Quetzales = 320
        Dolares = 840
    End Enum

    ''' <summary>
    ''' Checks a 16-character card number with the Luhn check digit. Digits at odd 1-based positions
    ''' 1 to 15 are doubled and their digits summed, digits at even positions 2 to 14 are added as
    ''' they are, and the resulting check digit must equal the 16th character. Any other length
    ''' returns False, and a non-digit character counts as 0 through Val.
    ''' </summary>
    Public Shared Function ValidaBin(ByVal tarjeta As String) As Boolean
        ' Declared as Object, so the arithmetic below is late bound and converted at run time.
        Dim i, ss, ne, Lr, mu, mul As Object
        If Len(tarjeta) <> 16 Then
            Return False
        End If
        Lr = 0
        ' i takes 15, 13, ..., 1; a doubled digit adds both its ones digit and its tens digit, so
        ' 7 doubles to 14 and adds 4 + 1 = 5.
        For i = 15 To 0 Step -2
            ne = Mid(tarjeta, i, 1)
            mu = Val(ne)
            mul = mu * 2
            ss = mul Mod 10
            Lr = Lr + ss
            Lr = Lr + Int(mul / 10)
        Next i
        For i = 14 To 2 Step -2
            ne = Mid(tarjeta, i, 1)
            mu = Val(ne)
            Lr = Lr + mu
        Next
        ' The check digit is (10 - sum mod 10) mod 10. For 4111111111111111 the doubled part gives
        ' 8 + 7 × 2 = 22 and the even positions add 7, so the sum is 29 and the expected digit is
        ' 1, which matches the last character.
        ss = Lr Mod 10
        If ss <> 0 Then
            Lr = 10 - ss
        Else
            Lr = 0
        End If
        ' Str puts a leading space before a non-negative number, so Trim is needed before
        ' comparing it with the single character.
        If Trim(Str(Lr)) = Mid(tarjeta, 16, 1) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Fills NOMBRE, TARJETA-ASTERISCO, QN11-SALDO-ANTERIOR and PAGO-MINIMO for the card in
    ''' QN16-NO.-DE-RECIBO-TARJETA, using the balance and minimum of the requested currency, and
    ''' returns the updated XML with a success ("0", "S") or failure ("1", "N") result appended.
    ''' </summary>
    Public Shared Function Consulta(ByVal jtellerxml As String, ByVal moneda As Moneda) As String
        Dim xmlDoc As New XmlDocument
        Dim strResult As String
        Dim TarjetaOccidente As ClienteTrjOcci.ClienteTrj
        Dim nodo, nodoSaldo As XmlNode
        Dim validacion As Boolean
        Dim mensaje As String

        ' Parsing happens before the Try, so malformed input propagates to the caller as an
        ' exception instead of becoming an error reply.
        xmlDoc.LoadXml(jtellerxml)

        ' The teller fields sit in the second top-level node; when the input starts with an XML
        ' declaration, that node is the root element.
        nodo = xmlDoc.ChildNodes.Item(1)
        Try
            'Validar Bin
            validacion = ValidaBin(Trim(nodo.Item("QN16-NO.-DE-RECIBO-TARJETA").InnerXml))

            nodo.Item("NOMBRE").InnerXml = " "
            TarjetaOccidente = New ClienteTrjOcci.ClienteTrj
            ' Masks all but characters 9 to 16 of the trimmed card number, so 4111222233334444
            ' becomes ********33334444.
            nodo.Item("TARJETA-ASTERISCO").InnerXml = "********" & Mid(Trim(nodo.Item("QN16-NO.-DE-RECIBO-TARJETA").InnerXml), 9, 8)
            Dim tarjeta As String
            tarjeta = Trim(nodo.Item("QN16-NO.-DE-RECIBO-TARJETA").InnerXml)
            ' strResult has no value before this call and is read afterwards as the service's XML
            ' reply; the credentials come from the UsuarioTarjOcc and ClaveTarjOcc settings.
            TarjetaOccidente.ConsultaTarjetaXML(ConfigurationSettings.AppSettings.Get("UsuarioTarjOcc"), ConfigurationSettings.AppSettings.Get("ClaveTarjOcc"), tarjeta, strResult)

            ' In VB a Nothing string also equals "", so no reply and an empty reply both land
            ' here. Amounts are zeroed, the name becomes N/D, and ValidaBin alone decides between
            ' result "0" (proceed with payment) and "1".
            If (strResult = "") Then
                nodo.Item("NOMBRE").InnerXml = "N/D"
                If (moneda = Moneda.Quetzales) Then
                    nodo.Item("QN11-SALDO-ANTERIOR").InnerXml = 0
                    nodo.Item("PAGO-MINIMO").InnerXml = 0
                ElseIf (moneda = Moneda.Dolares) Then
                    nodo.Item("QN11-SALDO-ANTERIOR").InnerXml = 0
                    nodo.Item("PAGO-MINIMO").InnerXml = 0
                End If

                If validacion Then
                    jTellerCommon.addJTellerNodes(xmlDoc, "0", "", "S", "TARJETA VALIDA, PROCEDA CON EL PAGO")
                Else
                    jTellerCommon.addJTellerNodes(xmlDoc, "1", "TARJETA NO PERTENECE A OCCIDENTE", "N", 0)
                End If

            Else
                Dim XMLSaldo As New XmlDocument
                XMLSaldo.LoadXml(strResult)
                ' The reply's first top-level node is expected to carry CodigoError,
                ' NombrePlastico, the Q and D balances and minimums, NoTarjeta and Mensaje.
                nodoSaldo = XMLSaldo.ChildNodes.Item(0)
                ' The CodigoError text is converted to a number for this comparison; non-numeric
                ' text throws and is answered by the catch.
                If nodoSaldo.Item("CodigoError").InnerXml() = 0 Then
                    nodo.Item("NOMBRE").InnerXml = nodoSaldo.Item("NombrePlastico").InnerXml
                    If (moneda = Moneda.Quetzales) Then
                        ' Two decimals with digit grouping turned off, so 1234.5 is written as
                        ' 1234.50 with no thousands separator; Pago later reads these fields back
                        ' with CDbl.
                        nodo.Item("QN11-SALDO-ANTERIOR").InnerXml = FormatNumber(nodoSaldo.Item("SaldoQ").InnerXml, 2, , , TriState.False)
                        nodo.Item("PAGO-MINIMO").InnerXml = FormatNumber(nodoSaldo.Item("PagoMinQ").InnerXml, 2, , , TriState.False)
                    ElseIf (moneda = Moneda.Dolares) Then
                        nodo.Item("QN11-SALDO-ANTERIOR").InnerXml = FormatNumber(nodoSaldo.Item("SaldoD").InnerXml, 2, , , TriState.False)
                        nodo.Item("PAGO-MINIMO").InnerXml = FormatNumber(nodoSaldo.Item("PagoMinD").InnerXml, 2, , , TriState.False)
                    End If
                    ' The formatted text is compared as a number, so a credit balance such as
                    ' -15.00 is shown as 0.
                    If nodo.Item("QN11-SALDO-ANTERIOR").InnerXml < 0 Then
                        nodo.Item("QN11-SALDO-ANTERIOR").InnerXml = 0
                    End If
                    ' The success message shows the figures for both currencies, whichever
                    ' currency was requested, using FormatNumber's default formatting for display.
                    mensaje = "No Tarjeta: " & nodoSaldo.Item("NoTarjeta").InnerXml & vbCrLf
                    mensaje = mensaje & "Cliente: " & nodoSaldo.Item("NombrePlastico").InnerXml & vbCrLf
                    mensaje = mensaje & "Saldo Quetzales: Q " & FormatNumber(nodoSaldo.Item("SaldoQ").InnerXml) & vbCrLf
                    mensaje = mensaje & "Pago Minimo Quetzales: Q " & FormatNumber(nodoSaldo.Item("PagoMinQ").InnerXml) & vbCrLf
                    mensaje = mensaje & "Saldo Dolares: $ " & FormatNumber(nodoSaldo.Item("SaldoD").InnerXml) & vbCrLf
                    mensaje = mensaje & "Pago Minimo Dolares: $ " & FormatNumber(nodoSaldo.Item("PagoMinD").InnerXml)
                    jTellerCommon.addJTellerNodes(xmlDoc, "0", "", "S", mensaje)
                Else
                    ' A non-zero CodigoError passes the service's Mensaje text through as the
                    ' failure reason.
                    jTellerCommon.addJTellerNodes(xmlDoc, "1", nodoSaldo.Item("Mensaje").InnerXml, "N", 0)
                End If
            End If
            Consulta = xmlDoc.OuterXml
        Catch ex As Exception
            ' Any failure blanks SECUENCIA and returns result "1" with the exception message,
            ' still inside the teller document.
            nodo.Item("SECUENCIA").InnerXml = " "
            jTellerCommon.addJTellerNodes(xmlDoc, "1", ex.Message, "N", "0")
            Consulta = xmlDoc.OuterXml
        End Try
    End Function

    ''' <summary>
    ''' Inserts a log row with estado 20 before sending the payment, then sends it through the card
    ''' service and updates the same row: estado 10 when accepted or when no reply came, -2 when
    ''' rejected. It marks the teller document with ESTADO_ONOFF and AUTORIZACION for a later
    ''' Reversion.
    ''' </summary>
    Public Shared Function Pago(ByVal jtellerxml As String, ByVal moneda As Moneda) As String
        Dim xmlDoc As New XmlDocument
        Dim nodo As XmlNode
        Dim TarjetaOccidente As ClienteTrjOcci.ClienteTrj
        Dim nodoRespuesta As XmlNode
        Dim strConsulta, strRespuestaPago, reversion As String
        Dim saldoD, saldoQ As String
        Dim PagoMinD, PagoMinQ As String

        Dim agencia, cajero As String
        Dim SecuenciaServicio As String
        Dim Tarjeta, NombreTarjeta, Efectivo, NoBoleta As String
        Dim Cheque_propio, Cheque_bancos, Cheque_exterior As String
        Dim ChequesOtros, otravia As String
        Dim cns As New AseConnection(ConfigurationSettings.AppSettings.Get("ConexionTarjetaOccidente"))
        Dim cmd As New AseCommand()

        xmlDoc.LoadXml(jtellerxml)

        nodo = xmlDoc.ChildNodes.Item(1)
        Try
            cmd.Connection = cns

            Tarjeta = Trim(nodo.Item("QN16-NO.-DE-RECIBO-TARJETA").InnerXml)
            NombreTarjeta = Trim(nodo.Item("NOMBRE").InnerXml)
            Efectivo = Trim(nodo.Item("EFECTIVO").InnerXml)
            Cheque_propio = Trim(nodo.Item("CHEQUE-PROPIO").InnerXml)
            Cheque_bancos = Trim(nodo.Item("CHEQUES-O-BANCOS").InnerXml)
            Cheque_exterior = Trim(nodo.Item("CHEQUES-DEL-EXTERIOR").InnerXml)
            ' The cheque amounts are combined into one figure for the service, so 100 + 50.5 + 0
            ' gives "150.5"; an empty or non-numeric field makes CDbl throw into the catch.
            ChequesOtros = CStr(CDbl(Cheque_propio) + CDbl(Cheque_bancos) + CDbl(Cheque_exterior))
            otravia = Trim(nodo.Item("QN10-VALOR").InnerXml)
            NoBoleta = Trim(nodo.Item("NO.-DE-BOLETA").InnerXml)
            cns.Open()
            ' Asks the stored procedure for the next sequence number of the 'TARJ OCCIDENTE'
            ' service. This number keys the log row and is returned in SECUENCIA so that Reversion
            ' can find the row again.
            cmd.CommandText = "declare @secuencia int exec @secuencia = cob_remesas..sp_actualiza_sec_servicio @i_servicio = 'TARJ OCCIDENTE' select @secuencia 'SECUENCIAL'"
            SecuenciaServicio = CStr(cmd.ExecuteScalar)
            nodo.Item("SECUENCIA").InnerXml = SecuenciaServicio

            ' Agency and cashier come from attributes of the same node; both are stored through
            ' CDbl, so they must be numeric.
            agencia = xmlDoc.ChildNodes(1).Attributes("agencia").InnerText
            cajero = xmlDoc.ChildNodes(1).Attributes("cajero").InnerText

            ' Balance and minimum go to the columns of the payment currency, and the other
            ' currency's columns get 0.
            If (moneda = Moneda.Quetzales) Then
                saldoQ = nodo.Item("QN11-SALDO-ANTERIOR").InnerXml
                PagoMinQ = nodo.Item("PAGO-MINIMO").InnerXml
                saldoD = 0
                PagoMinD = 0
            ElseIf (moneda = Moneda.Dolares) Then
                saldoD = nodo.Item("QN11-SALDO-ANTERIOR").InnerXml
                PagoMinD = nodo.Item("PAGO-MINIMO").InnerXml
                saldoQ = 0
                PagoMinQ = 0
            End If

            ' A semicolon-joined summary of the payment (card, currency, cash, cheques, agency,
            ' deposit slip), stored in mensaje_envio_pago.
            reversion = Tarjeta & ";" & moneda & ";" & Efectivo & ";" & ChequesOtros & ";" & agencia & ";" & NoBoleta


            ' The row is inserted with estado 20 before the service is called, so a payment whose
            ' call fails or throws still leaves a row in that state. total_operacion takes
            ' QN10-VALOR.
            strConsulta = "INSERT into cob_remesas..bv_pagos_tarjeta_occidente(secuencial,tarjeta,nombre,no_boleta,saldoQ,saldoD,pagoMQ,pagoMD,agencia,cajero,fecha_pago,moneda_pago,efectivo,cheques_banco,cheques_otros_bancos,cheques_exterior,total_operacion,estado,fecha_envio_pago,mensaje_envio_pago) " & _
                    "values(@secuencial,@tarjeta,@nombre,@no_boleta,@saldoQ,@saldoD,@pagoMQ,@pagoMD,@agencia,@cajero,getdate(),@moneda_pago,@efectivo,@cheques_banco,@cheques_otros_bancos,@cheques_exterior,@total_operacion,20,getdate(),@mensaje_envio_pago)"
            cmd.CommandText = strConsulta
            cmd.Parameters.Clear()
            cmd.Parameters.Add(New AseParameter("@secuencial", CDbl(SecuenciaServicio)))
            cmd.Parameters.Add(New AseParameter("@tarjeta", CStr(Tarjeta)))
            cmd.Parameters.Add(New AseParameter("@nombre", CStr(NombreTarjeta)))
            cmd.Parameters.Add(New AseParameter("@no_boleta", CStr(NoBoleta)))
            cmd.Parameters.Add(New AseParameter("@saldoQ", CDbl(saldoQ)))
            cmd.Parameters.Add(New AseParameter("@saldoD", CDbl(saldoD)))
            cmd.Parameters.Add(New AseParameter("@pagoMQ", CDbl(PagoMinQ)))
            cmd.Parameters.Add(New AseParameter("@pagoMD", CDbl(PagoMinD)))
            cmd.Parameters.Add(New AseParameter("@agencia", CDbl(agencia)))
            cmd.Parameters.Add(New AseParameter("@cajero", CDbl(cajero)))
            cmd.Parameters.Add(New AseParameter("@moneda_pago", CInt(moneda)))
            cmd.Parameters.Add(New AseParameter("@efectivo", CDbl(Efectivo)))
            cmd.Parameters.Add(New AseParameter("@cheques_banco", CDbl(Cheque_propio)))
            cmd.Parameters.Add(New AseParameter("@cheques_otros_bancos", CDbl(Cheque_bancos)))
            cmd.Parameters.Add(New AseParameter("@cheques_exterior", CDbl(Cheque_exterior)))
            cmd.Parameters.Add(New AseParameter("@total_operacion", CDbl(otravia)))
            cmd.Parameters.Add(New AseParameter("@mensaje_envio_pago", CStr(reversion)))
            cmd.ExecuteNonQuery()

            'Pago
            TarjetaOccidente = New ClienteTrjOcci.ClienteTrj

            ' strRespuestaPago is read afterwards as the service's XML reply; the current time,
            ' the agency and the deposit slip go with the payment.
            TarjetaOccidente.PagarTarjetaXML(ConfigurationSettings.AppSettings.Get("UsuarioTarjOcc"), ConfigurationSettings.AppSettings.Get("ClaveTarjOcc"), Tarjeta, moneda, Efectivo, ChequesOtros, Now, agencia, NoBoleta, strRespuestaPago)

            ' With no reply the teller is still told the payment succeeded: ESTADO_ONOFF becomes
            ' 1, and the row is set to estado 10, tipo_pago 1 and authorization '0'.
            If (strRespuestaPago = "") Then
                nodo.Item("ESTADO_ONOFF").InnerXml = 1
                strConsulta = "UPDATE cob_remesas..bv_pagos_tarjeta_occidente SET estado = 10,tipo_pago=1,fecha_respuesta_pago = GETDATE(),no_autorizacion = '0',mensaje_respuesta_pago = 'OFFLINE' where secuencial = @secuencial"
                cmd.CommandText = strConsulta
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New AseParameter("@secuencial", CDbl(SecuenciaServicio)))
                cmd.ExecuteNonQuery()
                jTellerCommon.addJTellerNodes(xmlDoc, 0, "", "S", "0")
            Else
                ' ESTADO_ONOFF 0 marks an answered call; Reversion uses this value to decide what
                ' an unanswered reversal means.
                nodo.Item("ESTADO_ONOFF").InnerXml = 0
                Dim XMLRespuestaPago As New XmlDocument
                XMLRespuestaPago.LoadXml(strRespuestaPago)
                nodoRespuesta = XMLRespuestaPago.ChildNodes.Item(0)

                ' Accepted: the authorization goes into AUTORIZACION for Reversion, and into the
                ' row together with tipo_pago 0 and estado 10.
                If nodoRespuesta.Item("CodigoError").InnerXml() = 0 Then
                    nodo.Item("AUTORIZACION").InnerXml = nodoRespuesta.Item("Autorizacion").InnerXml
                    strConsulta = "UPDATE cob_remesas..bv_pagos_tarjeta_occidente SET estado = 10,tipo_pago=0,fecha_respuesta_pago = GETDATE(),no_autorizacion = @no_autorizacion,mensaje_respuesta_pago = @mensaje_respuesta_pago where secuencial = @secuencial"
                    cmd.CommandText = strConsulta
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New AseParameter("@no_autorizacion", nodoRespuesta.Item("Autorizacion").InnerXml))
                    cmd.Parameters.Add(New AseParameter("@mensaje_respuesta_pago", nodoRespuesta.Item("Mensaje").InnerXml))
                    cmd.Parameters.Add(New AseParameter("@secuencial", CDbl(SecuenciaServicio)))
                    cmd.ExecuteNonQuery()

                    jTellerCommon.addJTellerNodes(xmlDoc, 0, "", "S", "0")
                Else
                    ' Rejected: the row gets estado -2 with the service's message, while the
                    ' teller sees only PAGO NO ACEPTADO.
                    strConsulta = "UPDATE cob_remesas..bv_pagos_tarjeta_occidente SET estado = -2,fecha_respuesta_pago = GETDATE(),mensaje_respuesta_pago = @mensaje_respuesta_pago where secuencial = @secuencial"
                    cmd.CommandText = strConsulta
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New AseParameter("@mensaje_respuesta_pago", nodoRespuesta.Item("Mensaje").InnerXml))
                    cmd.Parameters.Add(New AseParameter("@secuencial", CDbl(SecuenciaServicio)))
                    cmd.ExecuteNonQuery()
                    jTellerCommon.addJTellerNodes(xmlDoc, 1, "PAGO NO ACEPTADO", "N", "0")
                End If
            End If
            Pago = xmlDoc.OuterXml
        Catch ex As Exception
            ' Errors after the sequence was assigned also blank SECUENCIA, so the returned
            ' document carries no sequence for a reversal.
            nodo.Item("SECUENCIA").InnerXml = " "
            jTellerCommon.addJTellerNodes(xmlDoc, "1", ex.Message, "N", "0")
            Pago = xmlDoc.OuterXml
        Finally
            ' Runs on every exit path, including errors, so the connection opened for the sequence
            ' and the log is closed.
            cns.Close()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reverses a payment logged by Pago, using the SECUENCIA, AUTORIZACION and ESTADO_ONOFF fields
    ''' that Pago wrote. The row goes to estado -20 before the service call, then to -10 when
    ''' reversed, or to 0 when the reversal is refused or goes unanswered for an online payment.
    ''' </summary>
    Public Shared Function Reversion(ByVal jtellerxml As String, ByVal moneda As Moneda) As String
        Dim xmlDoc As New XmlDocument
        Dim nodo As XmlNode
        Dim TarjetaOccidente As ClienteTrjOcci.ClienteTrj
        Dim nodoSaldo As XmlNode
        Dim strRespuestaReversion, strConsulta, strReversion As String
        Dim Tarjeta, Efectivo, NoBoleta As String
        Dim Cheque_propio, Cheque_bancos, Cheque_exterior As String
        Dim ChequesOtros, Otravia As String
        Dim SecuenciaServicio, NoAutorizacion, agencia, cajero As String
        Dim saldoD, saldoQ, NombreTarjeta, OfflineONOFF As String
        Dim PagoMinD, PagoMinQ As String
        Dim cns As New AseConnection(ConfigurationSettings.AppSettings.Get("ConexionTarjetaOccidente"))
        Dim cmd As New AseCommand()

        xmlDoc.LoadXml(jtellerxml)
        nodo = xmlDoc.ChildNodes.Item(1)
        Try
            cmd.Connection = cns
            Tarjeta = Trim(nodo.Item("QN16-NO.-DE-RECIBO-TARJETA").InnerXml)
            NombreTarjeta = Trim(nodo.Item("NOMBRE").InnerXml)
            Efectivo = Trim(nodo.Item("EFECTIVO").InnerXml)
            Cheque_propio = Trim(nodo.Item("CHEQUE-PROPIO").InnerXml)
            Cheque_bancos = Trim(nodo.Item("CHEQUES-O-BANCOS").InnerXml)
            Cheque_exterior = Trim(nodo.Item("CHEQUES-DEL-EXTERIOR").InnerXml)
            ChequesOtros = CStr(CDbl(Cheque_propio) + CDbl(Cheque_bancos) + CDbl(Cheque_exterior))
            otravia = Trim(nodo.Item("QN10-VALOR").InnerXml)
            NoBoleta = Trim(nodo.Item("NO.-DE-BOLETA").InnerXml)
            NoAutorizacion = Trim(nodo.Item("AUTORIZACION").InnerXml)
            ' After a failed Pago, SECUENCIA holds a single space, which is trimmed to empty here,
            ' so CDbl below throws and the catch answers with the error.
            SecuenciaServicio = Trim(nodo.Item("SECUENCIA").InnerXml)
            OfflineONOFF = nodo.Item("ESTADO_ONOFF").InnerXml


            agencia = xmlDoc.ChildNodes(1).Attributes("agencia").InnerText
            cajero = xmlDoc.ChildNodes(1).Attributes("cajero").InnerText

            If (moneda = Moneda.Quetzales) Then
                saldoQ = nodo.Item("QN11-SALDO-ANTERIOR").InnerXml
                PagoMinQ = nodo.Item("PAGO-MINIMO").InnerXml
                saldoD = 0
                PagoMinD = 0
            ElseIf (moneda = Moneda.Dolares) Then
                saldoD = nodo.Item("QN11-SALDO-ANTERIOR").InnerXml
                PagoMinD = nodo.Item("PAGO-MINIMO").InnerXml
                saldoQ = 0
                PagoMinQ = 0
            End If

            ' The same summary as Pago's, with the authorization number appended, stored in
            ' mensaje_envio_reversa.
            strReversion = Tarjeta & ";" & moneda & ";" & Efectivo & ";" & ChequesOtros & ";" & agencia & ";" & NoBoleta & ";" & NoAutorizacion

            ' The row is marked estado -20 before the service is contacted, so an interrupted
            ' reversal stays visible in the table.
            strConsulta = "UPDATE cob_remesas..bv_pagos_tarjeta_occidente SET estado = -20,fecha_envio_reversa = GETDATE(),mensaje_envio_reversa = @mensaje_envio_reversa where secuencial = @secuencial"
            cns.Open()
            cmd.CommandText = strConsulta
            cmd.Parameters.Clear()
            cmd.Parameters.Add(New AseParameter("@mensaje_envio_reversa", strReversion))
            cmd.Parameters.Add(New AseParameter("@secuencial", CDbl(SecuenciaServicio)))
            cmd.ExecuteNonQuery()

            'Reversion
            TarjetaOccidente = New ClienteTrjOcci.ClienteTrj

            TarjetaOccidente.ReversarPagoTarjetaXML(ConfigurationSettings.AppSettings.Get("UsuarioTarjOcc"), ConfigurationSettings.AppSettings.Get("ClaveTarjOcc"), Tarjeta, moneda, Efectivo, ChequesOtros, Now, agencia, NoAutorizacion, NoBoleta, strRespuestaReversion)

            ' The ESTADO_ONOFF text is compared as a number. An unanswered reversal of an online
            ' payment (0) is refused and the row is set to 0, while for a payment recorded offline
            ' (1) it counts as reversed with estado -10. These Returns exit inside the Try, so
            ' Finally still closes the connection.
            If (strRespuestaReversion = "") And (OfflineONOFF = 0) Then
                strConsulta = "UPDATE cob_remesas..bv_pagos_tarjeta_occidente SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = 'OFFLINE' where secuencial = @secuencial"
                cmd.CommandText = strConsulta
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New AseParameter("@secuencial", CDbl(SecuenciaServicio)))
                cmd.ExecuteNonQuery()
                jTellerCommon.addJTellerNodes(xmlDoc, 1, "REVERSION NO ACEPTADA POR PROBLEMA DE COMUNICACION CON OCCIDENTE", "N", "0")
                Return xmlDoc.OuterXml
            ElseIf (strRespuestaReversion = "") And (OfflineONOFF = 1) Then
                strConsulta = "UPDATE cob_remesas..bv_pagos_tarjeta_occidente SET estado = -10,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = 'OFFLINE' where secuencial = @secuencial"
                cmd.CommandText = strConsulta
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New AseParameter("@secuencial", CDbl(SecuenciaServicio)))
                cmd.ExecuteNonQuery()
                jTellerCommon.addJTellerNodes(xmlDoc, 0, "", "S", "0")
                Return xmlDoc.OuterXml
            End If

            ' An empty reply reaches this point only when ESTADO_ONOFF is neither 0 nor 1; parsing
            ' then throws and the catch answers.
            Dim XMLRespuestaReversa As New XmlDocument
            XMLRespuestaReversa.LoadXml(strRespuestaReversion)
            nodoSaldo = XMLRespuestaReversa.ChildNodes.Item(0)
            ' CodigoError 0 sets estado -10 and reports success; any other code sets estado 0 and
            ' reports REVERSION NO ACEPTADA. Both paths store the service's Mensaje.
            If nodoSaldo.Item("CodigoError").InnerXml() = 0 Then
                strConsulta = "UPDATE cob_remesas..bv_pagos_tarjeta_occidente SET estado = -10,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                cmd.CommandText = strConsulta
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New AseParameter("@mensaje_respuesta_reversa", nodoSaldo.Item("Mensaje").InnerXml))
                cmd.Parameters.Add(New AseParameter("@secuencial", CDbl(SecuenciaServicio)))
                cmd.ExecuteNonQuery()

                jTellerCommon.addJTellerNodes(xmlDoc, "0", "", "S", "0")
            Else
                strConsulta = "UPDATE cob_remesas..bv_pagos_tarjeta_occidente SET estado = 0,fecha_respuesta_reversa = GETDATE(),mensaje_respuesta_reversa = @mensaje_respuesta_reversa where secuencial = @secuencial"
                cmd.CommandText = strConsulta
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New AseParameter("@mensaje_respuesta_reversa", nodoSaldo.Item("Mensaje").InnerXml))
                cmd.Parameters.Add(New AseParameter("@secuencial", CDbl(SecuenciaServicio)))
                cmd.ExecuteNonQuery()
                jTellerCommon.addJTellerNodes(xmlDoc, 1, "REVERSION NO ACEPTADA", "N", "0")

            End If
            Reversion = xmlDoc.OuterXml
        Catch ex As Exception
            ' As in Pago, errors blank SECUENCIA and return result "1" with the exception message.
            nodo.Item("SECUENCIA").InnerXml = " "
            jTellerCommon.addJTellerNodes(xmlDoc, "1", ex.Message, "N", "0")
            Reversion = xmlDoc.OuterXml
        Finally
            cns.Close()
            cmd.Dispose()
        End Try
    End Function

End Class
