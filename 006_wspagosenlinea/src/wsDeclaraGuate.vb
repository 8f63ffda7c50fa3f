' Handles the two steps of receiving a tax-form payment at a teller. ConsultaDeclaraGuate looks up
' the form through the DeclaraGuate proxy, online first and offline if that fails, and opens a
' control row in DGControlTransacciones_V2. It writes that row's sequence number into the
' request's SECUENCIAL node. PagoDeclaraGuate then reads that number back, sends the payment and
' records the outcome on the same row through ActualizarTransaccion. Both methods answer by adding
' result nodes to the incoming XML and returning it whole, so a failure comes back as an error
' message rather than an exception.
Imports System.Data.SqlClient

Public Class wsDeclaraGuate

#Region "Declarativa Guate"
    Public Shared Function ConsultaDeclaraGuate(ByVal jTellerXML As String) As String

        Dim oXML As New Xml.XmlDocument
        Dim result As String
        Dim resp As String
        Dim FechaFormateada As String
        Dim MarcaCaja, Codigo As String
        Dim oDeclaraGuate As New DeclaraGuate.DeclaraGuate()
        Dim rec As New DeclaraGuate.ConsultaDeclaraGuateData
        Dim SecuencialError As Integer = 0
        Dim Cajero, Agencia, codigotrans, SecuencialTr As String
        Dim numeroformulario, ErrorTransaccion, fechaultpago, vResult, NoContingencia As String
        Dim numeroMarcaCaja As Integer = 0
        Dim NumeroFormularioCaja, Mensaje As String
        NumeroFormularioCaja = ""
        Mensaje = ""
        ErrorTransaccion = ""

        Try
            oXML.LoadXml(jTellerXML)
            ' The payload is read from the document's second top-level node (index 1), so the
            ' request must have a node, such as an XML declaration, before the element that
            ' carries the code, agencia and cajero attributes.
            codigotrans = oXML.ChildNodes(1).Attributes("code").InnerText
            Agencia = oXML.ChildNodes(1).Attributes("agencia").InnerText
            ' Only the first four characters of the cajero attribute are kept. InsertarTransaccion
            ' later stores this value through an Integer parameter.
            Cajero = Mid(oXML.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)

            With oXML.ChildNodes.Item(1)
                Dim NodoOnlineOffLine As String
                Dim SecuencialTransaccion As Xml.XmlNode
                ' The node itself is kept, not its text, so the sequence number created below can
                ' be written into it for the later payment request.
                SecuencialTransaccion = .Item("SECUENCIAL")
                NodoOnlineOffLine = .Item("ONLINE-OFFLINE").InnerText
                numeroformulario = .Item("NUMERO-FORMULARIO").InnerXml
                NoContingencia = .Item("NUMERO-CONTINGENCIA").InnerText

                ' Opens the control row with state 20 and stores the raw request in it. A return
                ' of 0 means either the sequence number or the insert failed, and the request is
                ' refused before the form service is called.
                numeroMarcaCaja = InsertarTransaccion(numeroformulario, NoContingencia, Agencia, Cajero, jTellerXML)
                SecuencialTransaccion.InnerText = numeroMarcaCaja

                If numeroMarcaCaja = 0 Then
                    jTellerCommon.addJTellerNodes(oXML, 1, "ERROR registrando transaccion. Favor intentar nuevamente.", "N", "0")
                    Return oXML.OuterXml
                Else
                    'Realizar consulta
                    oDeclaraGuate.Timeout = 35000
                    Try
                        rec = oDeclaraGuate.ConsultaDeclaraGuate(numeroformulario)
                        NodoOnlineOffLine = "L"
                    Catch ex As Exception
                        NodoOnlineOffLine = "F"
                        rec = oDeclaraGuate.ConsultaDeclaraGuateFueradeLinea(numeroformulario, NoContingencia)
                    End Try

                    .Item("ONLINE-OFFLINE").InnerText = NodoOnlineOffLine
                    ' "." is the default cash mark. It is replaced only when the service reports
                    ' the form as already paid and the message can be parsed.
                    .Item("MARCA-DE-CAJA").InnerText = "."
                    ' An "ya fue pagado" reply is not final on its own. The form is first checked
                    ' for a payment already recorded in the teller system (ValidacionCajaDG), then
                    ' in the local control table (ValidacionDeclaraGuate), and a count above zero
                    ' in either refuses the payment. Both checks rethrow on failure, which lands
                    ' in the outer Catch.
                    If InStr(rec.Mensaje, "ya fue pagado") > 0 Then
                        SecuencialError = ValidacionCajaDG(numeroformulario, NoContingencia, Agencia)
                        If SecuencialError > 0 Then
                            jTellerCommon.addJTellerNodes(oXML, "1", "El formulario ya está Pagado y registrado en JTeller. No es posible recibir el pago", "N", "0")
                            Return oXML.OuterXml
                        End If
                        SecuencialError = ValidacionDeclaraGuate(numeroformulario, NoContingencia, Agencia)
                        If SecuencialError > 0 Then
                            jTellerCommon.addJTellerNodes(oXML, "1", "El formulario ya está Pagado. No es posible recibir el pago", "N", "0")
                            Return oXML.OuterXml
                        End If
                        'Buscar 
                        Try
                            ' The paid message is expected to be pipe-separated, with the cash
                            ' mark at index 1 and the form number at index 2. With fewer than
                            ' three fields, the IndexOutOfRange exception is caught below and
                            ' turned into an error reply.
                            Codigo = rec.Mensaje.Split("|")(1)
                            NumeroFormularioCaja = rec.Mensaje.Split("|")(2).ToString
                            .Item("MARCA-DE-CAJA").InnerText = Codigo
                            ' Only the request's form number is trimmed. A field from the message
                            ' with surrounding spaces would therefore count as a mismatch.
                            If numeroformulario.Trim <> NumeroFormularioCaja Then
                                jTellerCommon.addJTellerNodes(oXML, "1", "El numero de formulario registrado no coincide con el de caja.", "N", "0")
                                Return oXML.OuterXml
                            End If
                        Catch ex As Exception
                            common.writeToBULog("Error obteniendo MARCA DE CAJA. " & numeroformulario & " " & rec.Mensaje)
                            jTellerCommon.addJTellerNodes(oXML, 1, "ERROR obteniendo Marca Caja. Favor intentar nuevamente.", "N", "0")
                            Return oXML.OuterXml
                        End Try
                        Dim reg As DeclaraGuate.ConsultaDeclaraGuateData
                        ' If a local control row exists, its plan, amount, due date and account
                        ' replace the service data, and Codigo is forced to 0 so the normal
                        ' success path runs. If no row exists, rec keeps whatever Codigo the
                        ' service returned.
                        reg = BuscaPagoDeclaraGuateConsulta(numeroformulario, NoContingencia, Agencia)
                        If reg.Codigo = 0 Then 'Encontro el registro
                            rec.Codigo = 0
                            rec.fechamaximarecepcion = reg.fechamaximarecepcion
                            rec.Monto = reg.Monto
                            rec.plan = reg.plan
                            rec.CuentaAcreditar = reg.CuentaAcreditar
                            NodoOnlineOffLine = "L"
                        End If
                    End If


                    If rec.Codigo = 0 Then
                        result = ""
                        ' "{0:n}" uses the current culture's thousands separator and two decimals;
                        ' in en-US, 1234.5 shows as "1,234.50".
                        result = result & "Monto a cancelar: " + String.Format("{0:n}", rec.Monto) & vbCrLf
                        result = result & "Fecha máxima recepcion: " & FechaMaximaRecepcion(rec.fechamaximarecepcion) & vbCrLf

                        If NodoOnlineOffLine = "F" Then
                            result = result & "Tipo de transaccion: Fuera de línea"
                        Else
                            result = result & "Tipo de transaccion: En línea"
                        End If

                        ' PLAN, FECHA-MAXIMA-RECEP and QN10-VALOR are read back by
                        ' PagoDeclaraGuate. The date is sent as ddMMyyyy: FechaMaximaRecepcion
                        ' turns yyyyMMdd into dd/MM/yyyy, and the slashes are then removed.
                        .Item("PLAN").InnerText = CStr(rec.plan)
                        .Item("FECHA-MAXIMA-RECEP").InnerText = FechaMaximaRecepcion(rec.fechamaximarecepcion).Replace("/", "")
                        .Item("QN10-VALOR").InnerText = CStr(rec.Monto)

                        ' Account 0 maps to cause 75, and accounts 1 and 2 both map to 76. Any
                        ' other value leaves the CAUSA node as it arrived.
                        Select Case rec.CuentaAcreditar
                            Case 0
                                .Item("CAUSA").InnerText = "75"
                            Case 1
                                .Item("CAUSA").InnerText = "76"
                            Case 2
                                .Item("CAUSA").InnerText = "76"
                        End Select

                        ' Laid out as plan|dd/MM/yyyy|amount|account|message.
                        ' ActualizarTransaccion type 1 reads the first four fields by position.
                        ' The trailing message may hold more pipes, and it is stored whole.
                        vResult = CStr(rec.plan) + "|" + FechaMaximaRecepcion(rec.fechamaximarecepcion) + "|" + CStr(rec.Monto) + "|" + CStr(rec.CuentaAcreditar) + "|" + rec.Mensaje
                        ' The row is updated before the expiry check, so an expired form still has
                        ' its lookup data recorded.
                        ActualizarTransaccion(numeroMarcaCaja, 1, vResult)

                        FechaFormateada = FechaMaximaRecepcion(rec.fechamaximarecepcion)
                        ' Built from the dd/MM/yyyy string in year, month, day order. A blank or
                        ' malformed date makes CInt or the Date constructor throw, and the outer
                        ' Catch reports it.
                        Dim fecha As New Date(CInt(FechaFormateada.Split("/")(2)), CInt(FechaFormateada.Split("/")(1)), CInt(FechaFormateada.Split("/")(0)))
                        ' The comparison is strict, so a form whose last day is today is still
                        ' accepted.
                        If Today > fecha Then
                            jTellerCommon.addJTellerNodes(oXML, "1", "El formulario ya está caducado. No es posible recibir el pago", "N", "0")
                        Else
                            jTellerCommon.addJTellerNodes(oXML, "0", "", "S", result)
                        End If
                    Else
                        common.writeToBULog(String.Format("Error en consulta DeclaraGuate:{0}Formulario:{1}{0}Mensaje:{2}", vbCrLf, numeroformulario, rec.Mensaje))
                        jTellerCommon.addJTellerNodes(oXML, 1, "Respuesta SAT: " & vbCrLf & rec.Mensaje, "N", "0")
                    End If
                End If
            End With
        Catch ex As Exception
            ' Catches parse errors, missing nodes and the rethrown validation failures. The
            ' exception message is sent back to the teller.
            common.writeToBULog(String.Format("Error consulta DeclaraGuate: {0}Formulario:{1}{0}Error:{2}{0}Traza:{3}", vbCrLf, numeroformulario, ex.Message, ex.StackTrace))
            jTellerCommon.addJTellerNodes(oXML, 1, "ERROR:" & ex.Message, "N", "0")
        End Try
        Return oXML.OuterXml
    End Function
    ''' <summary>
    ''' Sends the payment for a form already looked up by ConsultaDeclaraGuate. The SECUENCIAL,
    ''' PLAN, QN10-VALOR and FECHA-MAXIMA-RECEP nodes are read as that method left them, and each
    ''' outcome is stored on the control row with a distinct type code of ActualizarTransaccion.
    ''' </summary>
    Public Shared Function PagoDeclaraGuate(ByVal jTellerXML As String) As String
        Dim oXML As New Xml.XmlDocument
        Dim result As String
        Dim numeroformulario As String
        Dim valor As String
        Dim causa As String
        Dim plan As String
        Dim fechamaxrecepcion As String
        Dim NoContingencia As String
        Dim Fechamaxima As String
        Dim oDeclaraGuate As New DeclaraGuate.DeclaraGuate()
        Dim rec As New DeclaraGuate.PagoDeclaraGuateCajaData
        Dim SecuencialTransaccion As Integer = 0
        Dim cmd As SqlCommand
        Dim Cajero As String
        Dim Agencia As String
        Dim TranBaam As String
        Dim AbRec As DeclaraGuate.PagoDeclaraGuateCajaData
        Dim MarcaCaja As String

        result = ""

        Try
            oXML.LoadXml(jTellerXML)
            Dim code As String = oXML.ChildNodes(1).Attributes("code").InnerText
            Agencia = oXML.ChildNodes(1).Attributes("agencia").InnerText
            Cajero = Mid(oXML.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)
            With oXML.ChildNodes.Item(1)
                Dim NodoOnlineOffLine As String
                ' This is the control-row sequence written by ConsultaDeclaraGuate. Every later
                ' ActualizarTransaccion call in this method updates that row.
                SecuencialTransaccion = CInt(.Item("SECUENCIAL").InnerText)
                NodoOnlineOffLine = .Item("ONLINE-OFFLINE").InnerText
                numeroformulario = .Item("NUMERO-FORMULARIO").InnerText
                valor = .Item("QN10-VALOR").InnerText
                plan = .Item("PLAN").InnerText
                ' Restores a leading zero that may be lost if the date travelled as a number.
                ' Seven digits dMMyyyy become ddMMyyyy, so the fixed Mid positions below still
                ' land on day, month and year.
                Fechamaxima = .Item("FECHA-MAXIMA-RECEP").InnerText.PadLeft(8, "0")
                fechamaxrecepcion = Mid(Fechamaxima, 1, 2) & "/" & Mid(Fechamaxima, 3, 2) & "/" & Mid(Fechamaxima, 5, 4)
                Dim vFecha As Date = New Date(CInt(fechamaxrecepcion.Split("/")(2)), CInt(fechamaxrecepcion.Split("/")(1)), CInt(fechamaxrecepcion.Split("/")(0)))
                ' The expiry is checked again here because time may pass between the lookup and
                ' the payment.
                If Today > vFecha Then
                    jTellerCommon.addJTellerNodes(oXML, "1", "El formulario ya está caducado. No es posible recibir el pago", "N", "0")
                    Return oXML.OuterXml
                End If
                oDeclaraGuate.Timeout = 30000
                Dim FechaEnvio As DateTime = Now
                ' The outgoing request is recorded (type 2) before the call. The row therefore
                ' shows a send time even if the call never returns.
                ActualizarTransaccion(SecuencialTransaccion, 2, jTellerXML)
                Try
                    ' Plan "2" goes through the contingency-number variant. Every other plan value
                    ' uses the AB call, which takes no contingency number.
                    If plan <> "2" Then
                        common.writeToBULog("Envio de transacción DeclaraGuate: " & numeroformulario)
                        rec = oDeclaraGuate.PagoDeclaraGuateCajaAB(numeroformulario, CDbl(valor), True, Cajero, TranBaam, Agencia)
                        common.writeToBULog("Respuesta de transacción DeclaraGuate: " & numeroformulario)
                    Else
                        common.writeToBULog("Envio de transacción DeclaraGuate: " & numeroformulario)
                        NoContingencia = .Item("NUMERO-CONTINGENCIA").InnerText
                        rec = oDeclaraGuate.PagoDeclaraGuateCajaPlanC(numeroformulario, NoContingencia, CDbl(valor), True, Cajero, TranBaam, Agencia)
                        common.writeToBULog("Respuesta de transacción DeclaraGuate: " & numeroformulario)
                    End If
                Catch ex As Exception
                    common.writeToBULog("Respuesta Error de transacción DeclaraGuate: " & numeroformulario)
                    common.writeToBULog(String.Format("Error pago DeclaraGuate: {0}Formulario:{1}{0}Error:{2}{0}Traza:{3}", vbCrLf, numeroformulario, ex.Message, ex.StackTrace))
                    ' A communication failure becomes Codigo -1 with a retry message. It then
                    ' takes the rejected path below (type 4, state -2) rather than the outer
                    ' Catch.
                    rec.Codigo = -1
                    rec.Mensaje = "Error en comunicacion con la SAT, favor intentar nuevamente."
                End Try

                ' Read here as well because it was set above only for plan "2", and the
                ' already-paid lookup below needs it for every plan.
                NoContingencia = .Item("NUMERO-CONTINGENCIA").InnerText

                ' A pipe-separated "ya fue pagado" message is treated as a success if a local
                ' control row exists. Its transaction number (field 1) and form number (field 2)
                ' are copied into rec so the success branch can use them.
                If InStr(rec.Mensaje, "ya fue pagado") > 0 Then
                    Dim NoTrans As String = ""
                    Dim Formulario As String = ""
                    Try
                        NoTrans = rec.Mensaje.Split("|")(1).ToString
                        Formulario = rec.Mensaje.Split("|")(2).ToString
                        If numeroformulario.Trim <> Formulario Then
                            jTellerCommon.addJTellerNodes(oXML, "1", "El numero de formulario registrado no coincide con el de caja. Favor intentar nuevamente.", "N", "0")
                            Return oXML.OuterXml
                        End If
                    Catch ex As Exception
                        common.writeToBULog("Error obteniendo MARCA DE CAJA. " & numeroformulario & " " & rec.Mensaje)
                        jTellerCommon.addJTellerNodes(oXML, 1, "ERROR obteniendo Marca Caja. Favor intentar nuevamente.", "N", "0")
                        Return oXML.OuterXml
                    End Try
                    'Buscar 
                    Dim reg As DeclaraGuate.PagoDeclaraGuateCajaData
                    reg = BuscaPagoDeclaraGuatePago(numeroformulario, NoContingencia, Agencia)
                    If reg.Codigo = 0 Then 'Encontro el registro
                        rec.Codigo = 0
                        rec.fechamaximarecepcion = reg.fechamaximarecepcion
                        rec.Monto = reg.Monto
                        rec.plan = reg.plan
                        rec.CuentaAcreditar = reg.CuentaAcreditar
                        rec.szNoTransaccion = NoTrans
                        rec.NumeroFormulario = Formulario
                        NodoOnlineOffLine = "L"
                    End If
                End If

                If rec.Codigo = 0 Then
                    ' Also covers a successful service reply whose form number differs from the
                    ' request. The row is closed with type 5 (state -99) and a message holding
                    ' both form numbers and the transaction number, and the teller gets an error.
                    If numeroformulario.Trim <> rec.NumeroFormulario Then
                        result = numeroformulario & "|" & rec.NumeroFormulario & "|" & rec.szNoTransaccion & "|" & "Transacción aceptada con éxito"
                        ActualizarTransaccion(SecuencialTransaccion, 5, result)
                        jTellerCommon.addJTellerNodes(oXML, "1", "El numero de formulario registrado en el pago no coincide con el de caja. Favor intente nuevamente realizar el pago del formulario.", "N", "0")
                        Return oXML.OuterXml
                    End If
                    ' The transaction number goes first because ActualizarTransaccion type 3
                    ' stores field 0 as NoTransaccion and sets state 0.
                    result = rec.szNoTransaccion & "|" & "Transacción aceptada con éxito"
                    ActualizarTransaccion(SecuencialTransaccion, 3, result)

                    Dim CuentaAcreditar As Integer = rec.CuentaAcreditar
                    Dim objConsulta As String
                    objConsulta = ""
                    objConsulta = objConsulta & "Transacción aceptada con éxito" & vbCrLf
                    objConsulta = objConsulta & "Marca de caja: " & rec.szNoTransaccion & vbCrLf
                    If NodoOnlineOffLine = "F" Then
                        objConsulta = objConsulta & "Tipo de transaccion: Fuera de línea"
                    Else
                        objConsulta = objConsulta & "Tipo de transaccion: En línea"
                    End If

                    MarcaCaja = rec.szNoTransaccion.ToString
                    .Item("MARCA-DE-CAJA").InnerText = MarcaCaja
                    jTellerCommon.addJTellerNodes(oXML, "0", "", "S", objConsulta)
                Else
                    ' A rejection or communication failure is stored with type 4 (state -2), and
                    ' the cash mark is reset to ".".
                    result = numeroformulario & "|" & rec.Mensaje
                    ActualizarTransaccion(SecuencialTransaccion, 4, result)
                    common.writeToBULog(String.Format("Error pago DeclaraGuate: {0}Formulario:{1}{0}Error:{2}{0}", vbCrLf, numeroformulario, rec.Mensaje))

                    MarcaCaja = "."
                    .Item("MARCA-DE-CAJA").InnerText = MarcaCaja
                    jTellerCommon.addJTellerNodes(oXML, 1, "Respuesta SAT:" & vbCrLf & rec.Mensaje, "N", "0")
                End If
            End With
        Catch ex As Exception
            ' If parsing failed before SECUENCIAL was read, SecuencialTransaccion is still 0, and
            ' this type 5 update targets secuencial 0. The reply here also includes the stack
            ' trace.
            result = numeroformulario & "|" & ex.Message
            ActualizarTransaccion(SecuencialTransaccion, 5, result)
            common.writeToBULog(String.Format("Error pago DeclaraGuate: {0}Formulario:{1}{0}Error:{2}{0}Traza:{3}", vbCrLf, numeroformulario, ex.Message, ex.StackTrace))
            jTellerCommon.addJTellerNodes(oXML, 1, "ERROR:" & ex.Message & vbCrLf & ex.StackTrace, "N", "0")
        End Try
        Return oXML.OuterXml
    End Function

#End Region

    ''' <summary>
    ''' Reorders a yyyyMMdd string into dd/MM/yyyy by fixed positions: characters 7–8 are the day,
    ''' 5–6 the month and 1–4 the year. Shorter input yields empty or partial parts, because Mid
    ''' does not throw past the end.
    ''' </summary>
    Private Shared Function FechaMaximaRecepcion(ByVal FechaMax As String) As String
        Dim Fecha As String
        Fecha = String.Format("{0}/{1}/{2}", Mid(FechaMax, 7, 2), Mid(FechaMax, 5, 2), Mid(FechaMax, 1, 4))
        Return Fecha
    End Function
    ''' <summary>
    ''' Runs psp_RegistroNuevaTransaccionDG. The transaction number, account and plan parameters are
    ''' sent only when NoTransaccion is given. Errors are logged and swallowed, so callers get no
    ''' failure signal.
    ''' </summary>
    Private Shared Sub RegistraPagoDeclaraGuate(ByVal NoFormulario As String, ByVal NoContingencia As String, ByVal FechaMaxima As String, ByVal FechaEnvio As DateTime, Optional ByVal NoTransaccion As String = Nothing, Optional ByVal CuentaAcreditar As Integer = 0, Optional ByVal NoPlan As Integer = 0, Optional ByVal Monto As Decimal = 0)
        Dim cn As New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("sqlServerCLARO"))
        Try
            Dim cmd As SqlCommand
            cn.Open()
            cmd = New SqlCommand("psp_RegistroNuevaTransaccionDG", cn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@i_NoFormulario", NoFormulario)
            cmd.Parameters.Add("@i_NoContingencia", NoContingencia)
            cmd.Parameters.Add("@i_FechaMaximaRecep", FechaMaxima)
            cmd.Parameters.Add("@i_FechaEnvio", FechaEnvio)
            cmd.Parameters.Add("@i_Monto", Monto)
            If NoTransaccion IsNot Nothing Then
                cmd.Parameters.Add("@i_NoTransaccion", NoTransaccion)
                cmd.Parameters.Add("@i_CuentaAcreditar", CuentaAcreditar)
                cmd.Parameters.Add("@i_NoPlan", NoPlan)
            End If
            cmd.ExecuteNonQuery()
            cn.Close()
            cn.Dispose()
        Catch ex As Exception
            common.writeToBULog("Error inserta DeclaraGuate: " & ex.Message & vbCrLf & ex.StackTrace)
        Finally
            cn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Reads the first row that psp_BuscaTransaccionDG_V2 returns for the form, contingency and
    ''' agency. Codigo 0 means found. Codigo 999, with a fixed message, means no row or a database
    ''' error.
    ''' </summary>
    Private Shared Function BuscaPagoDeclaraGuateConsulta(ByVal NoFormulario As String, ByVal NoContingencia As String, ByVal Agencia As Integer) As DeclaraGuate.ConsultaDeclaraGuateData
        Dim cn As New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("sqlServerCLARO"))
        Dim reg As New DeclaraGuate.ConsultaDeclaraGuateData
        Try
            Dim cmd As SqlCommand
            Dim dr As System.Data.SqlClient.SqlDataReader
            cn.Open()
            cmd = New SqlCommand("psp_BuscaTransaccionDG_V2", cn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@NoFormulario", NoFormulario)
            cmd.Parameters.Add("@NoContingencia", NoContingencia)
            cmd.Parameters.Add("@Agencia", Agencia)
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                reg.Codigo = 0
                ' Expects the stored date as dd/MM/yyyy text and rebuilds it as yyyyMMdd, the
                ' shape the form service returns. That lets callers pass it straight to
                ' FechaMaximaRecepcion.
                reg.fechamaximarecepcion = Mid(dr("FechaMaximaRecep"), 7, 4) & Mid(dr("FechaMaximaRecep"), 4, 2) & Mid(dr("FechaMaximaRecep"), 1, 2)
                reg.Monto = dr("Monto")
                reg.plan = dr("NoPlan")
                reg.CuentaAcreditar = CInt(dr("CuentaAAcreditar"))
            Else
                reg.Codigo = 999
                reg.Mensaje = "No se puede recuperar información"
            End If
            cn.Close()
            cn.Dispose()
            Return reg
        Catch ex As Exception
            common.writeToBULog("Error inserta DeclaraGuate: " & ex.Message & vbCrLf & ex.StackTrace)
            reg.Codigo = 999
            reg.Mensaje = "No se puede recuperar información"
            Return reg
        Finally
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Uses the same procedure as BuscaPagoDeclaraGuateConsulta but fills the payment record type.
    ''' The account is fixed at 0 and the transaction number left empty; PagoDeclaraGuate supplies
    ''' the transaction number from the service message.
    ''' </summary>
    Private Shared Function BuscaPagoDeclaraGuatePago(ByVal NoFormulario As String, ByVal NoContingencia As String, ByVal Agencia As Integer) As DeclaraGuate.PagoDeclaraGuateCajaData
        Dim reg As New DeclaraGuate.PagoDeclaraGuateCajaData
        Dim cn As New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("sqlServerCLARO"))
        Try
            Dim cmd As SqlCommand
            Dim dr As System.Data.SqlClient.SqlDataReader
            cn.Open()
            cmd = New SqlCommand("psp_BuscaTransaccionDG_V2", cn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@NoFormulario", NoFormulario)
            cmd.Parameters.Add("@NoContingencia", NoContingencia)
            cmd.Parameters.Add("@Agencia", Agencia)
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                reg.Codigo = 0
                reg.fechamaximarecepcion = Mid(dr("FechaMaximaRecep"), 7, 4) & Mid(dr("FechaMaximaRecep"), 4, 2) & Mid(dr("FechaMaximaRecep"), 1, 2)
                reg.Monto = dr("Monto")
                reg.plan = dr("NoPlan")
                reg.CuentaAcreditar = CInt("0")
                reg.szNoTransaccion = ""
            Else
                reg.Codigo = 999
                reg.Mensaje = "No se puede recuperar información"
            End If
            cn.Close()
            cn.Dispose()
            Return reg
        Catch ex As Exception
            common.writeToBULog("Error inserta DeclaraGuate: " & ex.Message & vbCrLf & ex.StackTrace)
            reg.Codigo = 999
            reg.Mensaje = "No se puede recuperar información"
            Return reg
        Finally
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the new row's sequence number, or 0 if the number or the insert could not be
    ''' obtained. ConsultaDeclaraGuate relies on 0 meaning failure.
    ''' </summary>
    Private Shared Function InsertarTransaccion(ByVal Formulario As String, ByVal Contingencia As String, _
                                           ByVal Agencia As Integer, ByVal Cajero As Integer, ByVal Mensaje As String) As Integer
        Dim cn As System.Data.SqlClient.SqlConnection
        Try
            Dim sql As String
            Dim cmd As System.Data.SqlClient.SqlCommand
            Dim Secuencial As Integer = 0
            sql = ""
            sql = sql & "insert into DGControlTransacciones_V2 (secuencial,agencia,cajero,estado,fecha,NoFormulario,NoContingencia,mensaje_envio_consulta) "
            sql = sql & "values(@i_secuencial,@i_agencia,@i_cajero,@i_estado,getdate(),@i_Formulario,@i_Contingencia,@i_Mensaje)"
            cn = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("sqlServerCLARO"))
            cn.Open()
            cmd = New SqlCommand(sql, cn)
            ' The number is taken from a separate sequence call on its own connection before this
            ' insert runs.
            Secuencial = GetSecuencial("DG")
            If Secuencial = 0 Then
                Return 0
            End If
            cmd.CommandType = CommandType.Text
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@i_secuencial", Secuencial)
            cmd.Parameters.Add("@i_agencia", Agencia)
            cmd.Parameters.Add("@i_cajero", Cajero)
            ' State 20 marks a row that has only been looked up. The payment updates later move it
            ' to 0, -2 or -99.
            cmd.Parameters.Add("@i_estado", 20)
            cmd.Parameters.Add("@i_Formulario", Formulario)
            cmd.Parameters.Add("@i_Contingencia", Contingencia)
            cmd.Parameters.Add("@i_Mensaje", Mensaje)
            cmd.ExecuteNonQuery()
            cn.Close()
            cn.Dispose()
            Return Secuencial
        Catch ex As Exception
            common.writeToBULog("Error inserta DeclaraGuate: " & ex.Message & vbCrLf & ex.StackTrace)
            Return 0
        Finally
            If cn IsNot Nothing Then cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Secuencial column of the first row from the GetSecuencial procedure for the
    ''' given service. With no rows, the result is 0. On an exception it logs and falls through, so
    ''' the Function returns its default of 0.
    ''' </summary>
    Private Shared Function GetSecuencial(ByVal Servicio As String) As Integer
        Dim cn As System.Data.SqlClient.SqlConnection
        Try
            Dim cmd As System.Data.SqlClient.SqlCommand
            Dim dr As System.Data.SqlClient.SqlDataReader
            Dim Secuencial As Integer = 0
            cn = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("sqlServerCLARO"))
            cn.Open()
            cmd = New SqlCommand("GetSecuencial", cn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@Servicio", Servicio)
            dr = cmd.ExecuteReader()
            If dr.HasRows Then
                dr.Read()
                Secuencial = dr("Secuencial")
            End If
            cn.Close()
            cn.Dispose()
            Return Secuencial
        Catch ex As Exception
            common.writeToBULog("Error GetSecuencial " & ex.Message & vbCrLf & ex.StackTrace)
        Finally
            If cn IsNot Nothing Then cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Type selects the update: 1 stores lookup data from a pipe-separated message, 2 stamps the
    ''' payment send, 3 sets state 0 with the cash mark, 4 sets state -2 and 5 sets state -99. The
    ''' last three also store the reply text. Returns Secuencial on success and 0 on failure.
    ''' </summary>
    Private Shared Function ActualizarTransaccion(ByVal Secuencial As Integer, ByVal Tipo As Integer, ByVal Mensaje As String) As Integer
        Dim sql As String = ""
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim cn As System.Data.SqlClient.SqlConnection
        Dim plan, fechavencimiento, monto, CuentaAcreditar, MarcaCaja As String
        Try
            Select Case Tipo
                Case 1
                    ' Fields 0–3 are plan, due date, amount and account, matching vResult in
                    ' ConsultaDeclaraGuate. The whole message is still stored as the lookup reply.
                    plan = Mensaje.Split("|")(0)
                    fechavencimiento = Mensaje.Split("|")(1)
                    monto = Mensaje.Split("|")(2)
                    CuentaAcreditar = Mensaje.Split("|")(3)
                    sql = "update DGControlTransacciones_V2 set NoPlan = @i_Plan, FechaMaximaRecep=@i_FechaVencimiento, Monto=@i_Monto, CuentaAAcreditar=@i_CuentaAcreditar,mensaje_respuesta_consulta=@i_MensajeRespuestaConsulta where secuencial = @i_secuencial"
                Case 2
                    sql = "update DGControlTransacciones_V2 set FechaEnvio=getdate(),HoraEnvio=getdate(),mensaje_envio_pago=@i_MensajeEnvioPago where secuencial=@i_secuencial"
                Case 3
                    ' Field 0 of the message is the transaction number, matching the result string
                    ' built on success in PagoDeclaraGuate.
                    MarcaCaja = Mensaje.Split("|")(0)
                    sql = "update DGControlTransacciones_V2 set estado = 0,NoTransaccion=@i_MarcaCaja, FechaRespuesta=getdate(),HoraRespuesta=getdate(),mensaje_respuesta_pago=@i_MensajeRespuestaPago where secuencial = @i_secuencial"
                Case 4
                    sql = "update DGControlTransacciones_V2 set estado = -2, FechaRespuesta=getdate(),HoraRespuesta=getdate(),mensaje_respuesta_pago=@i_MensajeRespuestaPago where secuencial = @i_secuencial"
                Case 5
                    sql = "update DGControlTransacciones_V2 set estado = -99, FechaRespuesta=getdate(),HoraRespuesta=getdate(),mensaje_respuesta_pago=@i_MensajeRespuestaPago where secuencial = @i_secuencial"
            End Select

            ' A Tipo outside 1–5 leaves sql empty, so ExecuteNonQuery throws. The Catch logs that
            ' and returns 0.
            cn = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("sqlServerCLARO"))
            cn.Open()
            cmd = New SqlCommand(sql, cn)
            cmd.CommandType = CommandType.Text
            cmd.Parameters.Clear()
            Select Case Tipo
                Case 1
                    ' Plan and account go through CInt and the amount through CDbl, so a
                    ' non-numeric field throws and is logged instead of updating the row.
                    cmd.Parameters.Add("@i_Plan", CInt(plan))
                    cmd.Parameters.Add("@i_FechaVencimiento", fechavencimiento)
                    cmd.Parameters.Add("@i_Monto", CDbl(monto))
                    cmd.Parameters.Add("@i_CuentaAcreditar", CInt(CuentaAcreditar))
                    cmd.Parameters.Add("@i_MensajeRespuestaConsulta", Mensaje)
                    cmd.Parameters.Add("@i_secuencial", Secuencial)
                Case 2
                    cmd.Parameters.Add("@i_MensajeEnvioPago", Mensaje)
                    cmd.Parameters.Add("@i_secuencial", Secuencial)
                Case 3
                    cmd.Parameters.Add("@i_MarcaCaja", MarcaCaja)
                    cmd.Parameters.Add("@i_MensajeRespuestaPago", Mensaje)
                    cmd.Parameters.Add("@i_secuencial", Secuencial)
                Case 4
                    cmd.Parameters.Add("@i_MensajeRespuestaPago", Mensaje)
                    cmd.Parameters.Add("@i_secuencial", Secuencial)
                Case 5
                    cmd.Parameters.Add("@i_MensajeRespuestaPago", Mensaje)
                    cmd.Parameters.Add("@i_secuencial", Secuencial)
            End Select
            cmd.ExecuteNonQuery()
            cn.Close()
            cn.Dispose()
            Return Secuencial
        Catch ex As Exception
            common.writeToBULog("Error actualizando registro DeclaraGuate secuencial" & Secuencial & ": " & ex.Message & vbCrLf & ex.StackTrace)
            Return 0
        Finally
            If cn IsNot Nothing Then cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Cantidad count from psp_ValidaTransaccionDG for the trimmed form and
    ''' contingency, or 0 with no rows. Errors are logged and rethrown, so the caller's Catch
    ''' decides the reply.
    ''' </summary>
    Private Shared Function ValidacionDeclaraGuate(ByVal NoFormulario As String, ByVal NoContingencia As String, ByVal Agencia As Integer) As Integer
        Dim cn As New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("sqlServerCLARO"))
        Try
            Dim secuencial As Integer
            Dim cmd As SqlCommand
            Dim dr As System.Data.SqlClient.SqlDataReader
            cn.Open()
            cmd = New SqlCommand("psp_ValidaTransaccionDG", cn)
            secuencial = 0
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@NoFormulario", NoFormulario.Trim)
            cmd.Parameters.Add("@NoContingencia", NoContingencia.Trim)
            cmd.Parameters.Add("@Agencia", Agencia)
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                secuencial = dr("Cantidad")
            End If
            cn.Close()
            cn.Dispose()
            Return secuencial
        Catch ex As Exception
            common.writeToBULog("Error Validacion Transaccion DeclaraGuate: " & ex.Message & vbCrLf & ex.StackTrace)
            Throw
        Finally
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The same count check as ValidacionDeclaraGuate, but it runs spValidaPagoDG over the ASE
    ''' client using a separate connection string. Errors are logged and rethrown.
    ''' </summary>
    Private Shared Function ValidacionCajaDG(ByVal NoFormulario As String, ByVal NoContingencia As String, ByVal Agencia As Integer) As Integer
        Dim secuencial As Integer
        Try
            Dim cmd As Sybase.Data.AseClient.AseCommand
            Dim cn As New Sybase.Data.AseClient.AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionJalleria"))
            Dim dr As Sybase.Data.AseClient.AseDataReader
            cn.Open()
            cmd = New Sybase.Data.AseClient.AseCommand("spValidaPagoDG", cn)
            secuencial = 0
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@NoFormulario", NoFormulario.Trim)
            cmd.Parameters.Add("@NoContingencia", NoContingencia.Trim)
            cmd.Parameters.Add("@Agencia", Agencia)
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                secuencial = dr("Cantidad")
            End If
            cn.Close()
            cn.Dispose()
            Return secuencial
        Catch ex As Exception
            common.writeToBULog("Error Consulta Transaccion Operada en Caja: " & ex.Message & vbCrLf & ex.StackTrace)
            Throw
        End Try
    End Function
End Class
