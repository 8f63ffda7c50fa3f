Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Xml

Public Class CLS_FUNCIONES_BOBEDAS

    'Datos Modificables
    Private Shared VRL_CADENA_CONECCION As String = ConfigurationSettings.AppSettings.Get("sqlBovedas")
    'Variables
    'XML
    Private Shared VRL_CABEZA_XML As String = "transaction/"
    'SQL SERVER
    <ThreadStatic()> Private Shared OBJ_SQL_CONECCION As SqlConnection
    Private Shared asdf As SqlConnection
    <ThreadStatic()> Private Shared OBJ_SQL_READER As SqlDataReader
    <ThreadStatic()> Private Shared OBJ_SQL_COMMAND As SqlCommand
    ''' <summary>
    ''' Last stored-procedure result. A positive value means success; zero or a negative value is an
    ''' error code for FL_CODIFICA_ERROR.
    ''' </summary>
    <ThreadStatic()> Private Shared VRL_RESPUESTA_SP As Integer

    'FUNCIONES COMUNES
    Private Shared Function PL_LEER_XML_NODO(ByVal PMNodo As String, ByVal PMXmlDocumento As XmlDocument) As String
        Dim XmlNodosObjetivo As XmlNodeList = PMXmlDocumento.SelectNodes(VRL_CABEZA_XML & PMNodo)
        Try
            For Each itemX As XmlNode In XmlNodosObjetivo
                If PMNodo = itemX.Name Then
                    Return itemX.InnerText
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads an attribute from the root transaction element. If the attribute is absent,
    ''' Attributes(PMAtributo) is Nothing and the .Name access throws. The Catch then gives the same
    ''' not-found return as the end of the loop.
    ''' </summary>
    Private Shared Function PL_LEER_XML_ATRIBUTO(ByVal PMAtributo As String, ByVal PMXmlDocumento As XmlDocument) As String
        Dim XmlNodosObjetivo As XmlNodeList = PMXmlDocumento.SelectNodes("/transaction")
        Try
            For Each itemX As XmlNode In XmlNodosObjetivo
                If PMAtributo = itemX.Attributes(PMAtributo).Name Then
                    Return itemX.Attributes(PMAtributo).Value
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Function FL_ACTUALIZA_SOLICTUD()
        Return True
    End Function
    Private Function FL_REVERSA_SOLICITUD()
        Return True
    End Function
    ''' <summary>
    ''' Opens a new connection. Any failure, such as a bad setting or an unreachable server, returns
    ''' Nothing instead of throwing. The caller's command then throws inside its own Try, and
    ''' OBJ_SQL_CONECCION stays Nothing, so the next call on that thread tries to connect again.
    ''' </summary>
    Private Shared Function FL_INICIA_CONECCION() As SqlConnection
        Try
            Dim XsqlCn As New SqlConnection
            XsqlCn.ConnectionString = VRL_CADENA_CONECCION
            XsqlCn.Open()
            Return XsqlCn
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps a stored-procedure result code to a user message. Select Case compares the boxed value
    ''' numerically, so an Integer from VRL_RESPUESTA_SP matches these literals. Any other value,
    ''' for example -7, gives "Error sin codificar :: -7".
    ''' </summary>
    Private Shared Function FL_CODIFICA_ERROR(ByVal PMValor As Object) As String
        Select Case PMValor
            Case -152530
                Return "Error existe ya una solicitud en espera para el cajero de agencia."
            Case -152531
                Return "Error no se pudo determinar la ultima solicitud ingresada."
            Case -152532
                Return "Error en la insercion del registro."
            Case -152533
                Return "Error existe una solicitud de apertura no procesada para el usuario y agencia."
            Case -152534
                Return "Error existe ya una solicitud en espera para el cajero de agencia"
            Case -152535
                Return "Error existe solicitudes de cierre pendientes para el cajero de agencia"
            Case -152536
                Return "Error existe solicitudes de apertura pendientes para el cajero de agencia"
                ''' ERROR DE VALIDACIONES
            Case -152540
                Return "El usuario ingresado no es correcto o no existe en la base de datos."
            Case -152550
                Return "La chapa que está indicando no existe"
            Case -152560
                Return "La chapa ya se encuentra abierta en este momento."
            Case -152570
                Return "La chapa ya se encuentra cerrada en este momento."

            Case -152580 ''''ERROR SOLICITUD NO ABIERTA
                ' Visual Basic does not process \n escapes, so the backslash and the n reach the
                ' client as two literal characters.
                Return "El sistema aún no está en funcionamiento.\nPor favor intente mas tarde"
            Case -152590
                Return "El sistema ha dejado de operar por el día de hoy.\nPor favor comuníquese con la sección de seguridad"
            Case Else
                Return "Error sin codificar :: " & CStr(PMValor)
        End Select
    End Function

    ' Rutinas de acceso para la base de datos
    Public Shared Function FL_INSERTA_SOLICITUD_CIERRE(ByVal PMXmlDocumento As XmlDocument)
        'TAGS UTILIZADOS
        Dim VLCodigoCierre As String
        Dim VLOperacion As String
        ' Read before the time check because the allowed start hour depends on the agency.
        Dim VLAgencia As String = PL_LEER_XML_ATRIBUTO("agencia", PMXmlDocumento)
        Dim VLTipoDeBoveda As String
        Dim VLCajero As String
        Dim VLEstado As String
        Dim VLSQL As String
        Dim VLXLogErr As String ' Para el reporte de errores

        ' The allowed window is before 22:00 for everyone, from 07:00 for ordinary agencies and
        ' from 05:00 for agency "298". And binds tighter than OrElse, so the inner test reads
        ' (hour>=7 And not 298) OrElse (hour>=5 And 298). For example, at 06:xx agency "298"
        ' passes (6>=5), while agency "101" falls through to the -152590 message.
        If DatePart(DateInterval.Hour, Now) < 22 Then
            If DatePart(DateInterval.Hour, Now) >= 7 And VLAgencia <> "298" OrElse (DatePart(DateInterval.Hour, Now) >= 5 And VLAgencia = "298") Then
                Try
                    VLCodigoCierre = PL_LEER_XML_NODO("CIERRE-BOVEDA", PMXmlDocumento)
                    VLAgencia = PL_LEER_XML_ATRIBUTO("agencia", PMXmlDocumento)

                    VLTipoDeBoveda = PL_LEER_XML_NODO("TIPO-DE-BOVEDA", PMXmlDocumento)
                    ' Any vault type other than "N" is appended to the agency code sent to the
                    ' procedure. For example, agency "101" with type "B" becomes "101B", and the
                    ' combined value is trimmed again when bound as @p_agencia.
                    If Not VLTipoDeBoveda = "N" Then
                        VLAgencia &= VLTipoDeBoveda.Trim()
                    End If

                    VLCajero = PL_LEER_XML_ATRIBUTO("cajero", PMXmlDocumento)
                    VLOperacion = PL_LEER_XML_ATRIBUTO("code", PMXmlDocumento)
                    VLEstado = "PENDIENTE"
                    ' @w_fecha keeps only the date: style 101 renders getdate() as mm/dd/yyyy, and
                    ' converting that back gives midnight. @w_hora keeps the full timestamp. User
                    ' values go in as @p_ parameters; only the fixed state and the process letter
                    ' are written into the text.
                    VLSQL = "Declare" & vbCrLf
                    VLSQL &= "   @w_fecha    smalldatetime," & vbCrLf
                    VLSQL &= "   @w_hora     datetime" & vbCrLf
                    VLSQL &= "  " & vbCrLf
                    VLSQL &= "Select @w_fecha   = convert(smalldatetime,Convert(Nvarchar(10),getdate(),101),101)" & vbCrLf
                    VLSQL &= "Select @w_hora    = getdate()" & vbCrLf
                    VLSQL &= "  " & vbCrLf
                    VLSQL &= "Execute sp_CENSOLICITUDES " & vbCrLf
                    VLSQL &= "@i_fecha  = @w_fecha" & vbCrLf
                    VLSQL &= ",@i_hora  = @w_hora" & vbCrLf
                    VLSQL &= ",@i_agencia   = @p_agencia" & vbCrLf
                    VLSQL &= ",@i_cajero    = @p_cajero" & vbCrLf
                    VLSQL &= ",@i_operacion = @p_operacion" & vbCrLf
                    VLSQL &= ",@i_estado    = '" & VLEstado.Trim & "'" & vbCrLf
                    VLSQL &= ",@i_codigocierre  = @p_codigocierre" & vbCrLf


                    VLSQL &= ",@i_proceso       = 'C'" & vbCrLf
                    ' The first call on a thread creates and opens the connection. Later calls
                    ' reuse the closed object and reopen it, which relies on every earlier path
                    ' having closed it.
                    If OBJ_SQL_CONECCION Is Nothing Then
                        OBJ_SQL_CONECCION = FL_INICIA_CONECCION()
                    Else
                        OBJ_SQL_CONECCION.Open()
                    End If
                    OBJ_SQL_COMMAND = New SqlCommand(VLSQL, OBJ_SQL_CONECCION)
                    OBJ_SQL_COMMAND.Parameters.AddWithValue("@p_agencia", VLAgencia.Trim())
                    OBJ_SQL_COMMAND.Parameters.AddWithValue("@p_cajero", VLCajero.Trim())
                    OBJ_SQL_COMMAND.Parameters.AddWithValue("@p_operacion", VLOperacion.Trim())
                    OBJ_SQL_COMMAND.Parameters.AddWithValue("@p_codigocierre", VLCodigoCierre)
                    ' The first column of the first row becomes the result. A Nothing result
                    ' converts to 0 and is reported as an uncoded error.
                    VRL_RESPUESTA_SP = OBJ_SQL_COMMAND.ExecuteScalar
                    OBJ_SQL_CONECCION.Close()

                    If VRL_RESPUESTA_SP > 0 Then
                        ' "0" and "S" mark success for jTellerCommon.addJTellerNodes. The failure
                        ' calls pass "1" and "N", with the message as the third argument.
                        jTellerCommon.addJTellerNodes(PMXmlDocumento, "0", "", "S", "Su solicitud ha sido procesada con éxito")
                    Else
                        VLXLogErr = FL_CODIFICA_ERROR(VRL_RESPUESTA_SP)
                        jTellerCommon.addJTellerNodes(PMXmlDocumento, "1", VLXLogErr, "N", "0")
                    End If

                    Return PMXmlDocumento.InnerXml
                Catch ex As Exception
                    ' Closing here keeps the reopen at the start of the next call on this thread
                    ' from failing on an already open connection.
                    If OBJ_SQL_CONECCION IsNot Nothing Then OBJ_SQL_CONECCION.Close()
                    jTellerCommon.addJTellerNodes(PMXmlDocumento, "1", ex.Message, "N", "0")
                    Return PMXmlDocumento.InnerXml
                End Try

            End If
        End If
        ' Reached only when the hour check fails, because both successful and failed database
        ' attempts return inside the Try.
        VLXLogErr = FL_CODIFICA_ERROR(-152590)
        jTellerCommon.addJTellerNodes(PMXmlDocumento, "1", VLXLogErr, "N", "0")
        Return PMXmlDocumento.InnerXml
    End Function
    ''' <summary>
    ''' Same flow as FL_INSERTA_SOLICITUD_CIERRE, but for an opening request (proceso 'A'). It sends
    ''' the two users instead of a closing code and rejects out-of-hours calls with the -152580
    ''' message. The hour checks are the same, only nested in the other order.
    ''' </summary>
    Public Shared Function FL_INSERTA_SOLICITUD_APERTURA(ByVal PMXmlDocumento As XmlDocument)
        'TAGS UTILIZADOS
        Dim VLCodigoCierre As String
        Dim VLOperacion As String
        Dim VLAgencia As String = PL_LEER_XML_ATRIBUTO("agencia", PMXmlDocumento)
        Dim VLTipoDeBoveda As String
        Dim VLCajero As String
        Dim VLEstado As String
        Dim VLSQL As String
        Dim VLXLogErr As String ' Para el reporte de errores

        If DatePart(DateInterval.Hour, Now) >= 7 And VLAgencia <> "298" OrElse (DatePart(DateInterval.Hour, Now) >= 5 And VLAgencia = "298") Then
            If DatePart(DateInterval.Hour, Now) < 22 Then
                Try

                    ' Both users are trimmed and bound as @p_usuario1 and @p_usuario2. A missing
                    ' node makes the read fall back to its not-found return.
                    Dim VLPrimerUsuario As String = PL_LEER_XML_NODO("PRIMER-USUARIO", PMXmlDocumento)
                    Dim VLSegundoUsuario As String = PL_LEER_XML_NODO("SEGUNDO-USUARIO", PMXmlDocumento)

                    ' CAU - Apertura POR PANTALLA
                    VLCodigoCierre = PL_LEER_XML_NODO("AUTORIZACION", PMXmlDocumento)

                    'INDICADOR DE BÓVEDA
                    Dim indicadorBoveda As String = PL_LEER_XML_NODO("VALIDACION", PMXmlDocumento)

                    'RUTINAS DE LA APERTURA
                    VLAgencia = PL_LEER_XML_ATRIBUTO("agencia", PMXmlDocumento)
                    VLTipoDeBoveda = PL_LEER_XML_NODO("TIPO-DE-BOVEDA", PMXmlDocumento)
                    If Not VLTipoDeBoveda = "N" Then
                        VLAgencia &= VLTipoDeBoveda.Trim()
                    End If
                    VLCajero = PL_LEER_XML_ATRIBUTO("cajero", PMXmlDocumento)
                    VLOperacion = PL_LEER_XML_ATRIBUTO("code", PMXmlDocumento)
                    VLEstado = "PENDIENTE"
                    VLSQL = "Declare" & vbCrLf
                    VLSQL &= "   @w_fecha    smalldatetime," & vbCrLf
                    VLSQL &= "   @w_hora     datetime" & vbCrLf
                    VLSQL &= "  " & vbCrLf
                    VLSQL &= "Select @w_fecha   = convert(smalldatetime,Convert(Nvarchar(10),getdate(),101),101)" & vbCrLf
                    VLSQL &= "Select @w_hora    = getdate()" & vbCrLf
                    VLSQL &= "  " & vbCrLf
                    VLSQL &= "Execute sp_CENSOLICITUDES " & vbCrLf
                    VLSQL &= "@i_fecha  = @w_fecha" & vbCrLf
                    VLSQL &= ",@i_hora  = @w_hora" & vbCrLf
                    VLSQL &= ",@i_agencia   = @p_agencia" & vbCrLf
                    VLSQL &= ",@i_cajero    = @p_cajero" & vbCrLf
                    VLSQL &= ",@i_operacion = @p_operacion" & vbCrLf
                    VLSQL &= ",@i_estado    = '" & VLEstado.Trim & "'" & vbCrLf
                    VLSQL &= ",@i_usuario1  = @p_usuario1" & vbCrLf
                    VLSQL &= ",@i_usuario2  = @p_usuario2" & vbCrLf
                    VLSQL &= ",@i_proceso   = 'A'" & vbCrLf
                    If OBJ_SQL_CONECCION Is Nothing Then
                        OBJ_SQL_CONECCION = FL_INICIA_CONECCION()
                    Else
                        OBJ_SQL_CONECCION.Open()
                    End If
                    OBJ_SQL_COMMAND = New SqlCommand(VLSQL, OBJ_SQL_CONECCION)
                    OBJ_SQL_COMMAND.Parameters.AddWithValue("@p_agencia", VLAgencia.Trim())
                    OBJ_SQL_COMMAND.Parameters.AddWithValue("@p_cajero", VLCajero.Trim())
                    OBJ_SQL_COMMAND.Parameters.AddWithValue("@p_operacion", VLOperacion.Trim())
                    OBJ_SQL_COMMAND.Parameters.AddWithValue("@p_usuario1", VLPrimerUsuario.Trim())
                    OBJ_SQL_COMMAND.Parameters.AddWithValue("@p_usuario2", VLSegundoUsuario.Trim())
                    VRL_RESPUESTA_SP = OBJ_SQL_COMMAND.ExecuteScalar
                    OBJ_SQL_CONECCION.Close()

                    ' On success the returned number is the authorization code. It is written into
                    ' the AUTORIZACION element of the document's second child node and shown in
                    ' the message for transaction 307. If writing it fails, the error is only
                    ' logged, so the user still gets the success message.
                    If VRL_RESPUESTA_SP > 0 Then

                        Dim mensaje As String = ""

                        Try
                            Dim respuesta As XmlNode = PMXmlDocumento.ChildNodes.Item(1)
                            respuesta.Item("AUTORIZACION").InnerXml = VRL_RESPUESTA_SP
                        Catch ex As Exception
                            common.writeToBULog(ex.Message)
                        End Try

                        mensaje &= "Su solicitud ha sido procesada con éxito." & vbCrLf & vbCrLf
                        mensaje &= "   - Seleccione la transacción 307." & vbCrLf
                        mensaje &= "   - Ingrese el número de autorización: " & vbCrLf
                        mensaje &= "            " & VRL_RESPUESTA_SP & vbCrLf & vbCrLf
                        mensaje &= "(Debe esperar alrededor de 30 segundos)"

                        jTellerCommon.addJTellerNodes(PMXmlDocumento, "0", "", "S", mensaje)
                    Else
                        VLXLogErr = FL_CODIFICA_ERROR(VRL_RESPUESTA_SP)
                        jTellerCommon.addJTellerNodes(PMXmlDocumento, "1", VLXLogErr, "N", "0")
                    End If
                    Return PMXmlDocumento.InnerXml
                Catch ex As Exception
                    If OBJ_SQL_CONECCION IsNot Nothing Then OBJ_SQL_CONECCION.Close()
                    jTellerCommon.addJTellerNodes(PMXmlDocumento, "1", ex.Message, "N", "0")
                    Return PMXmlDocumento.InnerXml
                End Try

            End If

        End If
        ' Reached only when the opening hour window rejects the call.
        VLXLogErr = FL_CODIFICA_ERROR(-152580)
        jTellerCommon.addJTellerNodes(PMXmlDocumento, "1", VLXLogErr, "N", "0")
        Return PMXmlDocumento.InnerXml
    End Function

    ''' <summary>
    ''' Looks up a processed request by the number in AUTORIZACION and the agency attribute through
    ''' psp_RecuperaCodigo. It then copies the two users and their keys from the first returned row
    ''' into the request XML. If no row comes back, the request number is reported as invalid or not
    ''' yet processed.
    ''' </summary>
    Public Shared Function RecuperaClave(ByVal PMXmlDocumento As XmlDocument) As String
        Dim XNodoXml As XmlNode = PMXmlDocumento.ChildNodes.Item(1)
        Dim SQL As String = "psp_RecuperaCodigo"
        Dim XRegSQL As SqlDataReader
        Dim XCodSol As Integer
        Dim NumAgencia As String
        Dim TipoBoveda As String

        Try
            NumAgencia = PL_LEER_XML_ATRIBUTO("agencia", PMXmlDocumento)
            TipoBoveda = PL_LEER_XML_NODO("TIPO-DE-BOVEDA", PMXmlDocumento)

            ' The node text is converted implicitly to Integer. A non-numeric or empty
            ' AUTORIZACION throws here and is returned as ex.Message.
            XCodSol = PL_LEER_XML_NODO("AUTORIZACION", PMXmlDocumento)
            If OBJ_SQL_CONECCION Is Nothing Then
                OBJ_SQL_CONECCION = FL_INICIA_CONECCION()
            Else
                OBJ_SQL_CONECCION.Open()
            End If
            OBJ_SQL_COMMAND = New SqlCommand(SQL, OBJ_SQL_CONECCION)
            ' Runs psp_RecuperaCodigo as a stored procedure by name, so the command text is the
            ' procedure name alone.
            OBJ_SQL_COMMAND.CommandType = CommandType.StoredProcedure
            OBJ_SQL_COMMAND.Parameters.Clear()
            OBJ_SQL_COMMAND.Parameters.Add("@Solicitud", XCodSol)
            OBJ_SQL_COMMAND.Parameters.Add("@Agencia", NumAgencia)
            XRegSQL = OBJ_SQL_COMMAND.ExecuteReader()
            If XRegSQL.HasRows Then
                XRegSQL.Read()

                ' Column positions are fixed: columns 1 and 3 hold the users, and columns 2 and 4
                ' hold their keys. Each target element must already exist under the second child
                ' node; otherwise Item returns Nothing and the assignment throws into the Catch.
                XNodoXml.Item("PRIMER-USUARIO").InnerXml = XRegSQL.GetValue(1)
                XNodoXml.Item("CLAVE-USUARIO1").InnerXml = XRegSQL.GetValue(2)
                XNodoXml.Item("SEGUNDO-USUARIO").InnerXml = XRegSQL.GetValue(3)
                XNodoXml.Item("CLAVE-USUARIO2").InnerXml = XRegSQL.GetValue(4)


                Dim Parametros As String = ""
                ' The response message lists each user followed by their key in brackets, one user
                ' per line.
                Parametros &= String.Format("{0} [{1}]", XRegSQL.GetValue(1), XRegSQL.GetValue(2)) & vbCrLf
                Parametros &= String.Format("{0} [{1}]", XRegSQL.GetValue(3), XRegSQL.GetValue(4)) & vbCrLf
                Dim aplicacion As String = String.Format("SECUENCIA {0}", XRegSQL.GetValue(6))

                jTellerCommon.addJTellerNodes(PMXmlDocumento, "0", "", "S", Parametros)
            Else
                jTellerCommon.addJTellerNodes(PMXmlDocumento, "1", "La secuencia es inválida o no ha sido procesada aún.", "N", "0")
            End If

            OBJ_SQL_CONECCION.Close()
            Return PMXmlDocumento.InnerXml
        Catch ex As Exception
            If OBJ_SQL_CONECCION IsNot Nothing Then OBJ_SQL_CONECCION.Close()
            jTellerCommon.addJTellerNodes(PMXmlDocumento, "1", ex.Message, "N", "0")
            Return PMXmlDocumento.InnerXml
        End Try
    End Function

End Class
