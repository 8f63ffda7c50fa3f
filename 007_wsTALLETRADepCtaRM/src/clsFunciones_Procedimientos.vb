Imports Sybase.Data.AseClient
Imports System.Data.SqlClient
Imports TALLETRA.Escritorio.Contraseña
Imports System.Net.Mail

''' <summary>
''' Builds and logs the outgoing response XML and runs the stored procedures behind an
''' account-deposit remittance flow: validating the caller, looking up an account, getting a
''' sequence number, posting the payment, checking client limits and verifying the client. Each ASE
''' call follows the same order: name the procedure, add parameters, execute against "cob_remesas",
''' then read the output tables or output parameters. fnGeneraXmlSalida fills the template from
''' fnInicializaXmlSalida and hands the result to FN_Almacena_Bitacora, which inserts or updates a
''' log row depending on the id it receives. Every failure path is routed to
''' PG_GRABAR_EN_LOG_ERROR_MAIL, and the method then returns a neutral value (False, Nothing or
''' "-1|") instead of rethrowing.
''' </summary>
Public Class clsFunciones_Procedimientos
    Public Function fnGeneraXmlSalida(Optional codTran As String = "", Optional user As String = "", Optional pass As String = "", Optional channel As String = "", Optional cashier As String = "", Optional subsidiary As String = "", Optional agent As String = "", Optional paisOrigen As String = "", Optional idremittance As String = "", Optional numeroCuenta As String = "", Optional montoPagar As String = "", Optional montoOrigen As String = "", Optional tasaCambio As String = "", Optional docIdentificacion As String = "", Optional nombreCuenta As String = "", Optional tipoCuenta As String = "", Optional codRespuesta As String = "", Optional mensajeRespuesta As String = "", Optional metodo As String = "", Optional idBitacora As Integer = 0) As String
        Dim xmlSalida As String
        ' The template must be loaded first because each Replace below looks for a %token% that
        ' exists only in this string; token names are case-sensitive and must match
        ' fnInicializaXmlSalida exactly.
        xmlSalida = fnInicializaXmlSalida()

        Try
            ' SecurityElement.Escape turns the five XML-special characters into entities, so a
            ' value such as "A&B" is inserted as "A&amp;B" and cannot break the element structure.
            ' Optional arguments left at "" make the element empty, for example
            ' <message></message>.
            xmlSalida = xmlSalida.Replace("%codtran%", System.Security.SecurityElement.Escape(codTran))
            xmlSalida = xmlSalida.Replace("%user%", System.Security.SecurityElement.Escape(user))
            xmlSalida = xmlSalida.Replace("%pass%", System.Security.SecurityElement.Escape(pass))
            xmlSalida = xmlSalida.Replace("%channel%", System.Security.SecurityElement.Escape(channel))
            xmlSalida = xmlSalida.Replace("%cashier%", System.Security.SecurityElement.Escape(cashier))
            xmlSalida = xmlSalida.Replace("%subsidiary%", System.Security.SecurityElement.Escape(subsidiary))
            xmlSalida = xmlSalida.Replace("%agentid%", System.Security.SecurityElement.Escape(agent))
            xmlSalida = xmlSalida.Replace("%paisorigen%", System.Security.SecurityElement.Escape(paisOrigen))
            xmlSalida = xmlSalida.Replace("%idremittance%", System.Security.SecurityElement.Escape(idremittance))
            xmlSalida = xmlSalida.Replace("%numeroCuenta%", System.Security.SecurityElement.Escape(numeroCuenta))
            xmlSalida = xmlSalida.Replace("%montoPagar%", System.Security.SecurityElement.Escape(montoPagar))
            xmlSalida = xmlSalida.Replace("%montoOrigen%", System.Security.SecurityElement.Escape(montoOrigen))
            xmlSalida = xmlSalida.Replace("%tasaCambio%", System.Security.SecurityElement.Escape(tasaCambio))
            xmlSalida = xmlSalida.Replace("%docIdentificacion%", System.Security.SecurityElement.Escape(docIdentificacion))
            xmlSalida = xmlSalida.Replace("%nombreCuenta%", System.Security.SecurityElement.Escape(nombreCuenta))
            xmlSalida = xmlSalida.Replace("%tipoCuenta%", System.Security.SecurityElement.Escape(tipoCuenta))
            xmlSalida = xmlSalida.Replace("%codResp%", System.Security.SecurityElement.Escape(codRespuesta))
            xmlSalida = xmlSalida.Replace("%mensajeResp%", System.Security.SecurityElement.Escape(mensajeRespuesta))
            ' Logging happens only after every token is replaced, so the stored text matches what
            ' is returned. With idBitacora 0 a new log row is inserted; with a non-zero id the
            ' existing row receives this XML as its output text.
            FN_Almacena_Bitacora(metodo, idremittance, xmlSalida, idBitacora)
        Catch ex As Exception
            ' If escaping, replacing or logging throws, the error is mailed and the partially
            ' filled string is still returned below.
            PG_GRABAR_EN_LOG_ERROR_MAIL("", ex)
        End Try

        Return xmlSalida
    End Function
    ''' <summary>
    ''' Returns the fixed response layout with %token% placeholders. The root carries the
    ''' transaction code and TipoMensaje="OUT", followed by authenticate, payer, client,
    ''' response-code and message sections. The string is rebuilt on every call, so
    ''' fnGeneraXmlSalida never modifies a shared copy.
    ''' </summary>
    Private Function fnInicializaXmlSalida() As String
        Dim xmlBase As String

        xmlBase = "<Transaccion Codigo =""%codtran%"" TipoMensaje=""OUT"">"
        xmlBase &= "<authenticate>"
        xmlBase &= "<user>%user%</user>"
        xmlBase &= "<pass>%pass%</pass>"
        xmlBase &= "</authenticate>"
        xmlBase &= "<payer>"
        xmlBase &= "<channel>%channel%</channel>"
        xmlBase &= "<cashier>%cashier%</cashier>"
        xmlBase &= "<subsidiary>%subsidiary%</subsidiary>"
        xmlBase &= "<agentid>%agentid%</agentid>"
        xmlBase &= "<origincountry>%paisorigen%</origincountry>"
        xmlBase &= "<idremittance>%idremittance%</idremittance>"
        xmlBase &= "</payer>"
        xmlBase &= "<client>"
        xmlBase &= "<account-number>%numeroCuenta%</account-number>"
        xmlBase &= "<amount-to-pay>%montoPagar%</amount-to-pay>"
        xmlBase &= "<amount-origin>%montoOrigen%</amount-origin>"
        xmlBase &= "<exchange-rate>%tasaCambio%</exchange-rate>"
        xmlBase &= "<identification>%docIdentificacion%</identification>"
        xmlBase &= "<account-name>%nombreCuenta%</account-name>"
        ' Two tab characters are appended here, so they appear as whitespace text between
        ' </account-type> and </client> in every generated document.
        xmlBase &= "<account-type>%tipoCuenta%</account-type>" & vbTab & vbTab
        xmlBase &= "</client>"
        xmlBase &= "<response-code>%codResp%</response-code>"
        xmlBase &= "<message>%mensajeResp%</message>"
        xmlBase &= "</Transaccion>"


        Return xmlBase
    End Function
    ''' <summary>
    ''' Chooses between inserting and updating a log row in sp_rm_gestiona_cws based on o_id. When
    ''' o_id is 0, operation INS/IC stores the XML as the entry text along with the method and
    ''' remittance id, and writes the new row id back into o_id through ByRef. Otherwise, operation
    ''' MOD/MA stores the XML as the output text of row o_id. The result is True when the procedure
    ''' ran without an exception and False after one is mailed.
    ''' </summary>
    Public Function FN_Almacena_Bitacora(ByVal parMetodo As String, ByVal id_remesa As String, ByVal xml As String, ByRef o_id As Integer) As Boolean
        Dim intResultado As Integer = 0
        If o_id = 0 Then
            Try
                Dim objDatosAse As New CLS_DATOS_ASE
                objDatosAse.PG_EstablecerProcedimientoAlmacenado("sp_rm_gestiona_cws", False)
                objDatosAse.PG_AgregarParametroEntrada("@i_op", AseDbType.Char, "INS")
                objDatosAse.PG_AgregarParametroEntrada("@i_sub_op", AseDbType.Char, "IC")
                objDatosAse.PG_AgregarParametroEntrada("@i_metodo_vhr", AseDbType.VarChar, parMetodo)
                objDatosAse.PG_AgregarParametroEntrada("@i_xml_ent", AseDbType.VarChar, xml)
                objDatosAse.PG_AgregarParametroEntrada("@i_id_remesa", AseDbType.VarChar, id_remesa)
                objDatosAse.PG_AgregarParametroSalida("@o_id", AseDbType.Integer)
                intResultado = objDatosAse.FG_EjecutarProcedimiento("cob_remesas")
                ' Reading @o_id only after execution lets a later call with the same variable take
                ' the update branch, for example 0 → 57 → MOD on row 57.
                o_id = CInt(objDatosAse.FG_ObtenerValorParametroSalida("@o_id"))
                FN_Almacena_Bitacora = True
            Catch ex As Exception
                PG_GRABAR_EN_LOG_ERROR_MAIL("", ex)
                FN_Almacena_Bitacora = False
            End Try
        Else 'Modifica
            Try
                Dim objDatosAse As New CLS_DATOS_ASE
                objDatosAse.PG_EstablecerProcedimientoAlmacenado("sp_rm_gestiona_cws", False)
                objDatosAse.PG_AgregarParametroEntrada("@i_op", AseDbType.VarChar, "MOD")
                objDatosAse.PG_AgregarParametroEntrada("@i_sub_op", AseDbType.VarChar, "MA")
                objDatosAse.PG_AgregarParametroEntrada("@i_xml_sal", AseDbType.VarChar, xml)
                ' In this branch o_id is only read, never reassigned, so the caller's id stays as
                ' it was.
                objDatosAse.PG_AgregarParametroEntrada("@i_id", AseDbType.Integer, o_id)
                objDatosAse.PG_AgregarParametroSalida("@o_id", AseDbType.Integer)
                intResultado = objDatosAse.FG_EjecutarProcedimiento("cob_remesas")
                FN_Almacena_Bitacora = True
            Catch ex As Exception
                PG_GRABAR_EN_LOG_ERROR_MAIL("", ex)
                FN_Almacena_Bitacora = False
            End Try
        End If

        Return FN_Almacena_Bitacora
    End Function
    ''' <summary>
    ''' Runs operation "A" of sp_rm_dep_cta with the user, password and remitter id. The credentials
    ''' count as valid only when the first result table has at least one row. A missing DataSet, no
    ''' tables, an empty table or any exception all give False.
    ''' </summary>
    Public Function FN_Valida_Usuario(user As String, pass As String, idRemesador As String) As Boolean
        Try
            Dim dst As DataSet
            Dim objDatosAse As New CLS_DATOS_ASE
            objDatosAse.PG_EstablecerProcedimientoAlmacenado("sp_rm_dep_cta", True)
            objDatosAse.PG_AgregarParametroEntrada("@i_operacion", AseDbType.Char, "A")
            objDatosAse.PG_AgregarParametroEntrada("@i_usuario", AseDbType.VarChar, user)
            objDatosAse.PG_AgregarParametroEntrada("@i_pass", AseDbType.VarChar, pass)
            ' idRemesador arrives as a String but is declared as an Integer parameter here.
            objDatosAse.PG_AgregarParametroEntrada("@i_remesador", AseDbType.Integer, idRemesador)
            objDatosAse.FG_EjecutarProcedimiento("cob_remesas")
            dst = New DataSet
            ' The DataSet created on the previous line is replaced at once by the procedure's
            ' result tables, so only the returned set is inspected.
            dst = objDatosAse.FG_ObtenerTablasSalida
            If Not dst Is Nothing Then
                If dst.Tables.Count > 0 Then
                    If Not dst.Tables(0) Is Nothing Then
                        If dst.Tables(0).Rows.Count > 0 Then
                            Return True
                        End If
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            PG_GRABAR_EN_LOG_ERROR_MAIL("", ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs operation "B" of sp_rm_dep_cta for one account and returns the first result table only
    ''' when it has rows. Both "no rows" and an error give Nothing, so callers must test for Nothing
    ''' before reading columns.
    ''' </summary>
    Public Function PL_CONSULTA_CUENTA(vrlAccount As String) As DataTable
        Try
            Dim dst As DataSet
            Dim objDatosAse As New CLS_DATOS_ASE
            objDatosAse.PG_EstablecerProcedimientoAlmacenado("sp_rm_dep_cta", True)
            objDatosAse.PG_AgregarParametroEntrada("@i_operacion", AseDbType.Char, "B")
            objDatosAse.PG_AgregarParametroEntrada("@i_cuenta", AseDbType.VarChar, vrlAccount)
            objDatosAse.FG_EjecutarProcedimiento("cob_remesas")
            dst = New DataSet
            dst = objDatosAse.FG_ObtenerTablasSalida
            If Not dst Is Nothing Then
                If dst.Tables.Count > 0 Then
                    If Not dst.Tables(0) Is Nothing Then
                        If dst.Tables(0).Rows.Count > 0 Then
                            Return dst.Tables(0)
                        End If
                    End If
                End If
            End If
            Return Nothing
        Catch ex As Exception
            PG_GRABAR_EN_LOG_ERROR_MAIL("", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs sp_genera_codigo_unico for service "REMESA" with 5 positions and returns the first
    ''' column of the first row as a string. If no row comes back, the result is Nothing. If that
    ''' cell is DBNull, CStr throws, the error is mailed, and the result is also Nothing.
    ''' </summary>
    Public Function PL_OBTIENE_SECUENCIAL() As String
        Try
            Dim dst As DataSet
            Dim objDatosAse As New CLS_DATOS_ASE
            objDatosAse.PG_EstablecerProcedimientoAlmacenado("sp_genera_codigo_unico", True)
            objDatosAse.PG_AgregarParametroEntrada("@i_servicio", AseDbType.Char, "REMESA")
            objDatosAse.PG_AgregarParametroEntrada("@i_posiciones", AseDbType.Integer, 5)
            objDatosAse.FG_EjecutarProcedimiento("cob_remesas")
            dst = New DataSet
            dst = objDatosAse.FG_ObtenerTablasSalida
            If Not dst Is Nothing Then
                If dst.Tables.Count > 0 Then
                    If Not dst.Tables(0) Is Nothing Then
                        If dst.Tables(0).Rows.Count > 0 Then
                            Return CStr(dst.Tables(0).Rows(0).Item(0))
                        End If
                    End If
                End If
            End If
            Return Nothing
        Catch ex As Exception
            PG_GRABAR_EN_LOG_ERROR_MAIL("", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Posts the deposit with operation "C" of sp_rm_dep_cta, sending the payer, remittance,
    ''' account, amount, exchange and sender-name fields. It returns the first result table when it
    ''' has rows, and Nothing otherwise or after an error.
    ''' </summary>
    Public Function PL_PAGO_CUENTA(remesador As Integer, usuario As String, canal As String, cajero As String, filial As String, _
    agente As String, paisOri As String, idremesa As String, cuenta As String, monto As Double, docIdentificacion As String, nombreCliente As String, tipoCta As String, o_id As Integer, _
    montoOrigen As Double, tasaCambio As Double, remitente As String, CiudadOrigen As String, EstadoOrigen As String, MonedaOrigen As String, CiudadDestino As String, _
    EstadoDestino As String, PrimerNombreRem As String, SegundoNombreRem As String, PrimerApellidoRem As String, SegundoApellidoRem As String, ApellidoCasado As String, Secuencial As String) As DataTable
        Try
            Dim dst As DataSet
            Dim objDatosAse As New CLS_DATOS_ASE
            objDatosAse.PG_EstablecerProcedimientoAlmacenado("sp_rm_dep_cta", True)
            objDatosAse.PG_AgregarParametroEntrada("@i_operacion", AseDbType.Char, "C")
            objDatosAse.PG_AgregarParametroEntrada("@i_remesador", AseDbType.Integer, remesador)
            objDatosAse.PG_AgregarParametroEntrada("@i_usuario", AseDbType.VarChar, usuario)
            objDatosAse.PG_AgregarParametroEntrada("@i_canal", AseDbType.VarChar, canal)
            objDatosAse.PG_AgregarParametroEntrada("@i_cajero", AseDbType.VarChar, cajero)
            objDatosAse.PG_AgregarParametroEntrada("@i_filial", AseDbType.VarChar, filial)
            objDatosAse.PG_AgregarParametroEntrada("@i_agente", AseDbType.Integer, agente)
            objDatosAse.PG_AgregarParametroEntrada("@i_pais_origen", AseDbType.VarChar, paisOri)
            objDatosAse.PG_AgregarParametroEntrada("@i_id_remesa", AseDbType.VarChar, idremesa)
            objDatosAse.PG_AgregarParametroEntrada("@i_cuenta", AseDbType.VarChar, cuenta)
            ' Double amounts are converted with CDec before being bound as Money, so 125.5 is sent
            ' as the Decimal 125.5.
            objDatosAse.PG_AgregarParametroEntrada("@i_monto", AseDbType.Money, CDec(monto))
            objDatosAse.PG_AgregarParametroEntrada("@i_doc_ident", AseDbType.VarChar, docIdentificacion)
            objDatosAse.PG_AgregarParametroEntrada("@i_nombre_cliente", AseDbType.VarChar, nombreCliente)
            objDatosAse.PG_AgregarParametroEntrada("@i_tipo_cta", AseDbType.VarChar, tipoCta)
            objDatosAse.PG_AgregarParametroEntrada("@i_monto_origen", AseDbType.Money, CDec(montoOrigen))
            objDatosAse.PG_AgregarParametroEntrada("@i_tasa_cambio", AseDbType.Money, CDec(tasaCambio))
            objDatosAse.PG_AgregarParametroEntrada("@i_remitente", AseDbType.VarChar, remitente)
            objDatosAse.PG_AgregarParametroEntrada("@i_ciudad_origen", AseDbType.VarChar, CiudadOrigen)
            objDatosAse.PG_AgregarParametroEntrada("@i_estado_origen", AseDbType.VarChar, EstadoOrigen)
            objDatosAse.PG_AgregarParametroEntrada("@i_moneda_origen", AseDbType.VarChar, MonedaOrigen)
            objDatosAse.PG_AgregarParametroEntrada("@i_ciudad_destino", AseDbType.VarChar, CiudadDestino)
            objDatosAse.PG_AgregarParametroEntrada("@i_estado_destino", AseDbType.VarChar, EstadoDestino)
            objDatosAse.PG_AgregarParametroEntrada("@i_p_nombre_rem", AseDbType.VarChar, PrimerNombreRem)
            objDatosAse.PG_AgregarParametroEntrada("@i_s_nombre_rem", AseDbType.VarChar, SegundoNombreRem)
            objDatosAse.PG_AgregarParametroEntrada("@i_p_apellido_rem", AseDbType.VarChar, PrimerApellidoRem)
            objDatosAse.PG_AgregarParametroEntrada("@i_s_apellido_rem", AseDbType.VarChar, SegundoApellidoRem)
            objDatosAse.PG_AgregarParametroEntrada("@i_apellido_casado", AseDbType.VarChar, ApellidoCasado)
            ' Secuencial is passed as given; a value from PL_OBTIENE_SECUENCIAL fits here, and
            ' that call must run first if one is needed.
            objDatosAse.PG_AgregarParametroEntrada("@i_secuencialO", AseDbType.VarChar, Secuencial)

            objDatosAse.FG_EjecutarProcedimiento("cob_remesas")
            dst = New DataSet
            dst = objDatosAse.FG_ObtenerTablasSalida
            If Not dst Is Nothing Then
                If dst.Tables.Count > 0 Then
                    If Not dst.Tables(0) Is Nothing Then
                        If dst.Tables(0).Rows.Count > 0 Then
                            Return dst.Tables(0)
                        End If
                    End If
                End If
            End If
            Return Nothing
        Catch ex As Exception
            PG_GRABAR_EN_LOG_ERROR_MAIL("", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Checks client limits through CLS_DATOS with SqlDbType parameters, separately from the ASE
    ''' calls above. The result is a "status|text" string: "-1|" followed by the message when the
    ''' chosen row's first column is "-1", and "0|" followed by the message for any other value.
    ''' </summary>
    Public Function FnConsultaLimiteCliente(op As String, numeroCta As String, monto As Double, pais As String) As String
        Dim dst As DataSet
        Dim clsDatos As CLS_DATOS
        Try
            clsDatos = New CLS_DATOS()
            clsDatos.PG_EstablecerProcedimientoAlmacenado("sp_limites_multimarca", True)
            clsDatos.PG_AgregarParametroEntrada("@i_operacion", SqlDbType.Char, op)
            clsDatos.PG_AgregarParametroEntrada("@i_no_cta", SqlDbType.VarChar, numeroCta)
            clsDatos.PG_AgregarParametroEntrada("@i_monto", SqlDbType.Decimal, monto)
            clsDatos.PG_AgregarParametroEntrada("@i_pais", SqlDbType.VarChar, pais)
            clsDatos.FG_EjecutarProcedimiento()

            dst = New DataSet
            dst = clsDatos.FG_ObtenerTablasSalida
            If dst IsNot Nothing Then
                ' When more than two tables come back, the third one is read; otherwise the first
                ' one is used. For example, a third table row ("-1", "Limite excedido") gives
                ' "-1|Limite excedido".
                If dst.Tables.Count > 2 Then
                    If dst.Tables(2).Rows.Count > 0 Then
                        If dst.Tables(2).Rows(0)(0).ToString() = "-1" Then
                            Return "-1|" & dst.Tables(2).Rows(0)(1).ToString()
                        Else
                            Return "0|" & dst.Tables(2).Rows(0)(1).ToString()
                        End If
                    End If
                ElseIf dst.Tables.Count > 0 Then
                    If dst.Tables(0).Rows.Count > 0 Then
                        If dst.Tables(0).Rows(0)(0).ToString() = "-1" Then
                            Return "-1|" & dst.Tables(0).Rows(0)(1).ToString()
                        Else
                            Return "0|" & dst.Tables(0).Rows(0)(1).ToString()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            PG_GRABAR_EN_LOG_ERROR_MAIL("", ex)
            ' An exception produces "-1|" with no message text, so callers see the same status as
            ' a rejected limit.
            Return "-1|"
        End Try
        ' Reached when there is no DataSet, no tables, or no rows in the chosen table; this is
        ' treated as a pass with empty text.
        Return "0|"
    End Function
    ''' <summary>
    ''' Runs operation "F" of sp_rm_dep_cta for an account and remittance pair and returns the
    ''' second column (index 1) of the first row as a string. It returns Nothing when no row is
    ''' found, when that cell is DBNull (CStr throws), or on any error.
    ''' </summary>
    Public Function VERIFICA_CLIENTE(cuenta As String, idremesa As String) As String
        Try
            Dim dst As DataSet
            Dim objDatosAse As New CLS_DATOS_ASE
            objDatosAse.PG_EstablecerProcedimientoAlmacenado("sp_rm_dep_cta", True)
            objDatosAse.PG_AgregarParametroEntrada("@i_operacion", AseDbType.Char, "F")
            objDatosAse.PG_AgregarParametroEntrada("@i_cuenta", AseDbType.VarChar, cuenta)
            objDatosAse.PG_AgregarParametroEntrada("@i_id_remesa", AseDbType.VarChar, idremesa)
            objDatosAse.FG_EjecutarProcedimiento("cob_remesas")
            dst = New DataSet
            dst = objDatosAse.FG_ObtenerTablasSalida
            If Not dst Is Nothing Then
                If dst.Tables.Count > 0 Then
                    If Not dst.Tables(0) Is Nothing Then
                        If dst.Tables(0).Rows.Count > 0 Then
                            Return CStr(dst.Tables(0).Rows(0).Item(1))
                        End If
                    End If
                End If
            End If
            Return Nothing
        Catch ex As Exception
            PG_GRABAR_EN_LOG_ERROR_MAIL("", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every catch block in the class ends here. The message is combined with the exception's text
    ''' and stack trace between divider lines, then sent by mail. The parameterless SmtpClient takes
    ''' its host and port from the application's mailSettings configuration.
    ''' </summary>
    Public Sub PG_GRABAR_EN_LOG_ERROR_MAIL(pMensaje As String,
                                           Optional pExcepcion As Exception = Nothing)
        Dim iMensaje As String = pMensaje
        If Not pExcepcion Is Nothing Then
            iMensaje &= vbCrLf & "---------------------------------------------------------"
            iMensaje &= vbCrLf & "EXCEPCION:"
            iMensaje &= vbCrLf & pExcepcion.Message
            iMensaje &= vbCrLf & "STACKTRACE:"
            ' An extra blank line separates the stack trace from the header so the block stays
            ' readable in a plain-text mail body.
            iMensaje &= vbCrLf & vbCrLf & pExcepcion.StackTrace
            iMensaje &= vbCrLf & "---------------------------------------------------------"
        End If

        Dim client As SmtpClient = New SmtpClient()
        Dim correo As MailMessage = New MailMessage()
        Try
            correo.From = New MailAddress("depcta@remesas.example")
            correo.To.Add("soporte@remesas.example")
            correo.Subject = "Error - Deposito a Cuenta Remesas Multimarca"
            correo.IsBodyHtml = False
            correo.Body = iMensaje

            client.Send(correo)
        Catch exx As Exception
            iMensaje &= vbCrLf & vbCrLf & "MAIL NO ENVIADO A LOS DESARROLLADORES"
            System.Diagnostics.Trace.TraceError(iMensaje & vbCrLf & exx.Message)
        Finally
            ' Disposal runs whether or not the send succeeded, which releases the message and the
            ' SMTP connection on every call.
            correo.Dispose()
            client.Dispose()
        End Try
    End Sub
End Class
