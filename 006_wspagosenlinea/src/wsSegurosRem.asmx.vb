' Handles teller request messages for remittance payments and for insurance tied to a remittance.
' Each public method parses the XML request string and reads its fields from the document's second
' top-level node. It then calls the SQL Server database named by the sqlServerRemesas app setting,
' through stored procedures or ad-hoc queries, and writes the results back into the same document,
' which it returns as XML. In the insurance methods, VALIDACION and SECUENCIA choose the step: an
' empty VALIDACION runs a lookup that fills the form, "S" with SECUENCIA "0" pays with reversion
' flag "N", and "S" with any other SECUENCIA calls the same payment procedure with flag "S". Reply
' status nodes are appended to the document, and failures are also written with writeToBULog.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports ADODB
Imports System.Xml

Imports Accessibility
Imports System.Math
Imports Microsoft.Web.Services2
Imports Microsoft.Web.Services2.Dime
Imports Microsoft.Web.Services2.Attachments
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Configuration
Imports System.Threading.ApartmentState

''' <summary>
''' Holds only Shared methods and no fields, so calls share no state. Each method that reaches the
''' database builds, opens and closes its own connection from the sqlServerRemesas application
''' setting.
''' </summary>
Public Class wsSegurosRem

    ''' <summary>
    ''' Keeps only the characters 0 to 9 from the input, in their order, and returns "0" when none
    ''' remain. For example, "(505) 2222-33" gives "505222233" and "n/a" gives "0". The "0" result
    ''' is the same value the remittance registration below treats as an absent beneficiary phone.
    ''' </summary>
    Public Shared Function ValidaDigitos(ByVal telefono As String) As String

        Dim numero = ""
        Dim caracter As Integer
        Dim indice As Integer

        ' Mid and this loop index are 1-based, so the index runs from 1 to Length inclusive; an
        ' empty input skips the loop and yields "0".
        For indice = 1 To telefono.Length
            caracter = Asc(Mid(telefono, indice, 1))
            ' Compares character codes against those of "0" and "9", so only those ten characters
            ' pass; letters, spaces, dashes and parentheses are dropped.
            If caracter >= Asc("0") And caracter <= Asc("9") Then
                numero = numero + Mid(telefono, indice, 1)
            End If
        Next
        ' An empty result is replaced by "0", so callers never receive an empty string.
        If Len(numero) > 0 Then
            Return numero
        Else
            Return "0"
        End If

    End Function

    ''' <summary>
    ''' Registers the payment or reversal of a remittance through sp_DatosPagoRemesaWU and returns
    ''' the request document with reply nodes added. The operation argument picks the mode sent to
    ''' the procedure. Two pre-checks run before any database work: an all-blank form is accepted
    ''' without registration, and a form missing a required field is rejected.
    ''' </summary>
    Public Shared Function RegistroRemesaWesternUnion(ByVal jTellerXml As String, ByVal operation As String) As String

        Dim jtellerMessageData As New XmlDocument
        Dim sqlCmd As SqlCommand

        Dim jtellerMessageRequest As XmlNode
        Dim sec As String
        Dim apellido As String
        Dim nombre As String
        Dim fecha As String

        ' LoadXml throws on malformed input, and the Try in this method starts only after the
        ' pre-checks, so such an exception reaches the caller.
        jtellerMessageData.LoadXml(jTellerXml)
        ' The request element is the document's second top-level node (index 1), so the message
        ' must have one node ahead of it; each Item(...) lookup below assumes the named child
        ' exists, and reading InnerXml from a missing one throws.
        jtellerMessageRequest = (jtellerMessageData.ChildNodes.Item(1))

        ' First case: every field is blank or a one-character placeholder. Joined addresses allow
        ' up to 3 characters because two "." placeholders joined by a space give ". ." (length 3).
        ' A beneficiary phone of "0" is what ValidaDigitos yields for a phone with no digits. Such
        ' a form is filled with "." placeholders, SECUENCIA "1" and a success reply, and returns
        ' without touching the database.
        If Trim(jtellerMessageRequest.Item("NOMBRE-EX").InnerXml).Length <= 1 And _
            Trim(jtellerMessageRequest.Item("TELEFONO-EX").InnerXml).Length <= 1 And _
            Trim(Trim(jtellerMessageRequest.Item("DIRECCION1-EX").InnerXml) & " " & Trim(jtellerMessageRequest.Item("DIRECCION2-EX").InnerXml)).Length <= 3 And _
            Trim(jtellerMessageRequest.Item("TELEFONO-BENEFICARIO").InnerXml) = "0" And _
            Trim(Trim(jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml) & " " & Trim(jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-2").InnerXml)).Length <= 3 And _
            Trim(jtellerMessageRequest.Item("CEDULA").InnerXml).Length <= 1 And _
            Trim(jtellerMessageRequest.Item("MUNICIPIO").InnerXml).Length <= 1 And _
            Trim(jtellerMessageRequest.Item("DEPARTAMENTO").InnerXml).Length <= 1 And _
            Trim(jtellerMessageRequest.Item("NOMBRE").InnerXml).Length <= 1 And _
            Trim(jtellerMessageRequest.Item("APELLIDO").InnerXml).Length <= 1 Then

            jtellerMessageRequest.Item("NOMBRE-EX").InnerXml = "."
            jtellerMessageRequest.Item("DIRECCION1-EX").InnerXml = "."
            jtellerMessageRequest.Item("DIRECCION2-EX").InnerXml = "."
            jtellerMessageRequest.Item("TELEFONO-EX").InnerXml = "."
            jtellerMessageRequest.Item("NOMBRE").InnerXml = "."
            jtellerMessageRequest.Item("APELLIDO").InnerXml = "."
            jtellerMessageRequest.Item("FECHA").InnerXml = "."
            jtellerMessageRequest.Item("TELEFONO-BENEFICARIO").InnerXml = "."
            jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml = "."
            jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-2").InnerXml = "."
            jtellerMessageRequest.Item("CEDULA").InnerXml = "."
            jtellerMessageRequest.Item("MUNICIPIO").InnerXml = "."
            jtellerMessageRequest.Item("DEPARTAMENTO").InnerXml = "."
            ' SECUENCIA "1" here matches the value set after a successful registration below, so
            ' this path returns the same sequence as a real success.
            jtellerMessageRequest.Item("SECUENCIA").InnerXml = "1"

            ' Reply status 0 with flag "S" is the success form used throughout this file; failures
            ' use status 1 with flag "N".
            addJTellerNodes(jtellerMessageData, 0, "", "S", "0")

            Return jtellerMessageData.OuterXml()

        ElseIf Trim(jtellerMessageRequest.Item("NOMBRE-EX").InnerXml).Length = 0 Or _
            Trim(jtellerMessageRequest.Item("NOMBRE").InnerXml).Length = 0 Or _
            Trim(jtellerMessageRequest.Item("APELLIDO").InnerXml).Length = 0 Or _
            Trim(jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml).Length = 0 Or _
            Trim(jtellerMessageRequest.Item("CEDULA").InnerXml).Length = 0 Or _
            Trim(jtellerMessageRequest.Item("MUNICIPIO").InnerXml).Length = 0 Or _
            Trim(jtellerMessageRequest.Item("DEPARTAMENTO").InnerXml).Length = 0 Then
            ' Second case: at least one of NOMBRE-EX, NOMBRE, APELLIDO, DIRECCION-BENEFICIARIO-1,
            ' CEDULA, MUNICIPIO or DEPARTAMENTO is empty after trimming; unlike the first case, a
            ' single "." counts as present here. Every field that is exactly empty becomes "." and
            ' the reply is an incomplete-data error, with nothing written to the database. The
            ' tests use the untrimmed value, so a field of only spaces is left as it is.
            If jtellerMessageRequest.Item("NOMBRE-EX").InnerXml = "" Then
                jtellerMessageRequest.Item("NOMBRE-EX").InnerXml = "."
            End If
            If jtellerMessageRequest.Item("DIRECCION1-EX").InnerXml = "" Then
                jtellerMessageRequest.Item("DIRECCION1-EX").InnerXml = "."
            End If
            If jtellerMessageRequest.Item("DIRECCION2-EX").InnerXml = "" Then
                jtellerMessageRequest.Item("DIRECCION2-EX").InnerXml = "."
            End If
            If jtellerMessageRequest.Item("TELEFONO-EX").InnerXml = "" Then
                jtellerMessageRequest.Item("TELEFONO-EX").InnerXml = "."
            End If
            If jtellerMessageRequest.Item("NOMBRE").InnerXml = "" Then
                jtellerMessageRequest.Item("NOMBRE").InnerXml = "."
            End If
            If jtellerMessageRequest.Item("APELLIDO").InnerXml = "" Then
                jtellerMessageRequest.Item("APELLIDO").InnerXml = "."
            End If
            If jtellerMessageRequest.Item("FECHA").InnerXml = "" Then
                jtellerMessageRequest.Item("FECHA").InnerXml = "."
            End If
            If jtellerMessageRequest.Item("TELEFONO-BENEFICARIO").InnerXml = "" Then
                jtellerMessageRequest.Item("TELEFONO-BENEFICARIO").InnerXml = "."
            End If
            If jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml = "" Then
                jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml = "."
            End If
            If jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-2").InnerXml = "" Then
                jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-2").InnerXml = "."
            End If
            If jtellerMessageRequest.Item("CEDULA").InnerXml = "" Then
                jtellerMessageRequest.Item("CEDULA").InnerXml = "."
            End If
            If jtellerMessageRequest.Item("MUNICIPIO").InnerXml = "" Then
                jtellerMessageRequest.Item("MUNICIPIO").InnerXml = "."
            End If
            If jtellerMessageRequest.Item("DEPARTAMENTO").InnerXml = "" Then
                jtellerMessageRequest.Item("DEPARTAMENTO").InnerXml = "."
            End If

            ' Status 1 with flag "N" returns the document immediately, so the registration below
            ' never runs for incomplete data.
            addJTellerNodes(jtellerMessageData, 1, "Datos incompletos para generar certificado de remesa", "N", "0")
            Return jtellerMessageData.OuterXml()

        End If

        ' From here the required fields hold text. Optional fields that are exactly empty get ".",
        ' which leaves none of the string parameters below empty; a value of only spaces is not
        ' replaced and becomes an empty string after the Trim used when the parameters are built.
        If jtellerMessageRequest.Item("NOMBRE-EX").InnerXml = "" Then
            jtellerMessageRequest.Item("NOMBRE-EX").InnerXml = "."
        End If
        If jtellerMessageRequest.Item("DIRECCION1-EX").InnerXml = "" Then
            jtellerMessageRequest.Item("DIRECCION1-EX").InnerXml = "."
        End If
        If jtellerMessageRequest.Item("DIRECCION2-EX").InnerXml = "" Then
            jtellerMessageRequest.Item("DIRECCION2-EX").InnerXml = "."
        End If
        If jtellerMessageRequest.Item("TELEFONO-EX").InnerXml = "" Then
            jtellerMessageRequest.Item("TELEFONO-EX").InnerXml = "."
        End If
        If jtellerMessageRequest.Item("NOMBRE").InnerXml = "" Then
            jtellerMessageRequest.Item("NOMBRE").InnerXml = "."
        End If
        If jtellerMessageRequest.Item("APELLIDO").InnerXml = "" Then
            jtellerMessageRequest.Item("APELLIDO").InnerXml = "."
        End If
        If jtellerMessageRequest.Item("FECHA").InnerXml = "" Then
            jtellerMessageRequest.Item("FECHA").InnerXml = "."
        End If
        If jtellerMessageRequest.Item("TELEFONO-BENEFICARIO").InnerXml = "" Then
            jtellerMessageRequest.Item("TELEFONO-BENEFICARIO").InnerXml = "."
        End If
        If jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml = "" Then
            jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml = "."
        End If
        If jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-2").InnerXml = "" Then
            jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-2").InnerXml = "."
        End If
        If jtellerMessageRequest.Item("CEDULA").InnerXml = "" Then
            jtellerMessageRequest.Item("CEDULA").InnerXml = "."
        End If
        If jtellerMessageRequest.Item("MUNICIPIO").InnerXml = "" Then
            jtellerMessageRequest.Item("MUNICIPIO").InnerXml = "."
        End If
        If jtellerMessageRequest.Item("DEPARTAMENTO").InnerXml = "" Then
            jtellerMessageRequest.Item("DEPARTAMENTO").InnerXml = "."
        End If

        ' Left-pads FECHA to 8 characters, then swaps its first two digit pairs and appends the
        ' last four, with slashes. Example: "1151990" pads to "01151990", giving "15/01/1990". A
        ' "." placeholder is padded and rearranged too, but @i_fec_nac_beneficiario sends DBNull
        ' for it instead.
        fecha = Mid(Trim(jtellerMessageRequest.Item("FECHA").InnerXml).PadLeft(8, "0"), 3, 2) _
                & "/" & Mid(Trim(jtellerMessageRequest.Item("FECHA").InnerXml).PadLeft(8, "0"), 1, 2) _
                & "/" & Mid(Trim(jtellerMessageRequest.Item("FECHA").InnerXml).PadLeft(8, "0"), 5, 4)
        Dim sqlCnx As New SqlConnection(ConfigurationSettings.AppSettings("sqlServerRemesas"))
        nombre = Trim(jtellerMessageRequest.Item("NOMBRE").InnerXml)
        apellido = Trim(jtellerMessageRequest.Item("APELLIDO").InnerXml)

        ' The connection is opened before the Try, so a failure to open propagates to the caller
        ' instead of producing a reply document.
        sqlCnx.Open()

        Try
            ' Creamos el objeto comando a partir de la conexion creada
            sqlCmd = New SqlCommand("sp_DatosPagoRemesaWU", sqlCnx)
            sqlCmd.CommandType = CommandType.StoredProcedure

            ' Declared As Object, so Direction and value are resolved by late binding at run time.
            ' The ReturnValue parameter receives the procedure's RETURN code, which picks the
            ' reply below.
            Dim returnValue1 As Object = New SqlParameter("@returnvalue", SqlDbType.BigInt)
            returnValue1.Direction = ParameterDirection.ReturnValue

            sqlCmd.Parameters.Clear()
            sqlCmd.Parameters.Add(returnValue1)
            ' Parameters are added by name without a type, so SqlClient infers each type from the
            ' string value; most are trimmed copies of the form fields.
            sqlCmd.Parameters.Add("@i_numero_remesa", Trim(jtellerMessageRequest.Item("NUMERO-REMESA").InnerXml))
            sqlCmd.Parameters.Add("@i_agencia", Trim(jtellerMessageData.ChildNodes(1).Attributes("agencia").InnerText))
            ' Only the first four characters of the cajero attribute are sent as the teller;
            ' InsertaCertificadoSeguro does the same for @usuario.
            sqlCmd.Parameters.Add("@i_cajero", Mid(Trim(jtellerMessageData.ChildNodes(1).Attributes("cajero").InnerText), 1, 4))
            sqlCmd.Parameters.Add("@i_nombre_cliente", Trim(jtellerMessageRequest.Item("NOMBRE-EX").InnerXml))
            sqlCmd.Parameters.Add("@i_telefono_cliente", Trim(jtellerMessageRequest.Item("TELEFONO-EX").InnerXml))
            ' The two client address lines are trimmed and joined with one space, so two
            ' placeholders send ". ." to the procedure.
            sqlCmd.Parameters.Add("@i_direccion_cliente", Trim(jtellerMessageRequest.Item("DIRECCION1-EX").InnerXml) & " " & Trim(jtellerMessageRequest.Item("DIRECCION2-EX").InnerXml))
            sqlCmd.Parameters.Add("@i_nombres_beneficiario", nombre)
            sqlCmd.Parameters.Add("@i_apellidos_beneficiario", apellido)
            ' Sends DBNull when FECHA is "." or empty, otherwise the rearranged fecha string
            ' computed above.
            sqlCmd.Parameters.Add("@i_fec_nac_beneficiario", IIf(Trim(jtellerMessageRequest.Item("FECHA").InnerXml) = "." Or Trim(jtellerMessageRequest.Item("FECHA").InnerXml) = "", DBNull.Value, fecha))
            sqlCmd.Parameters.Add("@i_telefono_beneficiario", Trim(jtellerMessageRequest.Item("TELEFONO-BENEFICARIO").InnerXml))
            ' The beneficiary address is joined the same way as the client address, so
            ' placeholders again produce ". .".
            sqlCmd.Parameters.Add("@i_direccion_beneficiario", Trim(jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml) & " " & Trim(jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-2").InnerXml))
            sqlCmd.Parameters.Add("@i_cedula_beneficiario", Trim(jtellerMessageRequest.Item("CEDULA").InnerXml))
            sqlCmd.Parameters.Add("@i_municipio_beneficiario", Trim(jtellerMessageRequest.Item("MUNICIPIO").InnerXml))
            sqlCmd.Parameters.Add("@i_departamento_beneficiario", Trim(jtellerMessageRequest.Item("DEPARTAMENTO").InnerXml))

            ' "PAGO" maps to mode P and "EXTORNO" to R; for any other operation the procedure is
            ' called without @i_modo.
            If operation = "PAGO" Then
                sqlCmd.Parameters.Add("@i_modo", "P")
            ElseIf operation = "EXTORNO" Then
                sqlCmd.Parameters.Add("@i_modo", "R")
            End If

            ' The ReturnValue parameter is filled once the procedure finishes, so it is read only
            ' after this call.
            sqlCmd.ExecuteNonQuery()

            ' Return codes: 0 is success and sets SECUENCIA to "1"; -1 means already paid; -2 is a
            ' registration error; -3 asks for the insurance to be reversed first. Any other code
            ' adds no reply nodes, so the document comes back without a status.
            If returnValue1.value = 0 Then
                jtellerMessageRequest.Item("SECUENCIA").InnerXml = "1"
                addJTellerNodes(jtellerMessageData, 0, "", "S", "0")
            ElseIf returnValue1.value = -1 Then
                addJTellerNodes(jtellerMessageData, 1, "REMESA YA PAGADA", "N", "0")
            ElseIf returnValue1.value = -2 Then
                addJTellerNodes(jtellerMessageData, 1, "ERROR EN REGISTRO DE PAGO DE REMESA DE WESTERN UNION", "N", "0")
            ElseIf returnValue1.value = -3 Then
                addJTellerNodes(jtellerMessageData, 1, "EXTORNAR PRIMERO SEGURO DE VIDA Y EMIGRANTE", "N", "0")
            End If

            ' The reply is serialised inside the Try so the success and error paths each set sec
            ' before the Finally runs.
            sec = jtellerMessageData.OuterXml()

        Catch ex As Exception
            ' A database failure is reported with SECUENCIA "1", status 1, flag "N", an empty
            ' second argument and the warning text in the last argument. The exception message is
            ' logged after a timestamped header line.
            jtellerMessageRequest.Item("SECUENCIA").InnerXml = "1"
            addJTellerNodes(jtellerMessageData, 1, "", "N", "ADVERTENCIA: Datos incompletos para generar certificado de remesa")
            writeToBULog(String.Format("[{0}]******ERROR AL REGISTRAR REMESA*****", Now))
            writeToBULog(ex.Message)
            sec = jtellerMessageData.OuterXml()
        Finally
            ' Runs on both paths, disposing the command and closing the connection opened above.
            sqlCmd.Dispose()
            sqlCnx.Close()
            sqlCmd = Nothing
            sqlCnx = Nothing
        End Try

        Return sec
    End Function

    ''' <summary>
    ''' Inserts the insurance certificate through rm_cert_proc in mode 'I' and reports the outcome
    ''' through the ByRef returnCode and returnMessage. It returns True only when the first column
    ''' of the final result set reads "0". A non-zero code copies the second column into
    ''' returnMessage and returns False. An exception sets returnCode to "9999" with the exception
    ''' text.
    ''' </summary>
    Public Shared Function InsertaCertificadoSeguro(ByVal jTellerXml As String, ByRef returnCode As String, ByRef returnMessage As String) As Boolean

        Dim branch As String
        Dim empCode As String
        Dim sqlCmd As SqlCommand
        Dim sqlCnx As SqlConnection
        Dim sqlQuery As String
        Dim reader As SqlDataReader
        Dim jtellerMessageData As New XmlDocument

        jtellerMessageData.LoadXml(jTellerXml)

        Dim nocertificado As String
        Dim jtellerMessageRequest As XmlNode

        Dim result As Boolean

        ' As in the other methods, the request element is the document's second top-level node.
        jtellerMessageRequest = (jtellerMessageData.ChildNodes.Item(1))

        nocertificado = Trim(jtellerMessageRequest.Item("NO.-CERTIFICADO").InnerXml)
        branch = Trim(jtellerMessageRequest.Item("QN02-AGENTE").InnerXml)
        empCode = Trim(jtellerMessageRequest.Item("CODIGO-EMPLEADO").InnerXml)
        sqlCnx = New SqlConnection(ConfigurationSettings.AppSettings("sqlServerRemesas"))

        ' The batch captures the procedure's RETURN value in @ret and selects it as a trailing
        ' result set, which the reader below reads. Holder names, birth date, plan id 1,
        ' percentage 100 and several ids are literals in the SQL, and @i_REMITID reuses the
        ' certificate number bound to @certNo.
        sqlQuery = "declare @ret int, @w_mensaje varchar(32), @w_secuencia varchar(10); exec @ret=rm_cert_proc " & _
        "@i_MODO           = 'I'," & _
        "@i_AGENCIA        = @agencia," & _
        "@i_PLANID         = 1," & _
        "@i_PMTID          = @pmtId," & _
        "@i_EMPLEADO       = @empleado," & _
        "@i_USUARIO        = @usuario," & _
        "@i_NOMBREEMPL     = @nombreEmpleado," & _
        "@i_TELLERID       = @tellerId," & _
        "@i_CERTNO         = @certNo," & _
        "@i_NOMBRE1        = ''," & _
        "@i_NOMBRE2        = ''," & _
        "@i_APELLIDO1      = ''," & _
        "@i_APELLIDO2      = ''," & _
        "@i_FECHANAC       = '01/01/2007'," & _
        "@i_TELEFONOS      = @telefonos," & _
        "@i_NOMBREFAC      = @nombreFac," & _
        "@i_NIT            = @nit," & _
        "@i_DIRECCION      = @direccion," & _
        "@i_CEDULA         = @cedula," & _
        "@i_BENEF1         = @benef1," & _
        "@i_PARENTEZCO1    = @parentezco1," & _
        "@i_PORCENT1       = 100,@i_SUMA           = 0,@i_CUSTID         = 0,@i_BENEFID        = 0,@i_REMITID        = @certNo,@i_MEDIO          = 0 " & _
        " select @ret as 'Retorno', @w_mensaje as 'MensajeError'"

        ' Values are added by name without a type, so SqlClient infers each from the string; the
        ' field values are taken from the XML untrimmed, except the address, which is trimmed and
        ' joined with a space.
        sqlCmd = New SqlCommand(sqlQuery, sqlCnx)
        sqlCmd.Parameters.Add("@agencia", jtellerMessageData.ChildNodes(1).Attributes("agencia").InnerText)
        sqlCmd.Parameters.Add("@pmtId", jtellerMessageRequest.Item("PLAN-DE-CERTIFICADOS").InnerXml)
        sqlCmd.Parameters.Add("@empleado", jtellerMessageRequest.Item("CODIGO-EMPLEADO").InnerXml)
        sqlCmd.Parameters.Add("@usuario", Mid(jtellerMessageData.ChildNodes(1).Attributes("cajero").InnerText, 1, 4))
        sqlCmd.Parameters.Add("@nombreEmpleado", jtellerMessageRequest.Item("NOMBRE-EMPLEADO").InnerXml)
        ' @tellerId receives the whole cajero attribute, while @usuario above receives only its
        ' first four characters.
        sqlCmd.Parameters.Add("@tellerId", jtellerMessageData.ChildNodes(1).Attributes("cajero").InnerText)
        sqlCmd.Parameters.Add("@certNo", jtellerMessageRequest.Item("NO.-CERTIFICADO").InnerXml)
        sqlCmd.Parameters.Add("@telefonos", jtellerMessageRequest.Item("QN08-NO.-DE-TELEFONO").InnerXml)
        sqlCmd.Parameters.Add("@nombreFac", jtellerMessageRequest.Item("NOMBRE-ASEGURADO").InnerXml)
        sqlCmd.Parameters.Add("@nit", jtellerMessageRequest.Item("NIT").InnerXml)
        sqlCmd.Parameters.Add("@direccion", Trim(jtellerMessageRequest.Item("DIRECCION-1").InnerXml) & " " & Trim(jtellerMessageRequest.Item("DIRECCION-2").InnerXml))
        sqlCmd.Parameters.Add("@cedula", jtellerMessageRequest.Item("CEDULA").InnerXml)
        sqlCmd.Parameters.Add("@benef1", jtellerMessageRequest.Item("BENEFICIARIO").InnerXml)
        sqlCmd.Parameters.Add("@parentezco1", jtellerMessageRequest.Item("PARENTESCO").InnerXml)

        Try
            sqlCnx.Open()
            ' The reader reads the procedure's own first result set (Read), moves on with
            ' NextResult, and reads the SELECT of @ret. This expects the procedure to return
            ' exactly one result set before it; if it returns none, the second Read finds no row,
            ' reader(0) throws, and the Catch sets "9999".
            reader = sqlCmd.ExecuteReader()

            reader.Read()
            reader.NextResult()
            reader.Read()

            ' The first column is converted to String, so the code is compared with "0" as text.
            returnCode = reader(0)

            If returnCode <> "0" Then
                returnMessage = Convert.ToString(reader(1))
                writeToBULog("ERROR >> " & returnMessage)
                ' Returning inside the Try still runs the Finally, which disposes the command and
                ' closes the connection.
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ' result is assigned only here; the success and known-error paths return directly from
            ' the Try.
            result = False
            returnCode = "9999"
            returnMessage = ex.Message
            writeToBULog("ERROR << " & ex.Message)
        Finally
            sqlCmd.Dispose()
            sqlCnx.Close()
            sqlCnx.Dispose()
            sqlCmd = Nothing
            sqlCnx = Nothing
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Handles the insurance form tied to a remittance and returns the edited request document as
    ''' XML. An empty VALIDACION looks up employee and beneficiary names. "S" with SECUENCIA "0"
    ''' pays through pagoSeguroRemesa with flag "N" and sets SECUENCIA to "1234". "S" with any other
    ''' SECUENCIA calls it with flag "S". Any other VALIDACION value returns the document with no
    ''' reply nodes, and an exception returns Nothing after logging.
    ''' </summary>
    Public Shared Function segurosRemesas(ByVal jTellerXml As String) As String

        Dim outXml As String
        Try
            Dim nocertificado As String
            Dim agentRm As String
            Dim empCode As String
            Dim jTellerMsgData As New XmlDocument

            ' Parsing happens inside the Try, so malformed XML is logged and Nothing is returned.
            jTellerMsgData.LoadXml(jTellerXml)

            Dim jTellerMsgReq As XmlNode

            jTellerMsgReq = (jTellerMsgData.ChildNodes.Item(1))

            nocertificado = Trim(jTellerMsgReq.Item("NO.-CERTIFICADO").InnerXml)
            agentRm = Trim(jTellerMsgReq.Item("QN02-AGENTE").InnerXml)
            empCode = Trim(jTellerMsgReq.Item("CODIGO-EMPLEADO").InnerXml)

            ' Lookup mode. Empty employee fields are first set to a single space, so they are
            ' never empty in the returned XML even when a lookup fails.
            If Trim(jTellerMsgReq.Item("VALIDACION").InnerXml) = "" Then

                If jTellerMsgReq.Item("CODIGO-EMPLEADO").InnerXml = "" Then
                    jTellerMsgReq.Item("CODIGO-EMPLEADO").InnerXml = " "
                End If

                If jTellerMsgReq.Item("NOMBRE-EMPLEADO").InnerXml = "" Then
                    jTellerMsgReq.Item("NOMBRE-EMPLEADO").InnerXml = " "
                End If

                Dim empName2, resultado, nombreBene As String
                Dim resultBoolean As Boolean

                ' Agent "99" uses search type "E", which fills only the employee name; on success
                ' the beneficiary becomes fixed text and the reply's last argument carries the
                ' employee name. Other agents use search type "2", which also returns the
                ' beneficiary name.
                If agentRm = "99" Then
                    ' empName2 starts as a single space because the lookup sets the employee name
                    ' only when it succeeds.
                    empName2 = " "
                    resultado = consultaNombreRemesas("E", nocertificado, empCode, resultBoolean, nombreBene, empName2, agentRm)
                    If resultBoolean Then
                        ' Names pass through strReplaceInvalidChars, so ñ and lowercase accented
                        ' vowels become plain letters before they go into the XML.
                        jTellerMsgReq.Item("NOMBRE-EMPLEADO").InnerXml = strReplaceInvalidChars(empName2)
                        jTellerMsgReq.Item("BENEFICIARIO").InnerXml = "ENVIADA POR WESTERN UNION"
                        addJTellerNodes(jTellerMsgData, 0, "", "S", "Remesa ENVIADA POR WESTERN UNION" & vbCrLf & "Empleado: " & strReplaceInvalidChars(empName2))
                    Else
                        ' On a failed "E" lookup both name fields are reset to a space and the
                        ' lookup's message becomes the error text.
                        jTellerMsgReq.Item("NOMBRE-EMPLEADO").InnerXml = " "
                        jTellerMsgReq.Item("BENEFICIARIO").InnerXml = " "
                        addJTellerNodes(jTellerMsgData, 1, resultado, "N", "0")
                    End If
                Else
                    ' With search type "2", resultado holds the summary of the beneficiary and
                    ' employee names. It goes back in the reply's last argument on success and as
                    ' the error message on failure.
                    resultado = consultaNombreRemesas("2", nocertificado, empCode, resultBoolean, nombreBene, empName2, agentRm)
                    If resultBoolean Then
                        jTellerMsgReq.Item("BENEFICIARIO").InnerXml = strReplaceInvalidChars(Trim(nombreBene))
                        jTellerMsgReq.Item("NOMBRE-EMPLEADO").InnerXml = strReplaceInvalidChars(Trim(empName2))

                        addJTellerNodes(jTellerMsgData, 0, "", "S", resultado)
                    Else
                        addJTellerNodes(jTellerMsgData, 1, resultado, "N", "0")
                    End If
                End If

            ElseIf Trim(jTellerMsgReq.Item("VALIDACION").InnerXml) = "S" _
            And jTellerMsgReq.Item("SECUENCIA").InnerXml = "0" Then

                Dim tipoPago As String
                Dim planId As String
                Dim returnCode, returnMessage, secuencia, total As String

                ' The plan, payment type and amount come from the form; agencia and the full
                ' cajero attribute are passed to the procedure as branch and teller.
                planId = jTellerMsgReq.Item("PLAN-DE-CERTIFICADOS").InnerXml
                tipoPago = jTellerMsgReq.Item("QN02-TIPO-PAGO").InnerXml
                total = jTellerMsgReq.Item("TOTAL").InnerXml

                ' The last argument "N" is sent as @i_REVERSION, making this call a payment.
                If pagoSeguroRemesa(jTellerMsgData.ChildNodes(1).Attributes("agencia").InnerText, planId, tipoPago, empCode, nocertificado, jTellerMsgData.ChildNodes(1).Attributes("cajero").InnerText, total, agentRm, returnCode, returnMessage, secuencia, "N") Then
                    ' SECUENCIA becomes "1234" after a successful payment, so the next "S" request
                    ' with this document takes the reversal branch below.
                    jTellerMsgReq.Item("SECUENCIA").InnerXml = "1234"
                    addJTellerNodes(jTellerMsgData, 0, "", "S", "0")
                Else
                    ' On failure SECUENCIA stays "0", so the next "S" request is again taken as a
                    ' payment.
                    addJTellerNodes(jTellerMsgData, 1, returnMessage, "N", "0")
                End If
            ElseIf Trim(jTellerMsgReq.Item("VALIDACION").InnerXml) = "S" _
            And Not jTellerMsgReq.Item("SECUENCIA").InnerXml = "0" Then

                Dim tipoPago As String
                Dim planId As String
                Dim returnCode, returnMessage, secuencia, total As String

                planId = jTellerMsgReq.Item("PLAN-DE-CERTIFICADOS").InnerXml
                tipoPago = jTellerMsgReq.Item("QN02-TIPO-PAGO").InnerXml
                total = jTellerMsgReq.Item("TOTAL").InnerXml
                ' Same arguments as the payment above, but flag "S" is sent as @i_REVERSION and
                ' SECUENCIA is left as it came.
                If pagoSeguroRemesa( _
                jTellerMsgData.ChildNodes(1).Attributes("agencia").InnerText, _
                planId, _
                tipoPago, _
                empCode, _
                nocertificado, _
                jTellerMsgData.ChildNodes(1).Attributes("cajero").InnerText, _
                total, _
                agentRm, _
                returnCode, _
                returnMessage, _
                secuencia, _
                "S") Then
                    ' The status is passed as the string "0" or "1" here and as the number 0 or 1
                    ' in the other branches.
                    addJTellerNodes(jTellerMsgData, "0", "", "S", "0")
                Else
                    addJTellerNodes(jTellerMsgData, "1", returnMessage, "N", "0")
                End If
            End If

            outXml = jTellerMsgData.OuterXml

        Catch ex As Exception
            ' outXml is still Nothing when an exception occurs, so the caller receives Nothing.
            writeToBULog("segurosRemesas EXCEPTION OUT: " & ex.Message)
        End Try


        Return outXml
    End Function

    ''' <summary>
    ''' Looks up names through sp_seguros_consulta_remesa_empleado, returns a message text and
    ''' reports success through the ByRef returnCode. Only the first row is read. A first column of
    ''' "0" means failure, with the second column as the message. Otherwise the second column is the
    ''' employee name, and for search type "2" the third column is the beneficiary name. remName is
    ''' left untouched for other search types, so the caller's value survives.
    ''' </summary>
    Private Shared Function consultaNombreRemesas(ByVal tipoConsulta As String, ByVal remIdExt As String, ByVal empCode As String, ByRef returnCode As Boolean, ByRef remName As String, ByRef empName As String, ByVal branch As String) As String

        Dim sqlCnx As New SqlConnection(ConfigurationSettings.AppSettings("sqlServerRemesas"))
        ' The command text names the procedure as the first statement of the batch, which T-SQL
        ' runs without EXEC, with the four named arguments bound below.
        Dim sqlCmd As SqlCommand = _
            New SqlCommand( _
            "sp_seguros_consulta_remesa_empleado @searchType=@searchType" & _
            ", @remitIdExt=@remitIdExt" & _
            ", @employeeId=@employeeId" & _
            ", @branch=@branch", _
            sqlCnx)
        Dim readerSegurosRm As SqlDataReader
        Dim returnMessage As String

        sqlCmd.Parameters.Add("@searchType", tipoConsulta)
        sqlCmd.Parameters.Add("@remitIdExt", remIdExt)
        sqlCmd.Parameters.Add("@employeeId", empCode)
        sqlCmd.Parameters.Add("@branch", branch)

        Try

            sqlCnx.Open()

            readerSegurosRm = sqlCmd.ExecuteReader

            ' An empty result set yields failure with a fixed message rather than an exception.
            If readerSegurosRm.HasRows Then
                readerSegurosRm.Read()
                If readerSegurosRm.Item(0) = "0" Then
                    returnCode = False
                    returnMessage = readerSegurosRm.Item(1)
                Else
                    ' Employee names longer than 40 characters are cut: a 55-character name keeps
                    ' characters 1 to 40; names of 40 or fewer are kept whole.
                    If Len(Convert.ToString(readerSegurosRm.Item(1))) <= 40 Then
                        empName = Convert.ToString(readerSegurosRm.Item(1))
                    Else
                        empName = Mid(Convert.ToString(readerSegurosRm.Item(1)), 1, 40)
                    End If

                    If tipoConsulta = "2" Then
                        remName = Convert.ToString(readerSegurosRm.Item(2))
                    End If

                    returnCode = True

                    ' On success the returned message combines both names; with search type "E",
                    ' remName is whatever the caller passed in.
                    returnMessage = "Beneficiario de remesa: " & remName & vbCrLf & _
                    "Nombre del empleado: " & empName
                End If
            Else
                returnCode = False
                returnMessage = "No se encontraron filas en la busqueda."
            End If

        Catch ex As Exception
            ' An exception also reports failure, with the exception text as the returned message.
            returnCode = False
            returnMessage = ex.Message
        Finally
            ' The reader is checked for Nothing because an exception can occur before
            ' ExecuteReader assigns it.
            If Not readerSegurosRm Is Nothing Then
                readerSegurosRm.Close()
            End If
            sqlCmd.Dispose()
            sqlCnx.Close()
            sqlCnx.Dispose()
            sqlCmd = Nothing
            sqlCnx = Nothing
        End Try

        Return returnMessage
    End Function

    Private Shared Function pagoSeguroRemesa(ByVal agencia As String, ByVal planid As String, ByVal pmtId As String, ByVal codEmpleado As String, ByVal remitId As String, ByVal tellerId As String, ByVal valor As String, ByVal agenteRm As String, ByRef returnCode As String, ByRef returnMessage As String, ByRef secuencia As String, ByVal transaccion As String) As Boolean
        Dim sqlCnx As New SqlConnection(ConfigurationSettings.AppSettings("sqlServerRemesas"))
        ' @w_mensaje and @w_secuencia are batch variables bound to the procedure's OUTPUT
        ' parameters and returned with @ret in the final SELECT. The reader reads only the first
        ' result set, so rm_cert_pmt is expected to return no rows of its own before that SELECT.
        Dim sqlQuery As String = "declare @ret int, @w_mensaje varchar(32), @w_secuencia varchar(10); exec @ret=rm_cert_pmt "

        sqlQuery = sqlQuery & "@i_AGENCIA = @agencia,"
        sqlQuery = sqlQuery & "@i_PLANID = @planId,"
        sqlQuery = sqlQuery & "@i_PMTID = @pmtId,"
        sqlQuery = sqlQuery & "@i_EMPLEADO = @empleado,"
        sqlQuery = sqlQuery & "@i_REMITID = @remitId, "
        sqlQuery = sqlQuery & "@i_TELLERID = @tellerId,"
        sqlQuery = sqlQuery & "@i_VALOR = @valor,"
        sqlQuery = sqlQuery & "@i_REVERSION = @reversion,"
        sqlQuery = sqlQuery & "@i_AGENTE = @agente,"
        sqlQuery = sqlQuery & "@o_MENSAJE = @w_mensaje OUT ,"
        sqlQuery = sqlQuery & "@o_SECUENCIA = @w_secuencia OUT;"
        sqlQuery = sqlQuery & "select @ret as 'Retorno', @w_mensaje as 'MensajeError', @w_secuencia as 'Secuencia'"

        Dim sqlCmd As SqlCommand = _
            New SqlCommand(sqlQuery, sqlCnx)
        sqlCmd.Parameters.Add("@agencia", agencia)
        sqlCmd.Parameters.Add("@planId", planid)
        sqlCmd.Parameters.Add("@pmtId", pmtId)
        sqlCmd.Parameters.Add("@empleado", codEmpleado)
        sqlCmd.Parameters.Add("@remitId", remitId)
        sqlCmd.Parameters.Add("@tellerId", tellerId)
        ' valor is the form's TOTAL text, passed through as a string.
        sqlCmd.Parameters.Add("@valor", valor)
        sqlCmd.Parameters.Add("@reversion", transaccion)
        sqlCmd.Parameters.Add("@agente", agenteRm)
        Dim readerSeguroRemesa As SqlDataReader
        Try
            sqlCnx.Open()
            readerSeguroRemesa = sqlCmd.ExecuteReader

            ' Only one Read is made; the single row of the final SELECT holds all three values.
            readerSeguroRemesa.Read()

            ' The first column is converted to text, so "0" is compared as a string.
            returnCode = readerSeguroRemesa.Item(0)

            If returnCode <> "0" Then
                returnMessage = readerSeguroRemesa.Item(1)
                writeToBULog("ERROR >> " & returnMessage)
                Return False
            Else
                secuencia = readerSeguroRemesa.Item(2)
            End If

        Catch ex As Exception
            returnCode = "8888"
            returnMessage = ex.Message
            writeToBULog("ERROR << " & ex.Message)
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCnx.Close()
            sqlCnx.Dispose()
            sqlCmd = Nothing
            sqlCnx = Nothing
        End Try


        ' Reached only on success; both failure paths return inside the Try after the Finally has
        ' run.
        Return True
    End Function

    ''' <summary>
    ''' Handles the certificate form for remittance insurance in the same VALIDACION/SECUENCIA steps
    ''' as segurosRemesas, with more work in each. An empty VALIDACION fills the form from stored
    ''' remittance, beneficiary and customer data and checks the beneficiary's age. "S" with
    ''' SECUENCIA "0" checks cash against the total, marks the payment period, pays, then inserts
    ''' the certificate. "S" with another SECUENCIA reverses the payment. Exceptions are logged and
    ''' Nothing is returned.
    ''' </summary>
    Public Shared Function CertificadoSeguroRemesas(ByVal jTellerXml As String) As String

        Dim outXml As String

        Try

            Dim branch As String
            Dim empCode As String
            Dim sqlCmd As SqlCommand
            Dim sqlCnx As SqlConnection
            Dim reader As SqlDataReader
            Dim jtellerMessageData As New XmlDocument
            Dim nocertificado As String
            Dim jtellerMessageRequest As XmlNode
            Dim empName, empName2 As String
            Dim resultBoolean As Boolean

            jtellerMessageData.LoadXml(jTellerXml)

            jtellerMessageRequest = (jtellerMessageData.ChildNodes.Item(1))

            nocertificado = Trim(jtellerMessageRequest.Item("NO.-CERTIFICADO").InnerXml)
            ' QN02-AGENTE is kept as branch and compared with numbers below, so a non-numeric
            ' value raises an InvalidCastException that ends in the outer Catch.
            branch = Trim(jtellerMessageRequest.Item("QN02-AGENTE").InnerXml)
            empCode = Trim(jtellerMessageRequest.Item("CODIGO-EMPLEADO").InnerXml)

            If Trim(jtellerMessageRequest.Item("VALIDACION").InnerXml) = "" Then

                ' All output fields are reset to a single space first, so fields that are not
                ' filled later, as on "not found", come back blank rather than with the caller's
                ' values.
                jtellerMessageRequest.Item("NOMBRE-EMPLEADO").InnerXml = " "
                jtellerMessageRequest.Item("BENEFICIARIO").InnerXml = " "
                jtellerMessageRequest.Item("PARENTESCO").InnerXml = " "
                jtellerMessageRequest.Item("NIT").InnerXml = " "
                jtellerMessageRequest.Item("DIRECCION-1").InnerXml = " "
                jtellerMessageRequest.Item("DIRECCION-2").InnerXml = " "
                jtellerMessageRequest.Item("NOMBRE-ASEGURADO").InnerXml = " "
                jtellerMessageRequest.Item("CEDULA").InnerXml = " "
                jtellerMessageRequest.Item("NOMBRE-ASEGURADO-EXEQUIAS").InnerXml = " "
                jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml = " "
                jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-2").InnerXml = " "
                jtellerMessageRequest.Item("MES").InnerXml = " "
                jtellerMessageRequest.Item("MUNICIPALIDAD").InnerXml = " "
                jtellerMessageRequest.Item("DEPARTAMENTO").InnerXml = " "
                jtellerMessageRequest.Item("ANUAL").InnerXml = " "
                jtellerMessageRequest.Item("SEMESTRAL").InnerXml = " "
                jtellerMessageRequest.Item("TRIMESTRAL").InnerXml = " "
                jtellerMessageRequest.Item("MENSUAL").InnerXml = " "

                sqlCnx = New SqlConnection(ConfigurationSettings.AppSettings("sqlServerRemesas"))
                Dim sqlQryRem As String

                ' Agent 99 reads a paid ('P') row of RM_REM_WU by NUMERO_REMESA; other agents join
                ' RM_REMITANCES, RM_CUSTOMERS and RM_BENEFICIARIES for a remittance with status
                ' 'R'. Both queries return the same column aliases, so the reading code below
                ' serves either. EDAD is the age in days, and DIRECCION_ASEGURADO is cut to 80
                ' characters by SUBSTRING.
                If branch = 99 Then
                    sqlQryRem = "SELECT " & _
                    "MUNICIPIO_BENEFICIARIO 'MUNICIPIO'," & _
                    "DEPARTAMENTO_BENEFICIARIO 'DEPARTAMENTO'," & _
                    "RTRIM(NOMBRES_BENEFICIARIO) + ' ' + RTRIM(APELLIDOS_BENEFICIARIO) 'NOMBRE_ASEGURADO'," & _
                    "CEDULA_BENEFICIARIO 'CEDULA_ASEGURADO'," & _
                    "NOMBRE_CLIENTE 'ASEGURADO_EXEQUIAS'," & _
                    "ISNULL(TELEFONO_CLIENTE,0) 'TELEFONO_ASEGURADO_EXEQUIAS'," & _
                    "ISNULL(DIRECCION_CLIENTE,'') 'DIRECCION_ASEGURADO_EXEQUIAS'," & _
                    "SUBSTRING(ISNULL(DIRECCION_BENEFICIARIO,'') + ', ' + ISNULL(MUNICIPIO_BENEFICIARIO,'') + ', ' + ISNULL(DEPARTAMENTO_BENEFICIARIO,''),1,80) 'DIRECCION_ASEGURADO'," & _
                    "ISNULL(TELEFONO_BENEFICIARIO,0) 'TELEFONO_ASEGURADO'," & _
                    "CONVERT(VARCHAR,ISNULL(FEC_NAC_BENEFICIARIO,0),101) 'FECHA_NAC_ASEGURADO', " & _
                    "ISNULL(DATEDIFF(d,FEC_NAC_BENEFICIARIO,GETDATE()),0) 'EDAD'  " & _
                    "FROM RM_REM_WU " & _
                    "WHERE NUMERO_REMESA = @remitId AND ESTADO = 'P'"
                ElseIf branch <> 99 Then
                    Dim nroSucursal As String

                    ' Agent 1 matches any branch flagged DELAGRO = 1 in RM_BRANCH; any other agent
                    ' must match the remittance's branch exactly through @branch.
                    If branch = 1 Then
                        nroSucursal = " IN (SELECT BRANCHNO FROM RM_BRANCH WHERE DELAGRO = 1)"
                    Else
                        nroSucursal = " = @branch"
                    End If
                    sqlQryRem = "select " & _
                    "isnull(MUNICIPIO,'.') 'MUNICIPIO'," & _
                    "isnull(DEPARTAMENTO,'.') 'DEPARTAMENTO'," & _
                    "PAIDTO 'NOMBRE_ASEGURADO'," & _
                    "PAIDID 'CEDULA_ASEGURADO'," & _
                    "RTRIM(C.FIRSTNAME) + ' ' + RTRIM(C.LASTNAME) 'ASEGURADO_EXEQUIAS'," & _
                    "ISNULL(HOMEPH,0) 'TELEFONO_ASEGURADO_EXEQUIAS'," & _
                    "ISNULL(ADDRESS,'.') 'DIRECCION_ASEGURADO_EXEQUIAS'," & _
                    "SUBSTRING(ISNULL(B.DIRECCION,'') + ', ' + ISNULL(B.MUNICIPIO,'') + ', ' + ISNULL(DEPARTAMENTO,''),1,80) 'DIRECCION_ASEGURADO'," & _
                    "ISNULL(B.TELCASA,0) 'TELEFONO_ASEGURADO'," & _
                    "CONVERT(VARCHAR,ISNULL(B.BIRTHDAY,0),101) 'FECHA_NAC_ASEGURADO', " & _
                    "ISNULL(DATEDIFF(d,B.BIRTHDAY,GETDATE()),0) 'EDAD' " & _
                    "from RM_REMITANCES R,RM_CUSTOMERS C,RM_BENEFICIARIES B " & _
                    "WHERE R.STATUS = 'R' AND R.CUSTID = C.CUSTID AND R.BENEFID = B.BENEFID AND REMITID = @remitId AND R.BRANCHNO " & nroSucursal
                End If

                ' This inner Try has no Catch: errors go to the outer Catch, while its Finally
                ' closes the reader and the connection, including after the early returns for age.
                Try
                sqlCnx.Open()
                sqlCmd = New SqlCommand(sqlQryRem, sqlCnx)
                sqlCmd.Parameters.Add("@remitId", nocertificado)
                sqlCmd.Parameters.Add("@branch", branch)
                reader = sqlCmd.ExecuteReader
                ' Only the first matching row is used when several match.
                If reader.HasRows Then
                    reader.Read()

                    ' EDAD is in days: 6570 is 18 × 365 and 21900 is 60 × 365, so only 6570
                    ' through 21899 days pass. A missing birth date makes DATEDIFF NULL, ISNULL
                    ' turns it into 0, and the beneficiary is rejected as under 18.
                    If reader.Item("EDAD") < 6570 Then
                        addJTellerNodes(jtellerMessageData, 1, "EDAD DEL BENEFICIARIO MENOR A 18 AÑOS", "N", "0")
                        Return jtellerMessageData.OuterXml()
                    ElseIf reader.Item("EDAD") >= 21900 Then
                        addJTellerNodes(jtellerMessageData, 1, "EDAD DEL BENEFICIARIO MAYOR A 60 AÑOS", "N", "0")
                        Return jtellerMessageData.OuterXml()
                    End If

                    ' Search type "E" fills empName only when the employee is found; empName stays
                    ' Nothing otherwise, which has length 0 and selects the error reply below.
                    consultaNombreRemesas("E", nocertificado, empCode, resultBoolean, empName2, empName, branch)

                    ' The insured's phone is reduced to digits; ISNULL(...,0) in the query and
                    ' ValidaDigitos both give "0" when there is none.
                    jtellerMessageRequest.Item("QN08-NO.-DE-TELEFONO").InnerXml = ValidaDigitos(Trim(reader.Item("TELEFONO_ASEGURADO")))

                    ' Addresses longer than 40 characters are split: a 55-character address puts
                    ' characters 1 to 40 in DIRECCION-1 and 41 to 55 in DIRECCION-2. The query
                    ' caps this address at 80, so DIRECCION-2 holds at most 40. A shorter address
                    ' uses DIRECCION-1 alone, with "." in DIRECCION-2.
                    If Len(Trim(reader.Item("DIRECCION_ASEGURADO"))) > 40 Then
                        jtellerMessageRequest.Item("DIRECCION-1").InnerXml = Mid(Trim(reader.Item("DIRECCION_ASEGURADO")), 1, 40)
                        jtellerMessageRequest.Item("DIRECCION-2").InnerXml = Mid(Trim(reader.Item("DIRECCION_ASEGURADO")), 41, Len(Trim(reader.Item("DIRECCION_ASEGURADO"))) - 40)
                    ElseIf Len(Trim(reader.Item("DIRECCION_ASEGURADO"))) > 0 Then
                        jtellerMessageRequest.Item("DIRECCION-1").InnerXml = Trim(reader.Item("DIRECCION_ASEGURADO"))
                        jtellerMessageRequest.Item("DIRECCION-2").InnerXml = "."
                    ElseIf Len(Trim(reader.Item("DIRECCION_ASEGURADO"))) = 0 Then
                        jtellerMessageRequest.Item("DIRECCION-1").InnerXml = "."
                        jtellerMessageRequest.Item("DIRECCION-2").InnerXml = "."
                    End If

                    ' Only the insured's name is cut to 40 characters; the other values copied
                    ' here keep the length the query returned.
                    jtellerMessageRequest.Item("NOMBRE-ASEGURADO").InnerXml = Mid(Trim(reader.Item("NOMBRE_ASEGURADO")), 1, 40)
                    ' FECHA gets the birth date as the query's CONVERT style 101 produced it,
                    ' mm/dd/yyyy.
                    jtellerMessageRequest.Item("FECHA").InnerXml = Trim(reader.Item("FECHA_NAC_ASEGURADO"))
                    jtellerMessageRequest.Item("CEDULA").InnerXml = Trim(reader.Item("CEDULA_ASEGURADO"))

                    ' The customer's name, address and phone fill NOMBRE-ASEGURADO-EXEQUIAS and
                    ' the DIRECCION-BENEFICIARIO and TELEFONO-BENEFICARIO fields.
                    jtellerMessageRequest.Item("NOMBRE-ASEGURADO-EXEQUIAS").InnerXml = Trim(reader.Item("ASEGURADO_EXEQUIAS"))

                    ' The customer address is split the same way, but the query does not cap it,
                    ' so DIRECCION-BENEFICIARIO-2 can exceed 40 characters.
                    If Len(Trim(reader.Item("DIRECCION_ASEGURADO_EXEQUIAS"))) > 40 Then
                        jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml = Mid(Trim(reader.Item("DIRECCION_ASEGURADO_EXEQUIAS")), 1, 40)
                        jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-2").InnerXml = Mid(Trim(reader.Item("DIRECCION_ASEGURADO_EXEQUIAS")), 41, Len(Trim(reader.Item("DIRECCION_ASEGURADO_EXEQUIAS"))) - 40)
                    ElseIf Len(Trim(reader.Item("DIRECCION_ASEGURADO_EXEQUIAS"))) > 0 Then
                        jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml = Trim(reader.Item("DIRECCION_ASEGURADO_EXEQUIAS"))
                        jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-2").InnerXml = "."
                    ElseIf Len(Trim(reader.Item("DIRECCION_ASEGURADO_EXEQUIAS"))) = 0 Then
                        jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml = "."
                        jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-2").InnerXml = "."
                    End If

                    jtellerMessageRequest.Item("TELEFONO-BENEFICARIO").InnerXml = ValidaDigitos(Trim(reader.Item("TELEFONO_ASEGURADO_EXEQUIAS")))

                    ' MES is the current month's name in the thread's culture, in upper case.
                    jtellerMessageRequest.Item("MES").InnerXml = Now().ToString("MMMM").ToUpper

                    ' An empty municipality or department is replaced with "." so neither field is
                    ' left blank.
                    If Len(Trim(reader.Item("MUNICIPIO"))) = 0 Then
                        jtellerMessageRequest.Item("MUNICIPALIDAD").InnerXml = "."
                    Else
                        jtellerMessageRequest.Item("MUNICIPALIDAD").InnerXml = Trim(reader.Item("MUNICIPIO"))
                    End If

                    If Len(Trim(reader.Item("DEPARTAMENTO"))) = 0 Then
                        jtellerMessageRequest.Item("DEPARTAMENTO").InnerXml = "."
                    Else
                        jtellerMessageRequest.Item("DEPARTAMENTO").InnerXml = Trim(reader.Item("DEPARTAMENTO"))
                    End If

                    ' The reader is closed here on the found path; the Finally below closes it on the others.
                    reader.Close()
                    reader = Nothing

                    ' The remittance data stays filled in either way; only the reply status
                    ' depends on whether an employee name was found.
                    If Len(empName) > 0 Then
                        jtellerMessageRequest.Item("NOMBRE-EMPLEADO").InnerXml = empName
                        addJTellerNodes(jtellerMessageData, 0, "", "S", "0")
                    Else
                        addJTellerNodes(jtellerMessageData, 1, "Empleado no encontrado", "N", "0")
                    End If

                Else
                    ' With no matching remittance, every output field keeps the single space set
                    ' above.
                    addJTellerNodes(jtellerMessageData, 1, "Datos de remesa no encontrados", "N", "0")
                End If
                Finally
                    If Not reader Is Nothing Then
                        reader.Close()
                    End If
                    sqlCnx.Close()
                End Try

                ' This cleanup runs on every path that leaves the inner Try normally, including
                ' the not-found and employee-not-found replies. The early age returns skip it.
                jtellerMessageRequest.Item("NOMBRE-EMPLEADO").InnerXml = strReplaceInvalidChars(jtellerMessageRequest.Item("NOMBRE-EMPLEADO").InnerXml)
                jtellerMessageRequest.Item("DIRECCION-1").InnerXml = strReplaceInvalidChars(jtellerMessageRequest.Item("DIRECCION-1").InnerXml)
                jtellerMessageRequest.Item("DIRECCION-2").InnerXml = strReplaceInvalidChars(jtellerMessageRequest.Item("DIRECCION-2").InnerXml)
                jtellerMessageRequest.Item("NOMBRE-ASEGURADO").InnerXml = strReplaceInvalidChars(jtellerMessageRequest.Item("NOMBRE-ASEGURADO").InnerXml)
                jtellerMessageRequest.Item("NOMBRE-ASEGURADO-EXEQUIAS").InnerXml = strReplaceInvalidChars(jtellerMessageRequest.Item("NOMBRE-ASEGURADO-EXEQUIAS").InnerXml)
                jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml = strReplaceInvalidChars(jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-1").InnerXml)
                jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-2").InnerXml = strReplaceInvalidChars(jtellerMessageRequest.Item("DIRECCION-BENEFICIARIO-2").InnerXml)
                jtellerMessageRequest.Item("MUNICIPALIDAD").InnerXml = strReplaceInvalidChars(jtellerMessageRequest.Item("MUNICIPALIDAD").InnerXml)
                jtellerMessageRequest.Item("DEPARTAMENTO").InnerXml = strReplaceInvalidChars(jtellerMessageRequest.Item("DEPARTAMENTO").InnerXml)

            ElseIf Trim(jtellerMessageRequest.Item("VALIDACION").InnerXml) = "S" _
            And jtellerMessageRequest.Item("SECUENCIA").InnerXml = "0" Then

                ' In pay mode a blank NIT gets a space and blank address lines get ".".
                If jtellerMessageRequest.Item("NIT").InnerXml.Trim().Length = 0 Then
                    jtellerMessageRequest.Item("NIT").InnerXml = " "
                End If

                If jtellerMessageRequest.Item("DIRECCION-1").InnerXml.Trim().Length = 0 Then
                    jtellerMessageRequest.Item("DIRECCION-1").InnerXml = "."
                End If
                If jtellerMessageRequest.Item("DIRECCION-2").InnerXml.Trim().Length = 0 Then
                    jtellerMessageRequest.Item("DIRECCION-2").InnerXml = "."
                End If

                Dim tipoPago As String
                Dim planId As String
                Dim returnCode, returnMessage, secuencia, total As String

                ' total stays a string; the comparisons below convert it to Double.
                planId = jtellerMessageRequest.Item("PLAN-DE-CERTIFICADOS").InnerXml
                tipoPago = jtellerMessageRequest.Item("QN02-TIPO-PAGO").InnerXml
                total = jtellerMessageRequest.Item("TOTAL").InnerXml

                ' EFECTIVO must equal TOTAL as numbers, so "20.00" and "20" match. A non-numeric
                ' value throws and ends in the outer Catch, returning Nothing.
                If CDbl(jtellerMessageRequest.Item("EFECTIVO").InnerXml) <> CDbl(jtellerMessageRequest.Item("TOTAL").InnerXml) Then
                    addJTellerNodes(jtellerMessageData, 1, "TOTAL NO CUADRA", "N", "0")
                    Return jtellerMessageData.OuterXml()
                End If

                ' 20 marks MENSUAL, 60 TRIMESTRAL, 120 SEMESTRAL and 235 ANUAL with "X". Any other
                ' amount leaves the four marks as they came in the request.
                If total = 20 Then
                    jtellerMessageRequest.Item("ANUAL").InnerXml = " "
                    jtellerMessageRequest.Item("SEMESTRAL").InnerXml = " "
                    jtellerMessageRequest.Item("TRIMESTRAL").InnerXml = " "
                    jtellerMessageRequest.Item("MENSUAL").InnerXml = "X"
                ElseIf total = 60 Then
                    jtellerMessageRequest.Item("ANUAL").InnerXml = " "
                    jtellerMessageRequest.Item("SEMESTRAL").InnerXml = " "
                    jtellerMessageRequest.Item("TRIMESTRAL").InnerXml = "X"
                    jtellerMessageRequest.Item("MENSUAL").InnerXml = " "
                ElseIf total = 120 Then
                    jtellerMessageRequest.Item("ANUAL").InnerXml = " "
                    jtellerMessageRequest.Item("SEMESTRAL").InnerXml = "X"
                    jtellerMessageRequest.Item("TRIMESTRAL").InnerXml = " "
                    jtellerMessageRequest.Item("MENSUAL").InnerXml = " "
                ElseIf total = 235 Then
                    jtellerMessageRequest.Item("ANUAL").InnerXml = "X"
                    jtellerMessageRequest.Item("SEMESTRAL").InnerXml = " "
                    jtellerMessageRequest.Item("TRIMESTRAL").InnerXml = " "
                    jtellerMessageRequest.Item("MENSUAL").InnerXml = " "
                End If


                ' The payment is made before the certificate. If inserting the certificate fails,
                ' the payment is reversed with "S" and SECUENCIA goes back to "0", so a later "S"
                ' request is taken as a new payment. If the reversal also fails, SECUENCIA keeps the
                ' certificate number, so a later "S" request reverses it. The reply nodes are added before the reversal
                ' runs, so the teller sees the insertion error and not the reversal's outcome.
                If pagoSeguroRemesa(jtellerMessageData.ChildNodes(1).Attributes("agencia").InnerText, planId, tipoPago, empCode, nocertificado, jtellerMessageData.ChildNodes(1).Attributes("cajero").InnerText, total, branch, returnCode, returnMessage, secuencia, "N") Then
                    ' InsertaCertificadoSeguro parses the original request string jTellerXml, not
                    ' this edited document.
                    If InsertaCertificadoSeguro(jTellerXml, returnCode, returnMessage) Then
                        ' On success SECUENCIA carries the certificate number, which makes the
                        ' next "S" request a reversal.
                        jtellerMessageRequest.Item("SECUENCIA").InnerXml = nocertificado
                        addJTellerNodes(jtellerMessageData, 0, "", "S", "0")
                    Else
                        jtellerMessageRequest.Item("SECUENCIA").InnerXml = "0"
                        addJTellerNodes(jtellerMessageData, 1, returnMessage, "N", "0")
                        If Not pagoSeguroRemesa(jtellerMessageData.ChildNodes(1).Attributes("agencia").InnerText, planId, tipoPago, empCode, nocertificado, jtellerMessageData.ChildNodes(1).Attributes("cajero").InnerText, total, branch, returnCode, returnMessage, secuencia, "S") Then
                            jtellerMessageRequest.Item("SECUENCIA").InnerXml = nocertificado
                        End If
                    End If
                Else
                    ' A failed payment leaves SECUENCIA at "0", so the next "S" request is again a
                    ' payment.
                    jtellerMessageRequest.Item("SECUENCIA").InnerXml = "0"
                    addJTellerNodes(jtellerMessageData, 1, returnMessage, "N", "0")
                End If

            ElseIf Trim(jtellerMessageRequest.Item("VALIDACION").InnerXml) = "S" _
            And Not jtellerMessageRequest.Item("SECUENCIA").InnerXml = "0" Then

                ' Reversal mode repeats the placeholder and period-mark steps of pay mode but has
                ' no cash check and no certificate insertion; it calls only the payment procedure,
                ' with flag "S".
                If jtellerMessageRequest.Item("NIT").InnerXml.Trim().Length = 0 Then
                    jtellerMessageRequest.Item("NIT").InnerXml = " "
                End If

                If jtellerMessageRequest.Item("DIRECCION-1").InnerXml.Trim().Length = 0 Then
                    jtellerMessageRequest.Item("DIRECCION-1").InnerXml = "."
                End If
                If jtellerMessageRequest.Item("DIRECCION-2").InnerXml.Trim().Length = 0 Then
                    jtellerMessageRequest.Item("DIRECCION-2").InnerXml = "."
                End If

                Dim tipoPago As String
                Dim planId As String
                Dim returnCode, returnMessage, secuencia, total As String

                planId = jtellerMessageRequest.Item("PLAN-DE-CERTIFICADOS").InnerXml
                tipoPago = jtellerMessageRequest.Item("QN02-TIPO-PAGO").InnerXml
                total = jtellerMessageRequest.Item("TOTAL").InnerXml

                If total = 20 Then
                    jtellerMessageRequest.Item("ANUAL").InnerXml = " "
                    jtellerMessageRequest.Item("SEMESTRAL").InnerXml = " "
                    jtellerMessageRequest.Item("TRIMESTRAL").InnerXml = " "
                    jtellerMessageRequest.Item("MENSUAL").InnerXml = "X"
                ElseIf total = 60 Then
                    jtellerMessageRequest.Item("ANUAL").InnerXml = " "
                    jtellerMessageRequest.Item("SEMESTRAL").InnerXml = " "
                    jtellerMessageRequest.Item("TRIMESTRAL").InnerXml = "X"
                    jtellerMessageRequest.Item("MENSUAL").InnerXml = " "
                ElseIf total = 120 Then
                    jtellerMessageRequest.Item("ANUAL").InnerXml = " "
                    jtellerMessageRequest.Item("SEMESTRAL").InnerXml = "X"
                    jtellerMessageRequest.Item("TRIMESTRAL").InnerXml = " "
                    jtellerMessageRequest.Item("MENSUAL").InnerXml = " "
                ElseIf total = 235 Then
                    jtellerMessageRequest.Item("ANUAL").InnerXml = "X"
                    jtellerMessageRequest.Item("SEMESTRAL").InnerXml = " "
                    jtellerMessageRequest.Item("TRIMESTRAL").InnerXml = " "
                    jtellerMessageRequest.Item("MENSUAL").InnerXml = " "
                End If

                ' Reuses the form's plan, payment type, total and certificate number; SECUENCIA is
                ' left as it came.
                If pagoSeguroRemesa(jtellerMessageData.ChildNodes(1).Attributes("agencia").InnerText, planId, tipoPago, empCode, nocertificado, jtellerMessageData.ChildNodes(1).Attributes("cajero").InnerText, total, branch, returnCode, returnMessage, secuencia, "S") Then
                    addJTellerNodes(jtellerMessageData, "0", "", "S", "0")
                Else
                    addJTellerNodes(jtellerMessageData, "1", returnMessage, "N", "0")
                End If

            End If

            ' Serialised only when no exception occurred; otherwise outXml stays Nothing.
            outXml = jtellerMessageData.OuterXml()
        Catch ex As Exception
            ' The caller receives Nothing after this log entry.
            writeToBULog("Transaccion 933 EXCEPTION OUT: " & ex.Message)
        End Try

        Return outXml

    End Function

    ''' <summary>
    ''' Replaces ñ, Ñ and the lowercase accented vowels á, é, í, ó and ú with plain letters;
    ''' uppercase accented vowels are left as they are. Example: "Peña Gómez" becomes "Pena Gomez".
    ''' A Nothing input throws on the first Replace.
    ''' </summary>
    Private Shared Function strReplaceInvalidChars(ByVal strToReplace As String) As String
        Return strToReplace.Replace("ñ", "n").Replace("Ñ", "N").Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u")
    End Function

End Class
