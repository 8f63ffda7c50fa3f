' Serves teller requests for paying remittances and for keeping single-customer records.
' consultaRemesa loads the incoming XML, takes its second child node as the request, and routes it
' by the code attribute and the SECUENCIA and VALIDACION fields. Code 980 looks up a customer
' (ConsultaClienteUnico) or creates and updates one (IngresaClienteUnico) through stored
' procedures. Codes 958 and 979 look up a remittance (consultaSqlRm) or pay or reverse it
' (tranRm). Remittances of the external payment network are copied into the local tables before
' lookup, and their payment or reversal is sent to the network between the local stored procedure
' and its commit. The handlers write their outcome into the same XML document through
' addJTellerNodes and return its markup, while the customer-record helpers append their errors to
' a daily text log.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Configuration
Imports System.Web.Services
Imports System.Xml
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports com.eldavel.support.payclient


Public Class wsRm

    ' Tipos de moneda
    Private Enum rmMoneda
        ''' <summary>
        ''' Values 1 and 2 are what the MONEDA field and the DESTCURRID column carry. tranRm and
        ''' PagoExtornoRemesaEldavel compare CDbl(MONEDA) against them to choose VALORD or VALORQ,
        ''' and monedaDescription maps the same numbers to text.
        ''' </summary>
        Dolares = 1
        Quetzal = 2
    End Enum

    Private Enum tipoTranRm
        pago = 0
        reversion = 1
    End Enum


    ''' <summary>
    ''' Carries one customer record from ValidaClienteUnico, which fills it from the stored
    ''' procedure's output parameters or with blank placeholders when nothing matches, to
    ''' AgregaDatosNodo and consultaSqlRm. Profesion and Nit are set only on the no-match path.
    ''' </summary>
    Private Structure ClienteUnico

        Public Codigo As String
        Public Nombre As String
        Public Direccion As String
        Public Telefono As String
        Public Lugar_Emision As String
        Public Tipo_Docto As String '(0).DPI (1)CED
        Public No_Orden As String '(1-33)Codigo del departamento
        Public No_Docto As String
        Public DPI As String
        Public Pasaporte As String

        Public Fecha_Nacimiento As Date
        Public Nombre1 As String
        Public Nombre2 As String
        Public Apellido1 As String
        Public Apellido2 As String
        Public ApellidoC As String
        Public Nit As String
        Public Nacionalidad As String
        Public Profesion As String
        Public IdMunicipio As String
        Public Municipio As String
        Public ClienteLantano As Integer

    End Structure

    ''' <summary>
    ''' Appends one line to textfile and creates the file if it is absent. Only the write and the
    ''' close sit inside the Try, so an error while opening the file reaches the caller, while an
    ''' error while writing is dropped silently.
    ''' </summary>
    Private Shared Function log(ByVal textfile As String, ByVal message As String)

        Dim sw As StreamWriter
        sw = New StreamWriter(textfile, True)

        Try
            sw.WriteLine(message)
            sw.Close()
        Catch ex As Exception
        Finally
            sw = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the currency name for the MONEDA values used by rmMoneda. Any other number matches
    ''' no Case, so the function returns Nothing.
    ''' </summary>
    Private Shared Function monedaDescription(ByVal moneda As Integer) As String

        Select Case moneda
            Case 1
                Return "Dolares"
            Case 2
                Return "Quetzales"
        End Select

    End Function

    ''' <summary>
    ''' Pays (tipo pago) or reverses (tipo reversion) a remittance. It runs sp_update_rm_remitances
    ''' inside a transaction on the caller's open connection, then calls PagoExtornoRemesaEldavel,
    ''' and commits only when both succeed. A procedure return code of 0 means success; any other
    ''' code is rolled back and mapped to a teller message. It reads fields that consultaSqlRm
    ''' writes into its reply, such as IDEXTERNO, CEDULA and VALORQ or VALORD.
    ''' </summary>
    Private Shared Function tranRm(ByRef cn As SqlClient.SqlConnection, ByRef jXml As XmlDocument, ByRef xmlNode As XmlNode, ByVal tipo As tipoTranRm) As String

        Dim cmd As SqlClient.SqlCommand

        Try

            Dim strSql As String = ""
            Dim resultado As String
            Dim mensaje As String

            ' The customer number must end in the check digit that CalculaDigito produces, with K
            ' not allowed. A failure answers with status 1 before anything touches the database.
            If ValidaCuiDPI(Trim(xmlNode("CLIENTE-UNICO").InnerXml), False) = False Then
                addJTellerNodes(jXml, "1", "Numero de Cliente Unico invalido ", "N", "0")
                Return jXml.InnerXml
            End If

            'Esta condicion no existe. Se debe utilizar el numero de CUI asignado del sistema remesas
            'Se requiere hacer una validacion en el aplicativo para determinar si existe el documento personal de identificacion.

            addPar("@i_remitid", Trim(xmlNode("QN12-NUMERO-DE-REMESA").InnerXml), SqlDbType.Char, strSql)
            ' jXml.ChildNodes(1) is the same node that consultaRemesa passes in as xmlNode. Only
            ' the first four characters of the cajero attribute become @i_userid.
            addPar("@i_userid", Mid(jXml.ChildNodes(1).Attributes("cajero").InnerText, 1, 4), SqlDbType.SmallInt, strSql)
            addPar("@i_branchno", jXml.ChildNodes(1).Attributes("agencia").InnerText, SqlDbType.SmallInt, strSql)
            addPar("@i_boleta", Trim(xmlNode("RECIBO").InnerXml), SqlDbType.Char, strSql)
            addPar("@i_benefnombre", Trim(xmlNode("PAGADA-A").InnerText), SqlDbType.Char, strSql)
            addPar("@i_identificacion", Trim(xmlNode("CEDULA").InnerText), SqlDbType.Char, strSql)
            addPar("@i_municipalidad", Trim(xmlNode("MUNICIPALIDAD").InnerText), SqlDbType.Char, strSql)
            addPar("@i_sexo", Trim(xmlNode("SEXO").InnerXml), SqlDbType.SmallInt, strSql)
            addPar("@i_cliente_unico", Trim(xmlNode("CLIENTE-UNICO").InnerXml), SqlDbType.Char, strSql)
            addPar("@i_parentesco", Trim(xmlNode("PARENTESCO-RELACION-CLIENTE").InnerXml), SqlDbType.Char, strSql)
            ' FECHA arrives as DDMMYYYY, is left-padded with zeros to eight characters, and is
            ' rearranged to MM/DD/YYYY. For example, 1031980 is padded to 01031980 and becomes
            ' 03/01/1980.
            Dim fecha_nac As String = Mid(Trim(xmlNode("FECHA").InnerXml).PadLeft(8, "0"), 3, 2) & "/" & Mid(Trim(xmlNode("FECHA").InnerXml).PadLeft(8, "0"), 1, 2) & "/" & Mid(Trim(xmlNode("FECHA").InnerXml).PadLeft(8, "0"), 5, 4)
            ' addPar quotes SmallDateTime values, so the date reaches the procedure as a string
            ' literal.
            addPar("@i_fecha_nac", fecha_nac, SqlDbType.SmallDateTime, strSql)

            ' A MONEDA other than 1 or 2 adds no @i_valor parameter at all.
            If CDbl(Trim(xmlNode("MONEDA").InnerXml)) = rmMoneda.Quetzal Then
                addPar("@i_valor", Trim(xmlNode("VALORQ").InnerXml), SqlDbType.Money, strSql)
            ElseIf CDbl(Trim(xmlNode("MONEDA").InnerXml)) = rmMoneda.Dolares Then
                addPar("@i_valor", Trim(xmlNode("VALORD").InnerXml), SqlDbType.Money, strSql)
            End If

            If tipo = tipoTranRm.pago Then
                addPar("@t_corr", "N", SqlDbType.Char, strSql)
            ElseIf tipo = tipoTranRm.reversion Then
                addPar("@t_corr", "S", SqlDbType.Char, strSql)
            End If

            addPar("@i_moneda", Trim(xmlNode("MONEDA").InnerXml), SqlDbType.SmallInt, strSql)

            ' addPar writes the parameters inline as text. The batch captures the procedure's
            ' RETURN value in @ret and selects it, so ExecuteScalar yields that code, such as 0 or
            ' 208051, and it is then compared as a string.
            cmd = New SqlClient.SqlCommand("declare @ret int exec @ret = sp_update_rm_remitances " & strSql & " select @ret", cn)
            ' The transaction is opened on the caller's connection, and each branch below ends it
            ' with Commit or Rollback.
            cmd.Transaction = cn.BeginTransaction()
            resultado = CType(cmd.ExecuteScalar(), String)

            If resultado = "0" Then
                ' The network payout or reversal runs once the local update succeeds. The local
                ' update is committed only when it returns True; a False return rolls it back and
                ' ends here with its error already in jXml.
                If ((PagoExtornoRemesaEldavel(jXml, xmlNode, tipo)) = False) Then
                    cmd.Transaction.Rollback()
                    Return jXml.InnerXml
                End If
                cmd.Transaction.Commit()

                'Verificamos el parametro de la promocion
                If CType(ConfigurationSettings.AppSettings("PromocionRemesas"), Boolean) Then
                    ' When the PromocionRemesas setting is true, the raffle range stored in
                    ' RM_SORTEO for an active row of this remittance goes into SORTEO. Equal
                    ' NO_INICIAL and NO_FINAL print one number, different values print a range,
                    ' and no row leaves a single space.
                    Dim cmd1 As SqlClient.SqlCommand
                    cmd1 = New SqlClient.SqlCommand("SELECT NO_INICIAL,NO_FINAL FROM RM_SORTEO WHERE ESTADO = 'A' AND REMESA = @remesa", cn)
                    cmd1.Parameters.Add("@remesa", SqlDbType.VarChar).Value = Trim(xmlNode("QN12-NUMERO-DE-REMESA").InnerXml)
                    Dim reader As SqlClient.SqlDataReader
                    reader = cmd1.ExecuteReader
                    If reader.HasRows = True Then
                        reader.Read()
                        If Trim(reader(0)) = Trim(reader(1)) Then
                            xmlNode("SORTEO").InnerXml = "Numero de sorteo: " + Trim(reader(0))
                        Else
                            xmlNode("SORTEO").InnerXml = "Numeros de sorteo: del " + Trim(reader(0)) + " al " + Trim(reader(1))
                        End If
                    Else
                        xmlNode("SORTEO").InnerXml = " "
                    End If
                    cmd1.Dispose()
                    cmd1 = Nothing
                End If

                ' Copying IDEXTERNO into SECUENCIA gives the node a non-zero SECUENCIA.
                ' consultaRemesa routes a request with a non-zero SECUENCIA and VALIDACION S to a
                ' reversal.
                xmlNode("SECUENCIA").InnerXml = Trim(xmlNode("IDEXTERNO").InnerXml)
                ' Status 0 with flag S marks success, following the pattern of the other handlers,
                ' whose errors use 1 and N.
                addJTellerNodes(jXml, "0", "", "S", "0")
            Else
                cmd.Transaction.Rollback()
                ' Codes 208051 to 208062 are the procedure's known rejections, and each maps to a
                ' fixed teller message.
                Select Case resultado
                    Case "208051"
                        mensaje = "ESTADO DE LA REMESA INCORRECTO"
                    Case "208052"
                        mensaje = "RECIBO Y/O REMESA INCORRECTO"
                    Case "208053"
                        mensaje = "VALOR INGRESADO INCORRECTO"
                    Case "208054"
                        mensaje = "CAUSA INGRESADA INCORRECTA"
                    Case "208055"
                        mensaje = "ERROR EN ACTUALIZACION DE REMESA"
                    Case "208056"
                        mensaje = "ERROR EN ACTUALIZACION DE EXTORNO"
                    Case "208057"
                        mensaje = "ERROR ACTUALIZACION LOG DE PAGO"
                    Case "208058"
                        mensaje = "FECHA DIFERENTE A LA IMPRESA"
                    Case "208059"
                        mensaje = "AGENCIA DIFERENTE DE LA ORIGEN"
                    Case "208060"
                        mensaje = "MONEDA DE PAGO INCORRECTA"
                    Case "208061"
                        mensaje = "NO SE PUEDE EXTORNAR ESTA REMESA"
                    Case "208062"
                        mensaje = "EXTORNAR PRIMERO SEGURO DE VIDA Y EMIGRANTE"
                End Select

                addJTellerNodes(jXml, "1", mensaje, "N", "0")
            End If


            Return jXml.InnerXml

        Catch Ex As Exception
            ' The stack trace is placed before the message in the new exception. consultaRemesa
            ' reports only Ex.Message, so the teller reply includes the trace.
            Throw New Exception(Ex.StackTrace & ControlChars.NewLine & " " & Ex.Message)
        Finally
            ' Disposing the command does not end the transaction. If an exception skipped both
            ' Commit and Rollback, the transaction stays open until consultaRemesa closes the
            ' connection, which rolls it back.
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try


    End Function

    Private Shared Function ValidaClienteUnico(ByVal ClienteUnico As String, ByVal FechaNacimiento As String, _
                                ByVal TipoDocto As String, ByVal NumeroDocto As String, ByRef ClienteU As ClienteUnico, _
                                ByVal No_Orden As String, ByVal DPI As String, ByVal Pasaporte As String) As String

        Dim Valida_CU As SqlClient.SqlCommand
        Dim Resultado As Integer

        Try

            Dim cn As New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("sqlServerRemesas"))
            Valida_CU = New SqlClient.SqlCommand("Remesas_ext..sp_valida_cliente_unico", cn)

            With Valida_CU

                cn.Open()

                .CommandType = CommandType.StoredProcedure
                .Parameters.Clear()

                ' The values "*", "0", "" and " " all mean there is no customer number, so
                ' @i_cliente_unico is left out and only the birth date and document fields are
                ' sent.
                If ClienteUnico <> "*" And ClienteUnico <> "0" And ClienteUnico <> "" And ClienteUnico <> " " Then
                    .Parameters.Add("@i_cliente_unico", SqlDbType.VarChar, 12).Value = ClienteUnico
                End If

                ' The birth date is passed as the MM/DD/YYYY text that callers build, not as a
                ' date type.
                .Parameters.Add("@i_fecha_nacimiento", SqlDbType.VarChar).Value = FechaNacimiento
                .Parameters.Add("@i_tipo_docto", SqlDbType.Char, 3).Value = TipoDocto
                .Parameters.Add("@i_numero_orden", SqlDbType.Char, 3).Value = No_Orden
                .Parameters.Add("@i_numero_docto", SqlDbType.Char, 8).Value = NumeroDocto
                .Parameters.Add("@i_dpi", SqlDbType.VarChar, 15).Value = DPI
                .Parameters.Add("@i_pasaporte", SqlDbType.VarChar, 20).Value = Pasaporte
                .Parameters.Add("@o_dpi", SqlDbType.Char, 15).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_pasaporte", SqlDbType.Char, 20).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_resultado", SqlDbType.Int).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_nombre_cliente", SqlDbType.VarChar, 50).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_direccion", SqlDbType.VarChar, 50).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_telefonos", SqlDbType.VarChar, 20).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_cliente_unico", SqlDbType.Char, 12).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_lugar_emision", SqlDbType.VarChar, 50).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_nombre1", SqlDbType.VarChar, 50).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_nombre2", SqlDbType.VarChar, 50).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_apellido1", SqlDbType.VarChar, 50).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_apellido2", SqlDbType.VarChar, 50).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_apellidoc", SqlDbType.VarChar, 50).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_municipio", SqlDbType.VarChar, 4).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_nacionalidad", SqlDbType.VarChar, 50).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_cliente_lantano", SqlDbType.Int).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_numero_docto", SqlDbType.Char, 20).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_tipo_docto", SqlDbType.Char, 3).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_numero_orden", SqlDbType.Char, 3).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_fecha_nacimiento", SqlDbType.SmallDateTime).Direction = Data.ParameterDirection.Output
                .ExecuteNonQuery()

                ' Callers compare the returned text with "1", and ConsultaClienteUnico also
                ' compares it with "-1000".
                Resultado = CType(.Parameters("@o_resultado").Value, Integer)

                If Resultado = 1 Then
                    ' On a match, only Codigo, Nombre and Direccion are trimmed here.
                    ' AgregaDatosNodo trims most of the other fields when it copies them.
                    ClienteU.Codigo = Trim(.Parameters("@o_cliente_unico").Value)
                    ClienteU.Nombre = Trim(.Parameters("@o_nombre_cliente").Value)
                    ClienteU.Direccion = Trim(.Parameters("@o_direccion").Value)
                    ClienteU.Telefono = .Parameters("@o_telefonos").Value
                    ClienteU.Lugar_Emision = .Parameters("@o_lugar_emision").Value
                    ClienteU.Nombre1 = .Parameters("@o_nombre1").Value
                    ClienteU.Nombre2 = .Parameters("@o_nombre2").Value
                    ClienteU.Apellido1 = .Parameters("@o_apellido1").Value
                    ClienteU.Apellido2 = .Parameters("@o_apellido2").Value
                    ClienteU.ApellidoC = .Parameters("@o_apellidoc").Value
                    ClienteU.IdMunicipio = .Parameters("@o_municipio").Value
                    ClienteU.Nacionalidad = .Parameters("@o_nacionalidad").Value
                    ClienteU.ClienteLantano = .Parameters("@o_cliente_lantano").Value
                    ClienteU.Tipo_Docto = .Parameters("@o_numero_orden").Value
                    ClienteU.No_Docto = .Parameters("@o_numero_docto").Value
                    ClienteU.Pasaporte = .Parameters("@o_pasaporte").Value
                    ClienteU.DPI = .Parameters("@o_dpi").Value
                    ClienteU.Tipo_Docto = .Parameters("@o_tipo_docto").Value
                    ClienteU.No_Orden = .Parameters("@o_numero_orden").Value
                    ClienteU.Fecha_Nacimiento = .Parameters("@o_fecha_nacimiento").Value
                Else
                    ' With no match, every field the readers use gets "0", a single space or
                    ' today's date, so their later Trim calls and date formatting have a value to
                    ' work on.
                    ClienteU.Codigo = "0"
                    ClienteU.Nombre = " "
                    ClienteU.Direccion = " "
                    ClienteU.Telefono = "0"
                    ClienteU.Lugar_Emision = " "
                    ClienteU.No_Orden = " "
                    ClienteU.No_Docto = "0"
                    ClienteU.Tipo_Docto = " "
                    ClienteU.Fecha_Nacimiento = Today()
                    ClienteU.Nombre1 = " "
                    ClienteU.Nombre2 = " "
                    ClienteU.Apellido1 = " "
                    ClienteU.Apellido2 = " "
                    ClienteU.ApellidoC = " "
                    ClienteU.IdMunicipio = " "
                    ClienteU.Profesion = " "
                    ClienteU.Nacionalidad = " "
                    ClienteU.ClienteLantano = 0
                    ClienteU.Nit = " "
                    ClienteU.DPI = "0"
                    ClienteU.Pasaporte = " "
               End If

                Return CType(Resultado, String)

            End With

        Catch Ex As Exception

            ' The daily log path is the logRM setting followed by the year, the two-digit month,
            ' the two-digit day and .txt, joined with no separators. The other handlers build
            ' their log path the same way.
            Dim strMessage(4) As String
            strMessage(0) = ConfigurationSettings.AppSettings.Get("logRM")
            strMessage(1) = Date.Now.Year.ToString()
            strMessage(2) = Date.Now.Month.ToString.PadLeft(2, "0")
            strMessage(3) = Date.Now.Day.ToString.PadLeft(2, "0")
            strMessage(4) = ".txt"

            log(String.Concat(strMessage), Date.Now & "- [ERROR VALIDACLIENTE] - CLIENTEUNICO: " + ClienteUnico & " - FECHANAC: " + FechaNacimiento & " - NOORDEN: " & No_Orden & " - NODOCTO: " + NumeroDocto & " - DPI: " + DPI & "- PASAPORTE: " + Pasaporte & " - MENSAJE:" & Ex.Message & "|" & Ex.StackTrace)

            ' The Integer -1000 converts to the string "-1000". ConsultaClienteUnico checks for
            ' that string, while consultaSqlRm only tests whether the result is 1.
            Return -1000

        Finally
            ' Valida_CU.Connection is the cn opened above, so this close runs on both the normal
            ' return and the error path.
            If CType(Valida_CU.Connection, SqlClient.SqlConnection).State = ConnectionState.Open Then
                CType(Valida_CU.Connection, SqlClient.SqlConnection).Close()
            End If

            Valida_CU = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns "ID_DEPARTAMENTO|NOMBRE" for a municipality code, Nothing when no row matches, and
    ''' "A00|Error" after logging a failed query. IngresaClienteUnico splits the result on "|" and
    ''' replaces Nothing with "O00|Otros".
    ''' </summary>
    Private Shared Function ObtieneNombreMunicipio(ByVal Municipio As String) As String
        Dim cn As SqlClient.SqlConnection
        Dim Obtiene_Departamento As SqlClient.SqlCommand
        Dim resultado As String = ""
        Dim strSql As String = ""

        strSql = "SELECT ID_DEPARTAMENTO + '|' + NOMBRE AS DATO FROM RM_MUNICIPIOS WHERE ID_MUNICIPIO = @municipio"
        Try
            cn = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("sqlServerRemesas"))
            With cn
                Obtiene_Departamento = New SqlClient.SqlCommand(strSql, cn)
                ' Concatenating with "" turns a Nothing municipality into an empty string, so the
                ' parameter value is never null.
                Obtiene_Departamento.Parameters.Add("@municipio", SqlDbType.VarChar).Value = Municipio & ""
                cn.Open()
                With Obtiene_Departamento
                    resultado = CType(Obtiene_Departamento.ExecuteScalar(), String)
                End With
            End With

        Catch Ex As Exception
            Dim strMessage(4) As String
            strMessage(0) = ConfigurationSettings.AppSettings.Get("logRM")
            strMessage(1) = Date.Now.Year.ToString()
            strMessage(2) = Date.Now.Month.ToString.PadLeft(2, "0")
            strMessage(3) = Date.Now.Day.ToString.PadLeft(2, "0")
            strMessage(4) = ".txt"

            log(String.Concat(strMessage), Date.Now & "- [ERROR MUNICIPIO] - MUNICIPIO: " + Municipio & " - ERROR:" & Ex.Message & "|" & Ex.StackTrace)
            Return "A00|Error"
        Finally
            If CType(cn, SqlClient.SqlConnection).State = ConnectionState.Open Then
                CType(cn, SqlClient.SqlConnection).Close()
            End If
            cn = Nothing
            Obtiene_Departamento = Nothing
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Returns whole years from Fecha_Nacimiento to now. DateDiff counts calendar-year boundaries,
    ''' then one year is subtracted if this year's birthday is still ahead. For example, a birthday
    ''' later in the year than today makes the boundary count one too high, and the subtraction
    ''' corrects it. Nothing returns 0.
    ''' </summary>
    Public Function Calcular_Edad(ByVal Fecha_Nacimiento) As Integer

        If Fecha_Nacimiento Is Nothing Then

            Return 0

        Else

            Dim edad = DateDiff("yyyy", Fecha_Nacimiento, Now)


            ' DateSerial rolls a day past the end of a month forward, so a 29 February birthday is
            ' compared as 1 March in non-leap years.
            If DateTime.Now < DateSerial(Year(Now), Month(Fecha_Nacimiento), Day(Fecha_Nacimiento)) Then

                edad = edad - 1

            End If

            Return CType(edad, Int32)

        End If

    End Function

    ''' <summary>
    ''' Copies a found customer into the reply node. The birth date goes back as DDMMYYYY, the same
    ''' layout requests use. DPI and PAS types get the "A*" prefix that the readers of
    ''' TIPO-DE-DOCUMENTO-O-NUMERO-DE-REGISTRO strip, and a cedula puts its order number in that
    ''' field instead.
    ''' </summary>
    Private Shared Sub AgregaDatosNodo(ByRef XMLNode As XmlNode, ByVal Cliente_U As ClienteUnico)
        '///Agregar datos al nodo XML que se enviara al front
        XMLNode("CLIENTE-UNICO").InnerXml = Cliente_U.Codigo.Trim
        XMLNode("PRIMER-NOMBRE").InnerXml = Cliente_U.Nombre1.Trim
        XMLNode("SEGUNDO-NOMBRE").InnerXml = Cliente_U.Nombre2.Trim
        XMLNode("PRIMER-APELLIDO").InnerXml = Cliente_U.Apellido1.Trim
        XMLNode("SEGUNDO-APELLIDO").InnerXml = Cliente_U.Apellido2.Trim
        XMLNode("APELLIDO-DE-CASADA").InnerXml = Cliente_U.ApellidoC.Trim
        ' Day 5 and month 3, for example, give the leading characters 0503, followed by the
        ' four-digit year.
        XMLNode("FECHA-DE-NACIMIENTO").InnerXml = CType(Cliente_U.Fecha_Nacimiento.Day, String).PadLeft(2, "0") & CType(Cliente_U.Fecha_Nacimiento.Month, String).PadLeft(2, "0") & CType(Cliente_U.Fecha_Nacimiento.Year, String).PadLeft(4, "0")
        XMLNode("NACIONALIDAD").InnerXml = Cliente_U.Nacionalidad.Trim
        If Cliente_U.Tipo_Docto.Trim = "DPI" Or Cliente_U.Tipo_Docto = "PAS" Then
            XMLNode("TIPO-DE-DOCUMENTO-O-NUMERO-DE-REGISTRO").InnerXml = "A*" & Cliente_U.Tipo_Docto.Trim
        Else
            XMLNode("TIPO-DE-DOCUMENTO-O-NUMERO-DE-REGISTRO").InnerXml = Cliente_U.No_Orden.Trim
        End If
        XMLNode("NUMERO-DE-DOCUMENTO").InnerXml = Cliente_U.No_Docto.Trim
        XMLNode("DIRECCION").InnerXml = Cliente_U.Direccion.Trim
        XMLNode("QN08-NO.-DE-TELEFONO").InnerXml = Cliente_U.Telefono.Trim
        XMLNode("MUNICIPIOS").InnerXml = Cliente_U.IdMunicipio
        XMLNode("PASAPORTE").InnerXml = Cliente_U.Pasaporte.Trim
        XMLNode("DOCUMENTO-PERSONAL-DE-IDENTIFICACION").InnerXml = Cliente_U.DPI.Trim
        ' VerificaVacios runs last so that blank values become single spaces in the reply.
        VerificaVacios(XMLNode)
    End Sub

    ''' <summary>
    ''' Handles a code 980 request with an empty VALIDACION: it finds an existing customer and loads
    ''' the data into the node, or tells the teller that a new customer will be created. With no
    ''' customer number, it checks that the birth date and the chosen document are present, then
    ''' probes ValidaClienteUnico by cedula, DPI and passport in that order, stopping at the first
    ''' match or error. With a customer number, it validates only that number against the request
    ''' data. Exceptions are logged and rethrown.
    ''' </summary>
    Private Shared Function ConsultaClienteUnico(ByRef jXml As XmlDocument, ByRef xmlNode As XmlNode) As String

        Dim CU As ClienteUnico
        Dim ClienteUnico, FechaNacimiento, TipoDocto, NumeroDocto As String
        Dim oFechaNacimiento, NumeroOrden As String
        Dim DPI, Pasaporte As String
        Dim Resultado As String
        Try

            ClienteUnico = xmlNode("CLIENTE-UNICO").InnerXml.Trim
            TipoDocto = xmlNode("TIPO-DE-DOCUMENTO-O-NUMERO-DE-REGISTRO").InnerXml.Trim
            TipoDocto = TipoDocto.Replace("A*", "")

            ' After "A*" is stripped, any value other than DPI or PAS is a cedula order number. It
            ' is kept in NumeroOrden before TipoDocto becomes CED.
            NumeroOrden = TipoDocto
            If TipoDocto <> "PAS" And TipoDocto <> "DPI" Then
                TipoDocto = "CED"
            End If

            ' Spaces inside the document number are removed, not only those at the ends.
            NumeroDocto = xmlNode("NUMERO-DE-DOCUMENTO").InnerXml.Trim.Replace(" ", "")
            ' A lone "0" is widened to eight zeros, so the rearrangement below gives 00/00/0000,
            ' which is then replaced by the value 01/01/1900.
            If Trim(xmlNode("FECHA-DE-NACIMIENTO").InnerXml) = "0" Then
                xmlNode("FECHA-DE-NACIMIENTO").InnerXml = "00000000"
            End If

            FechaNacimiento = Mid(Trim(xmlNode("FECHA-DE-NACIMIENTO").InnerXml).PadLeft(8, "0"), 3, 2) & "/" & Mid(Trim(xmlNode("FECHA-DE-NACIMIENTO").InnerXml).PadLeft(8, "0"), 1, 2) & "/" & Mid(Trim(xmlNode("FECHA-DE-NACIMIENTO").InnerXml).PadLeft(8, "0"), 5, 4)

            If FechaNacimiento = "00/00/0000" Then
                FechaNacimiento = "01/01/1900"
            End If

            oFechaNacimiento = Mid(Trim(xmlNode("FECHA-DE-NACIMIENTO").InnerXml).PadLeft(8, "0"), 5, 4) & "-" & Mid(Trim(xmlNode("FECHA-DE-NACIMIENTO").InnerXml).PadLeft(8, "0"), 3, 2) & "-" & Mid(Trim(xmlNode("FECHA-DE-NACIMIENTO").InnerXml).PadLeft(8, "0"), 1, 2)

            If oFechaNacimiento = "0000-00-00" Then
                oFechaNacimiento = "1900-01-01"
            End If

            ' A DPI of "0" and an empty passport are how the request marks these documents as
            ' absent, and the checks below depend on that.
            DPI = xmlNode("DOCUMENTO-PERSONAL-DE-IDENTIFICACION").InnerXml.Trim
            Pasaporte = xmlNode("PASAPORTE").InnerXml.Trim
            Resultado = ""

            ' The empty-like values "0", " ", "*" and "" take the search path, the same set that
            ' ValidaClienteUnico and IngresaClienteUnico recognize.
            If ClienteUnico = "0" Or ClienteUnico = " " Or ClienteUnico = "*" Or ClienteUnico = "" Then
                'Validacion de cliente unico con Tipo de Documento

                If FechaNacimiento = "01/01/1900" Then
                    ' 01/01/1900 means the birth date was missing or all zeros, so no search runs
                    ' without a real birth date.
                    VerificaVacios(xmlNode)
                    addJTellerNodes(jXml, "1", "Favor de Ingresar FECHA VALIDA", "N", "0")
                    Return jXml.InnerXml
                End If

                If TipoDocto = "DPI" And DPI = "0" Then
                    VerificaVacios(xmlNode)
                    addJTellerNodes(jXml, "1", "Favor de Ingresar DPI", "N", "0")
                    Return jXml.InnerXml
                End If

                If TipoDocto = "PAS" And Pasaporte = "" Then
                    VerificaVacios(xmlNode)
                    addJTellerNodes(jXml, "1", "Favor de Ingresar PASAPORTE", "N", "0")
                    Return jXml.InnerXml
                End If

                If TipoDocto = "CED" Then
                    If NumeroDocto.Trim = "" OrElse NumeroDocto.Trim = "0" Then
                        VerificaVacios(xmlNode)
                        addJTellerNodes(jXml, "1", "Favor de Ingresar CEDULA", "N", "0")
                        Return jXml.InnerXml
                    End If
                End If

                'Validacion de cliente unico con Cedula
                If TipoDocto = "CED" Then
                    'Validar el cliente unico
                    Resultado = ValidaClienteUnico("*", FechaNacimiento, "CED", NumeroDocto, CU, NumeroOrden, DPI, Pasaporte)
                    ' Result "1" returns at once with the found data and "-1000" returns an error.
                    ' Any other value falls through to the DPI probe below.
                    Select Case Resultado
                        Case "1"
                            AgregaDatosNodo(xmlNode, CU)
                            ' A match counts as success (status 0), and its note tells the teller
                            ' that the existing record will be modified.
                            addJTellerNodes(jXml, "0", "", "S", "Existe un cliente unico con el numero de cedula ingresado." & ControlChars.NewLine & " Se modificaran los datos del Cliente Unico: " & CU.Codigo & ", a nombre de:" & CU.Nombre1.Trim & " " & CU.Apellido1.Trim)
                            Return jXml.OuterXml
                        Case "-1000"
                            VerificaVacios(xmlNode)
                            addJTellerNodes(jXml, "1", "Error al Validar Cliente Unico. Verifique los datos de ingresados.", "N", "0")
                            Return jXml.InnerXml
                    End Select
                End If

                'Validacion de cliente unico con DPI
                If DPI.Trim <> "0" Then
                    'Validar de cliente unico
                    Resultado = ValidaClienteUnico("*", FechaNacimiento, "DPI", NumeroDocto, CU, NumeroOrden, DPI, Pasaporte)
                    ' This probe runs whenever a DPI was entered, whatever TipoDocto is. A result
                    ' without a match falls through to the passport probe.
                    Select Case Resultado
                        Case "1"
                            AgregaDatosNodo(xmlNode, CU)
                            addJTellerNodes(jXml, "0", "", "S", "Existe un cliente unico con el numero de DPI ingresado." & ControlChars.NewLine & " Se modificaran los datos del Cliente Unico: " & CU.Codigo & ", a nombre de:" & CU.Nombre1.Trim & " " & CU.Apellido1.Trim)
                            Return jXml.OuterXml
                        Case "-1000"
                            VerificaVacios(xmlNode)
                            addJTellerNodes(jXml, "1", "Error al Validar Cliente Unico. Verifique los datos de ingresados.", "N", "0")
                            Return jXml.InnerXml
                    End Select
                End If

                'Validacion de cliente unico con Pasaporte
                If Pasaporte.Trim <> "" Then
                    'Validar de cliente unico
                    Resultado = ValidaClienteUnico("*", FechaNacimiento, "PAS", NumeroDocto, CU, NumeroOrden, DPI, Pasaporte)
                    Select Case Resultado
                        Case "1"
                            AgregaDatosNodo(xmlNode, CU)
                            addJTellerNodes(jXml, "0", "", "S", "Existe un cliente unico con el codigo de pasaporte ingresado." & ControlChars.NewLine & " Se modificaran los datos del Cliente Unico: " & CU.Codigo & ", a nombre de: " & CU.Nombre1.Trim & " " & CU.Apellido1.Trim)
                            Return jXml.OuterXml
                        Case "-1000"
                            VerificaVacios(xmlNode)
                            addJTellerNodes(jXml, "1", "Error al Validar Cliente Unico. Verifique los datos de ingresados.", "N", "0")
                            Return jXml.InnerXml
                    End Select
                End If

                ' No probe matched, so the node keeps the request data and the teller is told that
                ' a new customer will be created. A later code 980 request with VALIDACION S sends
                ' that data to IngresaClienteUnico.
                VerificaVacios(xmlNode)
                addJTellerNodes(jXml, "0", "", "S", "Se procedera a ingresar un nuevo Cliente Unico")
                Return jXml.OuterXml

            Else

                'Validar el cliente unico
                Resultado = ValidaClienteUnico(ClienteUnico, FechaNacimiento, TipoDocto, NumeroDocto, CU, NumeroOrden, DPI, Pasaporte)

                ' Unlike the search path, any result other than 1 or -1000 is reported as a
                ' customer that does not exist.
                Select Case Resultado
                    Case "1"
                        AgregaDatosNodo(xmlNode, CU)
                        addJTellerNodes(jXml, "0", "", "S", "Existe el cliente unico ingresado." & ControlChars.NewLine & " Se modificaran los datos del Cliente Unico: " & ClienteUnico & ", a nombre de:" & CU.Nombre1.Trim & " " & CU.Apellido1.Trim)
                        Return jXml.OuterXml
                    Case "-1000"
                        VerificaVacios(xmlNode)
                        addJTellerNodes(jXml, "1", "Error al Validar Cliente Unico. Verifique los datos de ingresados.", "N", "0")
                        Return jXml.InnerXml
                    Case Else
                        VerificaVacios(xmlNode)
                        addJTellerNodes(jXml, "1", "Cliente Unico " & ClienteUnico & " no existe", "N", "0")
                        Return jXml.InnerXml
                End Select
            End If

        Catch Ex As Exception
            Dim strMessage(4) As String
            strMessage(0) = ConfigurationSettings.AppSettings.Get("logRM")
            strMessage(1) = Date.Now.Year.ToString()
            strMessage(2) = Date.Now.Month.ToString.PadLeft(2, "0")
            strMessage(3) = Date.Now.Day.ToString.PadLeft(2, "0")
            strMessage(4) = ".txt"

            log(String.Concat(strMessage), Date.Now & "- [ERROR CONSULTA CU] - CLIENTEUNICO: " + ClienteUnico & " - ERROR:" & Ex.Message & "|" & Ex.StackTrace)

            ' The exception is rethrown with the trace before the message, and consultaRemesa
            ' turns it into a status 1 reply.
            Throw New Exception(Ex.StackTrace & ControlChars.NewLine & " " & Ex.Message)

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Covers only these fourteen named fields, and the node must contain each one. Indexing a
    ''' missing element yields Nothing, and reading InnerXml on it then throws. DPI and PASAPORTE
    ''' are also treated as empty when they hold only whitespace.
    ''' </summary>
    Private Shared Sub VerificaVacios(ByRef xmlNode As XmlNode)
        '//Cualquier campo vacio de jtellaer se debe inicializar con un espacio en blanco
        If xmlNode("PRIMER-NOMBRE").InnerXml = "" Then xmlNode("PRIMER-NOMBRE").InnerXml = " "
        If xmlNode("SEGUNDO-NOMBRE").InnerXml = "" Then xmlNode("SEGUNDO-NOMBRE").InnerXml = " "
        If xmlNode("PRIMER-APELLIDO").InnerXml = "" Then xmlNode("PRIMER-APELLIDO").InnerXml = " "
        If xmlNode("SEGUNDO-APELLIDO").InnerXml = "" Then xmlNode("SEGUNDO-APELLIDO").InnerXml = " "
        If xmlNode("APELLIDO-DE-CASADA").InnerXml = "" Then xmlNode("APELLIDO-DE-CASADA").InnerXml = " "
        If xmlNode("FECHA-DE-NACIMIENTO").InnerXml = "" Then xmlNode("FECHA-DE-NACIMIENTO").InnerXml = " "
        If xmlNode("NACIONALIDAD").InnerXml = "" Then xmlNode("NACIONALIDAD").InnerXml = " "
        If xmlNode("TIPO-DE-DOCUMENTO-O-NUMERO-DE-REGISTRO").InnerXml = "" Then xmlNode("TIPO-DE-DOCUMENTO-O-NUMERO-DE-REGISTRO").InnerXml = " "
        If xmlNode("NUMERO-DE-DOCUMENTO").InnerXml = "" Then xmlNode("NUMERO-DE-DOCUMENTO").InnerXml = " "
        If xmlNode("DIRECCION").InnerXml = "" Then xmlNode("DIRECCION").InnerXml = " "
        If xmlNode("QN08-NO.-DE-TELEFONO").InnerXml = "" Then xmlNode("QN08-NO.-DE-TELEFONO").InnerXml = " "
        If xmlNode("MUNICIPIOS").InnerXml = "" Then xmlNode("MUNICIPIOS").InnerXml = " "
        If xmlNode("DOCUMENTO-PERSONAL-DE-IDENTIFICACION").InnerXml.Trim = "" Then xmlNode("DOCUMENTO-PERSONAL-DE-IDENTIFICACION").InnerXml = " "
        If xmlNode("PASAPORTE").InnerXml.Trim = "" Then xmlNode("PASAPORTE").InnerXml = " "
    End Sub

    ''' <summary>
    ''' Returns True when the code matches an ISO_3166_A value in TAR_CAT_PAIS. A query error is
    ''' logged and returned as False, so the caller rejects the passport.
    ''' </summary>
    Private Shared Function ValidaPaisPasaporte(ByVal Codigo As String) As Boolean
        Dim cn As SqlClient.SqlConnection
        Dim Valida_Pais As SqlClient.SqlCommand
        Dim strSql As String = "SELECT 1 as EXISTE FROM db_tarjetas..TAR_CAT_PAIS WHERE ISO_3166_A = @codigo"
        Dim Reader As SqlClient.SqlDataReader
        Try
            cn = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("sqlServerRemesas"))
            Valida_Pais = New SqlClient.SqlCommand(strSql, cn)
            Valida_Pais.Parameters.Add("@codigo", SqlDbType.VarChar).Value = Codigo.Trim

            cn.Open()
            With Valida_Pais
                Reader = .ExecuteReader

                If Reader.HasRows Then
                    Return True
                End If

                Return False

            End With

        Catch Ex As Exception
            Dim strMessage(4) As String
            strMessage(0) = ConfigurationSettings.AppSettings.Get("logRM")
            strMessage(1) = Date.Now.Year.ToString()
            strMessage(2) = Date.Now.Month.ToString.PadLeft(2, "0")
            strMessage(3) = Date.Now.Day.ToString.PadLeft(2, "0")
            strMessage(4) = ".txt"

            log(String.Concat(strMessage), Date.Now & "- [ERROR VALIDAPAISPASAPORTE] - CODIGO: " + Codigo & " - ERROR:" & Ex.Message & "|" & Ex.StackTrace)
            Return False
        Finally
            If CType(cn, SqlClient.SqlConnection).State = ConnectionState.Open Then
                CType(cn, SqlClient.SqlConnection).Close()
            End If
            cn = Nothing
            Valida_Pais = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Handles a code 980 request with VALIDACION S. It validates the customer data in the node
    ''' and, through sp_cliente_unico, inserts a new customer (mode I) or updates the one named in
    ''' CLIENTE-UNICO (mode A). The checks run in order: a document is present, the cedula number, a
    ''' birth date at least 6574 days back, DPI or cedula consistent with the municipality, DPI
    ''' length and check digit, then the passport country. The first failure returns status 1; on
    ''' success the node carries the customer number.
    ''' </summary>
    Private Shared Function IngresaClienteUnico(ByRef jXml As XmlDocument, ByRef xmlNode As XmlNode) As String

        Dim cn As SqlClient.SqlConnection
        Dim Agrega_CU As SqlClient.SqlCommand

        Dim modoIngreso As Char
        Dim Cliente_unico, Primer_nombre, Segundo_nombre, Primer_apellido, Segundo_apellido, Apellido_casada As String
        Dim sFechaNacimiento, oFechaNacimiento As String
        Dim Nacionalidad, Tipo_docto, DPI, Num_orden, Num_docto, Direccion, Telefonos, Usuario As String
        Dim Agencia, Municipio As String
        Dim strMunicipio As String
        Dim Dpto_Muni As String
        Dim Departamento As String
        Dim strRetorno As String
        Dim result As Integer
        Dim valida As Boolean = True
        Dim pais As String

        Try

            Cliente_unico = "0"
            Primer_nombre = xmlNode("PRIMER-NOMBRE").InnerXml.Trim
            Segundo_nombre = xmlNode("SEGUNDO-NOMBRE").InnerXml.Trim
            Primer_apellido = xmlNode("PRIMER-APELLIDO").InnerXml.Trim
            Segundo_apellido = xmlNode("SEGUNDO-APELLIDO").InnerXml.Trim
            Apellido_casada = xmlNode("APELLIDO-DE-CASADA").InnerXml.Trim

            sFechaNacimiento = Mid(Trim(xmlNode("FECHA-DE-NACIMIENTO").InnerXml).PadLeft(8, "0"), 3, 2) & "/" & Mid(Trim(xmlNode("FECHA-DE-NACIMIENTO").InnerXml).PadLeft(8, "0"), 1, 2) & "/" & Mid(Trim(xmlNode("FECHA-DE-NACIMIENTO").InnerXml).PadLeft(8, "0"), 5, 4)

            oFechaNacimiento = Mid(Trim(xmlNode("FECHA-DE-NACIMIENTO").InnerXml).PadLeft(8, "0"), 5, 4) & "-" & Mid(Trim(xmlNode("FECHA-DE-NACIMIENTO").InnerXml).PadLeft(8, "0"), 3, 2) & "-" & Mid(Trim(xmlNode("FECHA-DE-NACIMIENTO").InnerXml).PadLeft(8, "0"), 1, 2)

            Nacionalidad = xmlNode("NACIONALIDAD").InnerXml.Trim

            Tipo_docto = xmlNode("TIPO-DE-DOCUMENTO-O-NUMERO-DE-REGISTRO").InnerXml.Trim
            ' This is the same "A*" stripping as in ConsultaClienteUnico. The remaining value is
            ' DPI, PAS or a cedula order number.
            Tipo_docto = Tipo_docto.Replace("A*", "")
            Num_docto = xmlNode("NUMERO-DE-DOCUMENTO").InnerXml.Trim
            Direccion = xmlNode("DIRECCION").InnerXml.Trim
            Telefonos = xmlNode("QN08-NO.-DE-TELEFONO").InnerXml.Trim
            ' The teller user and branch come from the attributes of the request node itself.
            Usuario = xmlNode.Attributes("cajero").InnerText.Trim
            Agencia = xmlNode.Attributes("agencia").InnerText.Trim

            'Obtencion del municipio'
            Municipio = xmlNode("MUNICIPIOS").InnerXml.Trim
            DPI = xmlNode("DOCUMENTO-PERSONAL-DE-IDENTIFICACION").InnerXml.Trim
            ' The PASAPORTE field is kept in pais because its first three characters are checked
            ' as a country code below.
            pais = xmlNode("PASAPORTE").InnerXml.Trim

            If xmlNode("CLIENTE-UNICO").InnerXml.Trim = "0" Or xmlNode("CLIENTE-UNICO").InnerXml.Trim = " " Or xmlNode("CLIENTE-UNICO").InnerXml.Trim = "*" Or xmlNode("CLIENTE-UNICO").InnerXml.Trim = "" Then
                modoIngreso = "I"c
            Else
                modoIngreso = "A"c
            End If

            ' For a cedula, the order number moves to Num_orden and the type becomes CED. DPI and
            ' passport send "0" as the order number.
            If Tipo_docto <> "PAS" And Tipo_docto <> "DPI" Then
                Num_orden = Tipo_docto
                Tipo_docto = "CED"
            Else
                Num_orden = "0"
            End If

            'Validar que el numero de documento si exista'
            If Num_docto = "0" And DPI = "0" And pais = "" Then
                ' Rejects the request when every document field holds its empty value: "0" for the
                ' two numbers and "" for the passport.
                addJTellerNodes(jXml, "1", "Favor de ingresar un documento valido", "N", "0")
                Return jXml.InnerXml
            End If

            'Validar que el numero de documento si exista'
            If Tipo_docto = "CED" And Num_docto = "0" Then
                addJTellerNodes(jXml, "1", "Numero de Documento Invalido", "N", "0")
                Return jXml.InnerXml
            End If


            ' oFechaNacimiento is YYYY-MM-DD. A value that is not a real date, including the
            ' all-zero form from a field holding 0, makes this conversion throw, and the request
            ' ends in the Catch below.
            Dim FechaNac As Date = CType(oFechaNacimiento, Date)

            'Se cambia la obtencion del Departamento por el municipio''
            Dpto_Muni = ObtieneNombreMunicipio(Municipio)

            ' Nothing is replaced by a default so that the split finds two parts. After the split,
            ' Departamento holds the department code and Dpto_Muni holds the name sent as
            ' @i_lugar_emision. A failed lookup carries "A00|Error" through the same way.
            If Dpto_Muni Is Nothing Then
                Dpto_Muni = "O00|Otros"
            End If
            Departamento = Dpto_Muni.Split("|")(0).ToString
            Dpto_Muni = Dpto_Muni.Split("|")(1).ToString

            ' The message calls 6574 days 18 years. A birth date later than today minus 6574 days
            ' is refused, while one exactly 6574 days back is accepted.
            If Today.AddDays(-6574) < FechaNac Then
                addJTellerNodes(jXml, "1", "Fecha de nacimiento invalida, edad menor a 18 Anios", "N", "0")
                Return jXml.InnerXml
            End If

            If Tipo_docto = "DPI" Or Tipo_docto = "PAS" Then
                'Caso DPI'
                If Tipo_docto = "DPI" Then
                    ' For a DPI, the characters from position 10 onward must equal MUNICIPIOS.
                    ' With the 13 characters required below, these are the last four, so a DPI
                    ' ending in 0101 needs municipality 0101.
                    If Mid(DPI, 10) <> Municipio Then
                        addJTellerNodes(jXml, "1", "Municipio no coincide con numero de CUI ", "N", "0")
                        Return jXml.InnerXml
                    End If
                End If
            Else
                'Caso Cedula'
                If Num_docto = "0" Then
                    addJTellerNodes(jXml, "1", "Numero de registro de cedula invalido", "N", "0")
                    Return jXml.InnerXml
                End If

                ' For a cedula, the order number typed by the teller must equal the department
                ' code of the chosen municipality.
                If Num_orden <> Departamento Then
                    addJTellerNodes(jXml, "1", "El municipio no conincide con el numero de cedula", "N", "0")
                    Return jXml.InnerXml
                End If
            End If

            If DPI <> "0" Then
                ' A DPI must have 13 characters. Its ninth character must be the check digit that
                ' CalculaDigito computes over the first eight, with K allowed.
                If DPI.Length <> 13 Then
                    addJTellerNodes(jXml, "1", "Formato de CUI incorrecto, debe contener 13 digitos", "N", "0")
                    Return jXml.InnerXml
                End If

                If Not ValidaCuiDPI(Mid(DPI, 1, 9), True) Then
                    addJTellerNodes(jXml, "1", "Numero de CUI invalido ", "N", "0")
                    Return jXml.InnerXml
                End If
            End If

            If pais.Trim <> "" Then
                ' Only the first three characters of the passport value are checked against the
                ' country table.
                strMunicipio = Mid(pais, 1, 3)

                If Not ValidaPaisPasaporte(strMunicipio) Then
                    addJTellerNodes(jXml, "1", "Codigo de pais ingresado en pasaporte invalido " & strMunicipio, "N", "0")
                    Return jXml.InnerXml
                End If
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Se obtiene el modo de ingreso I: Nuevo, A: Cambio cliente ya existiente
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            If modoIngreso = "A" Then
                Cliente_unico = xmlNode("CLIENTE-UNICO").InnerXml.Trim
            End If

            cn = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("sqlServerRemesas"))
            Agrega_CU = New SqlClient.SqlCommand("Remesas_ext..sp_cliente_unico", cn)

            cn.Open()

            With Agrega_CU

                .CommandType = CommandType.StoredProcedure
                .Parameters.Clear()

                ' @i_cliente_unico is sent only in update mode. An insert leaves it out and reads
                ' the new number from @o_cliente_unico.
                If modoIngreso = "A" Then

                    .Parameters.Add("@i_cliente_unico", SqlDbType.Char, 12).Value = Cliente_unico
                End If

                .Parameters.Add("@i_primer_nombre", SqlDbType.VarChar, 20).Value = Primer_nombre
                .Parameters.Add("@i_primer_apellido", SqlDbType.VarChar, 20).Value = Primer_apellido
                .Parameters.Add("@i_segundo_nombre", SqlDbType.VarChar, 20).Value = Segundo_nombre
                .Parameters.Add("@i_segundo_apellido", SqlDbType.VarChar, 20).Value = Segundo_apellido
                .Parameters.Add("@i_apellido_casada", SqlDbType.VarChar, 20).Value = Apellido_casada
                .Parameters.Add("@i_fecha_nacimiento", SqlDbType.VarChar, 10).Value = sFechaNacimiento
                .Parameters.Add("@i_nacionalidad", SqlDbType.VarChar, 50).Value = Nacionalidad
                .Parameters.Add("@i_tipo_docto", SqlDbType.VarChar, 3).Value = Tipo_docto
                .Parameters.Add("@i_numero_orden", SqlDbType.VarChar, 3).Value = Num_orden
                .Parameters.Add("@i_numero_docto", SqlDbType.Char, 8).Value = Num_docto
                .Parameters.Add("@i_dpi", SqlDbType.VarChar, 20).Value = DPI
                .Parameters.Add("@i_pasaporte", SqlDbType.VarChar, 20).Value = pais
                .Parameters.Add("@i_lugar_emision", SqlDbType.VarChar, 50).Value = Dpto_Muni
                .Parameters.Add("@i_direccion", SqlDbType.VarChar, 100).Value = Direccion
                .Parameters.Add("@i_telefonos", SqlDbType.VarChar, 50).Value = Telefonos
                .Parameters.Add("@i_usuario", SqlDbType.VarChar, 50).Value = Usuario
                .Parameters.Add("@i_agencia", SqlDbType.Int).Value = Agencia
                .Parameters.Add("@i_municipio", SqlDbType.VarChar, 4).Value = Municipio
                .Parameters.Add("@i_modo", SqlDbType.Char, 1).Value = modoIngreso
                .Parameters.Add("@o_resultado", SqlDbType.Int).Direction = Data.ParameterDirection.Output
                .Parameters.Add("@o_cliente_unico", SqlDbType.Char, 12).Direction = Data.ParameterDirection.Output
                .ExecuteNonQuery()
                result = CType(.Parameters("@o_resultado").Value, Integer)

                ' Result 0 is success. Result 1 means the data already belong to an existing
                ' customer, whose number goes into the node and is shown in a status 1 reply. Any
                ' other value blanks CLIENTE-UNICO and reports failure.
                If result <> 0 Then

                    If result = 1 Then

                        Cliente_unico = .Parameters("@o_cliente_unico").Value

                        xmlNode("CLIENTE-UNICO").InnerXml = Cliente_unico
                        VerificaVacios(xmlNode)
                        'Datos de cliente unico ya existen, mostrar datos'
                        addJTellerNodes(jXml, "1", "Datos ingresados ya existen en el sistema, Cliente Unico: " & Cliente_unico, "N", "0")
                        Return jXml.InnerXml

                    Else

                        xmlNode("CLIENTE-UNICO").InnerXml = " "
                        addJTellerNodes(jXml, "1", "No se pudo grabar el cliente unico", "N", "0")
                        Return jXml.InnerXml

                    End If
                End If

                ' In update mode Cliente_unico already holds the request's number, so only an
                ' insert reads the output parameter.
                If modoIngreso = "I" Then

                    Cliente_unico = .Parameters("@o_cliente_unico").Value

                End If

                VerificaVacios(xmlNode)
                xmlNode("CLIENTE-UNICO").InnerXml = Cliente_unico.Trim

                strRetorno = "Numero Cliente Unico: " & Cliente_unico.Trim & ControlChars.NewLine

                strRetorno = strRetorno & "Ahora ya puede realizar el pago de la Remesa."

                addJTellerNodes(jXml, "0", "", "S", strRetorno)

                writeToLog(jXml.InnerXml)

                Return jXml.InnerXml
            End With

        Catch Ex As Exception

            Dim strMessage(4) As String
            strMessage(0) = ConfigurationSettings.AppSettings.Get("logRM")
            strMessage(1) = Date.Now.Year.ToString()
            strMessage(2) = Date.Now.Month.ToString.PadLeft(2, "0")
            strMessage(3) = Date.Now.Day.ToString.PadLeft(2, "0")
            strMessage(4) = ".txt"

            ' Cliente_unico is set to "0" as the first step of the Try, so it holds a value for
            ' Trim in this log line.
            log(String.Concat(strMessage), Date.Now & "- [ERROR INGRESA CU] - CLIENTEUNICO: " + Cliente_unico.Trim & " - ERROR:" & Ex.Message & "|" & Ex.StackTrace)

            Throw New Exception(Ex.StackTrace & ControlChars.NewLine & " " & Ex.Message)

        Finally

            ' cn is still Nothing when a validation returned early, so the close runs only once
            ' the connection has been created.
            If Not cn Is Nothing Then
                If CType(Agrega_CU.Connection, SqlClient.SqlConnection).State = ConnectionState.Open Then
                    CType(Agrega_CU.Connection, SqlClient.SqlConnection).Close()
                End If
                cn = Nothing
            End If
            Agrega_CU = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Handles a code 958 or 979 request with an empty VALIDACION. It checks the customer, uses
    ''' ConsultaRemesaEldavel to make sure a payment-network remittance is present locally, then
    ''' reads the remittance by its external or internal number. A status of R, V, E, B or H is
    ''' refused. Otherwise the node is filled with the customer, the amounts and the message, and
    ''' the reply text is a printable payment form. The method uses the caller's open connection.
    ''' </summary>
    Private Shared Function consultaSqlRm(ByRef cn As SqlClient.SqlConnection, ByRef jXml As XmlDocument, ByRef xmlNode As XmlNode) As String

        Dim CU As ClienteUnico
        Dim cmd As SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader
        Dim codigoCU As String = ""
        Dim fecha_aplicacion As String = ""
        Dim no_docto As String = ""
        Dim TipoDocumento As String = ""
        Dim impresion As String
        Dim msg_max As Integer
        Dim Txt As String
        Dim Cadena As String
        Dim secuencia As String
        Dim tipo_registro As String
        Dim strSql As String
        Dim i As Integer

        Try

            secuencia = Trim(xmlNode("QN12-NUMERO-DE-REMESA").InnerXml)

            tipo_registro = Trim(xmlNode("TIPO-DE-DOCUMENTO-O-NUMERO-DE-REGISTRO").InnerXml)
            tipo_registro = tipo_registro.Replace("A*", "")
            codigoCU = Trim(xmlNode("CLIENTE-UNICO").InnerXml)
            ' The DOCUMENTO value is passed to ValidaClienteUnico as the document number, the DPI
            ' and the passport alike.
            no_docto = Trim(xmlNode("DOCUMENTO").InnerXml)

            ' An empty number becomes "*", which CalculaDigito turns into "0", so such a request
            ' stops at the check-digit test below. "0" passes that test because the rebuilt string
            ' is also "0".
            If codigoCU = "" Then
                codigoCU = "*"
            End If

            'Formatear fecha 
            If Trim(xmlNode("FECHA").InnerXml) = "0" Then
                xmlNode("FECHA").InnerXml = "00000000"
            End If

            ' FECHA here is the value passed to ValidaClienteUnico as the birth date. It is
            ' rearranged from DDMMYYYY to MM/DD/YYYY as in tranRm, and all zeros become
            ' 01/01/1900.
            fecha_aplicacion = Mid(Trim(xmlNode("FECHA").InnerXml).PadLeft(8, "0"), 3, 2) & "/" & Mid(Trim(xmlNode("FECHA").InnerXml).PadLeft(8, "0"), 1, 2) & "/" & Mid(Trim(xmlNode("FECHA").InnerXml).PadLeft(8, "0"), 5, 4)

            If fecha_aplicacion = "00/00/0000" Then
                fecha_aplicacion = "01/01/1900"
            End If

            ' DPI and PAS send "0" as the order number. Any other non-empty value is a cedula
            ' order number and the type becomes CED, while an empty field leaves both empty.
            If tipo_registro = "PAS" Or tipo_registro = "DPI" Then
                TipoDocumento = "0"
            ElseIf tipo_registro <> "" Then
                TipoDocumento = tipo_registro
                tipo_registro = "CED"
            End If

            If Not ValidaCuiDPI(codigoCU, False) Then
                addJTellerNodes(jXml, "1", "Numero de Cliente Unico invalido ", "N", "0")
                Return jXml.InnerXml
            End If

            'Se validan el cliente unico
            If Not CInt(ValidaClienteUnico(codigoCU, fecha_aplicacion, tipo_registro, no_docto, CU, TipoDocumento, no_docto, no_docto)) = 1 Then

                addJTellerNodes(jXml, "1", "Cliente Unico no existe o datos ingresados invalidos, favor verifique.", "N", "0")
                Return jXml.InnerXml

            ElseIf ConsultaRemesaEldavel(jXml, xmlNode) = False Then
                Return jXml.InnerXml
            End If


            ' The code below reads columns by index: 0 REMITID, 1 sender, 2 beneficiary, 3 cause
            ' code, 4 DESTCURRID, 5 RATEEXCHANGE, 6 PAIDAMOUNT, 7 STATUS, 8 creation date, 9
            ' AMOUNT, 10 message with & replaced by -, 11 REMITIDEXT or empty, and 12 cause
            ' description with the branch short name added when DELAGRO is 1.
            strSql = "select R.REMITID, rtrim(C.FIRSTNAME) + ' ' + rtrim(C.LASTNAME) 'REMITENTE', " & _
                "rtrim(B.NOMBRES) + ' ' + rtrim(B.APELLIDOS) 'BENEFICIARIO', CA.CAUSE 'PROCEDENCIA', " & _
                "R.DESTCURRID, R.RATEEXCHANGE, R.PAIDAMOUNT, " & _
                "R.STATUS, convert(varchar,R.CREATEDT), R.AMOUNT, replace(isnull(R.MESSAGE,''),'&','-'), isnull(R.REMITIDEXT,''),"
            strSql = strSql & " CASE DELAGRO WHEN 1 THEN CA.DESCRIPTION + ' - ' + UPPER(BR.SHORTNAME) ELSE CA.DESCRIPTION END"
            strSql = strSql & " FROM RM_REMITANCES R,RM_CUSTOMERS C,RM_BENEFICIARIES B, " & _
                "RM_CAUSE CA,RM_BRANCH_CAUSE BC,RM_BRANCH BR " & _
                "WHERE (R.REMITIDEXT = @secuencia OR R.REMITID = @secuencia) " & _
                "AND R.CUSTID = C.CUSTID " & _
                "AND R.BENEFID = B.BENEFID " & _
                "AND R.BRANCHNO = BC.BRANCHNO " & _
                "AND R.BRANCHNO = BR.BRANCHNO " & _
                "AND BC.CAUSE = CA.CAUSE " & _
                "AND R.DESTCURRID = CA.CURRENCY"

            cmd = New SqlClient.SqlCommand(strSql, cn)
            cmd.Parameters.Add("@secuencia", SqlDbType.VarChar).Value = secuencia
            ' The number may match either REMITIDEXT or REMITID, and only the first row read is
            ' used.
            reader = cmd.ExecuteReader()

            If reader.HasRows Then
                reader.Read()

                'Revisar estado de la remesa                
                If Trim(Convert.ToString(reader(7))) = "R" Then
                    ' Statuses R, V, E, B and H each stop the lookup with their own message. Any
                    ' other status goes on to fill the reply.
                    addJTellerNodes(jXml, "1", "La remesa " & secuencia & " ya fue pagada", "N", "0")
                    Return jXml.InnerXml
                End If

                If Trim(Convert.ToString(reader(7))) = "V" Then
                    addJTellerNodes(jXml, "1", "La remesa " & secuencia & " esta anulada", "N", "0")
                    Return jXml.InnerXml
                End If

                If Trim(Convert.ToString(reader(7))) = "E" Then
                    addJTellerNodes(jXml, "1", "La remesa " & secuencia & " esta expirada", "N", "0")
                    Return jXml.InnerXml
                End If

                If Trim(Convert.ToString(reader(7))) = "B" Then
                    addJTellerNodes(jXml, "1", "La remesa " & secuencia & " esta reembolsada", "N", "0")
                    Return jXml.InnerXml
                End If

                If Trim(Convert.ToString(reader(7))) = "H" Then
                    addJTellerNodes(jXml, "1", "La remesa " & secuencia & " esta retenida", "N", "0")
                    Return jXml.InnerXml
                End If

                '------------------------------
                ' Carga de datos de la remesa o cliente unico
                '------------------------------

                xmlNode("SECUENCIA").InnerXml = "0"
                ' With SECUENCIA set to 0 just above, a follow-up request with VALIDACION S is
                ' routed by consultaRemesa to a payment rather than a reversal. MUNICIPALIDAD
                ' takes the customer's place of issue.
                xmlNode("MUNICIPALIDAD").InnerXml = CU.Lugar_Emision
                xmlNode("SEXO").InnerXml = "1" 'No se utiliza

                ' Wrapping the name in CDATA keeps characters such as & or < from breaking the
                ' XML.
                xmlNode("PAGADA-A").InnerXml = "<![CDATA[" & CU.Nombre & "]]>"

                ' Holds up to 30 characters of the address and 8 of the phone, joined by *.
                xmlNode("DIRECCION-Y-TELEFONO-DEL-BENEFICIARIO").InnerXml = "<![CDATA[" & Mid(CU.Direccion, 1, 30).Trim & "*" & Mid(CU.Telefono, 1, 8).Trim & "]]>" 'No se utiliza

                If xmlNode("PARENTESCO-RELACION-CLIENTE").InnerXml = "" Then xmlNode("PARENTESCO-RELACION-CLIENTE").InnerXml = " "

                ' Of the placeholder values, only "0" can reach this point, since "*" failed the
                ' check-digit test, and the found customer's number replaces it. With a real
                ' number, the node's date and document fields are refreshed from the stored record
                ' instead.
                If codigoCU = "0" Or codigoCU = "*" Then
                    xmlNode("CLIENTE-UNICO").InnerXml = CU.Codigo
                Else
                    If tipo_registro = "" Then tipo_registro = CU.Tipo_Docto

                    xmlNode("FECHA").InnerXml = CType(CU.Fecha_Nacimiento.Day, String).PadLeft(2, "0") & CType(CU.Fecha_Nacimiento.Month, String).PadLeft(2, "0") & CType(CU.Fecha_Nacimiento.Year, String).PadLeft(4, "0")

                    If CU.Tipo_Docto = "PAS" Or CU.Tipo_Docto = "DPI" Then
                        xmlNode("TIPO-DE-DOCUMENTO-O-NUMERO-DE-REGISTRO").InnerXml = "A*" & CU.Tipo_Docto
                        If CU.Tipo_Docto = "DPI" Then
                            xmlNode("DOCUMENTO").InnerXml = CU.DPI.Trim
                        Else
                            xmlNode("DOCUMENTO").InnerXml = CU.Pasaporte.Trim
                        End If
                    Else
                        xmlNode("TIPO-DE-DOCUMENTO-O-NUMERO-DE-REGISTRO").InnerXml = CU.No_Orden
                        xmlNode("DOCUMENTO").InnerXml = CU.No_Docto.Trim
                    End If
                End If

                ' For a cedula, CEDULA is the order number, a space and the document number, so
                ' order 5 and number 12345 give "5 12345". Otherwise it repeats DOCUMENTO.
                ' PagoExtornoRemesaEldavel later sends this value as the beneficiary id.
                xmlNode("CEDULA").InnerXml = IIf(tipo_registro = "CED", CU.No_Orden.Trim & " " & CU.No_Docto.Trim, xmlNode("DOCUMENTO").InnerXml.Trim)

                xmlNode("TASA").InnerXml = CType(reader(5), String)
                xmlNode("REMITENTE").InnerXml = Mid(CType(reader(1), String), 1, 40)
                xmlNode("BENEFICIARIO").InnerXml = Mid(CType(reader(2), String), 1, 40)
                xmlNode("PROCEDENCIA").InnerXml = reader(3)
                xmlNode("MONEDA").InnerXml = CType(reader(4), String)
                xmlNode("AGENCIA-ORIGEN").InnerXml = CType(reader(12), String)

                'Seccion para parametrizar impresiones
                If CType(ConfigurationSettings.AppSettings("PromocionRemesas"), Boolean) Then
                    ' With the promotion on, SORTEO starts as a single space, and tranRm fills in
                    ' the raffle numbers after payment.
                    xmlNode("SORTEO").InnerXml = " "
                End If

                ' The dollar amount is shown only when the exchange-rate column's text is not "0".
                If Convert.ToString(reader(5)) <> "0" Then
                    xmlNode("VALOR-DOLARES-REMESA").InnerXml = CType(reader(9), String)
                Else
                    xmlNode("VALOR-DOLARES-REMESA").InnerXml = CType(0, String)
                End If

                ' IDEXTERNO receives the local REMITID. tranRm copies it into SECUENCIA, and
                ' PagoExtornoRemesaEldavel uses it as the reference number and as the key for the
                ' insurance lookup. QN12-NUMERO-DE-REMESA is replaced by REMITIDEXT, which tranRm
                ' sends as @i_remitid and the network calls use as the transaction number.
                xmlNode("IDEXTERNO").InnerXml = Trim(CType(reader(0), String))
                xmlNode("QN12-NUMERO-DE-REMESA").InnerXml = Trim(CType(reader(11), String))

                ' PAIDAMOUNT goes to VALORQ for currency 2 or to VALORD for currency 1. tranRm
                ' reads back the one that matches MONEDA.
                If Convert.ToString(reader(4)) = 2 Then
                    'Trabajando en quetzales'
                    xmlNode("VALORQ").InnerXml = CType(reader(6), String)
                ElseIf Convert.ToString(reader(4)) = 1 Then
                    'Trabajando en dolares
                    xmlNode("VALORD").InnerXml = CType(reader(6), String)
                End If

                'Impresion'
                Txt = CType(reader(10), String)
                ' The message is padded to 240 characters with dashes and cut into six
                ' 40-character slices, which fill MENSAJE1 to MENSAJE6 exactly. A 50-character
                ' message gives its first 40 characters, then its last 10 plus 30 dashes, then
                ' four lines of dashes. Text beyond 240 characters is dropped.
                Txt = Txt.Trim.PadRight(240, "-")
                impresion = ""
                msg_max = 40
                For i = 0 To 5
                    xmlNode("MENSAJE" & Convert.ToString(i + 1)).InnerXml = "<![CDATA[" & Txt.Substring(i * 40, 40) & "]]>"
                    impresion = impresion & Txt.Substring(i * 40, 40) & ControlChars.NewLine
                Next

                ' The header is centered in 80 columns (34 + 13 + 33), and the MENSAJE title below
                ' uses 36 + 7 + 37.
                Cadena = relleno(34, " ") & "FORMA DE PAGO" & relleno(33, " ") & ControlChars.NewLine
                ' A customer number of "0" prints the found customer's code instead.
                Cadena = Cadena & "Numero Cliente Unico: " & IIf(codigoCU = "0", CU.Codigo, codigoCU) & ControlChars.NewLine
                Cadena = Cadena & "Nombre Cliente Unico: " & CU.Nombre & ControlChars.NewLine

                Cadena = Cadena & "Procedente de: " & reader(12) & ControlChars.NewLine
                Cadena = Cadena & "Beneficiario: " & reader(2) & ControlChars.NewLine
                Cadena = Cadena & "Remitente: " & reader(1) & ControlChars.NewLine
                'Moneda'
                Cadena = Cadena & "Moneda a pagar: " & monedaDescription(CInt(reader(4))) & ControlChars.NewLine
                'Valor'

                If Convert.ToString(reader(4)) = 2 And Not Convert.ToString(reader(5)) = "0" Then
                    ' A quetzal payment with a rate shows dollars, the rate and quetzales. A
                    ' quetzal payment with rate "0" shows only quetzales, and a dollar payment
                    ' shows only dollars.
                    Cadena = Cadena & "Valor en $. : " & FormatNumber(reader(9), -1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & ControlChars.NewLine
                    Cadena = Cadena & "Tipo de cambio: " & reader(5) & ControlChars.NewLine
                    Cadena = Cadena & "Valor en Q. : " & FormatNumber(reader(6), -1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & ControlChars.NewLine
                ElseIf Convert.ToString(reader(4)) = 2 And Convert.ToString(reader(5)) = "0" Then
                    Cadena = Cadena & "Valor en Q. : " & FormatNumber(reader(6), -1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & ControlChars.NewLine
                ElseIf Convert.ToString(reader(4)) = 1 Then
                    Cadena = Cadena & "Valor en $. : " & FormatNumber(reader(9), -1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & ControlChars.NewLine
                End If

                Cadena = Cadena & relleno(70, "-") & ControlChars.NewLine
                Cadena = Cadena & relleno(36, " ") & "MENSAJE" & relleno(37, " ") & ControlChars.NewLine

                Cadena = Cadena & impresion

                addJTellerNodes(jXml, "0", "", "S", Cadena)

                writeToLog(jXml.InnerXml)

                Return jXml.InnerXml

            Else

                addJTellerNodes(jXml, "1", "No existe la remesa: " & secuencia, "N", "0")
                Return jXml.InnerXml

            End If
        Catch Ex As Exception

            Throw New Exception(Ex.StackTrace & ControlChars.NewLine & " " & Ex.Message)

        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
                cmd = Nothing
            End If

            If Not reader Is Nothing Then
                reader.Close()
                reader = Nothing
            End If
        End Try

    End Function

    Private Shared Sub addPar(ByVal name As String, ByVal value As String, ByVal typ As SqlDbType, ByRef spPars As String)
        If spPars <> "" Then spPars = spPars + ","
        If (typ = SqlDbType.Money Or typ = SqlDbType.TinyInt Or typ = SqlDbType.SmallInt) And IsNumeric(value) Then
            spPars = spPars + name + "=" + value
        Else
            spPars = spPars + name + "='" + Replace(value, "'", "''") + "'"
        End If
    End Sub

    ''' <summary>
    ''' The public entry point. Code 980 with SECUENCIA 0 goes to IngresaClienteUnico when
    ''' VALIDACION is S and to ConsultaClienteUnico when it is empty. Codes 958 and 979 go to
    ''' consultaSqlRm when SECUENCIA is 0 and VALIDACION is empty, to tranRm pago when SECUENCIA is
    ''' 0 and VALIDACION is S, and to tranRm reversion when SECUENCIA is not 0 and VALIDACION is S.
    ''' </summary>
    Public Shared Function consultaRemesa(ByVal jTellerXml As String) As String

        Dim jMessage As New XmlDocument

        'Creando conexion y comando para sql server
        Dim cn As New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("sqlServerRemesas"))

        Try

            jMessage.LoadXml(jTellerXml)

            ' Item(1) skips the first child of the document, so the request element must be the
            ' second top-level node, as it is when an XML declaration comes first.
            Dim xmlNode As System.Xml.XmlNode = jMessage.ChildNodes.Item(1)

            ' The connection is opened even for code 980, whose handlers open their own
            ' connections and do not use this one.
            cn.Open()

            ' Any code or field combination not listed below reaches no Return, so the function
            ' returns Nothing.
            If xmlNode.Attributes("code").InnerText = "980" Then

                If xmlNode("SECUENCIA").InnerXml = "0" And xmlNode("VALIDACION").InnerXml = "S" Then
                    Return IngresaClienteUnico(jMessage, xmlNode)
                ElseIf xmlNode("SECUENCIA").InnerXml = "0" And xmlNode("VALIDACION").InnerXml = "" Then
                    Return ConsultaClienteUnico(jMessage, xmlNode)
                End If

            ElseIf xmlNode.Attributes("code").InnerText = "958" Or xmlNode.Attributes("code").InnerText = "979" Then

                If xmlNode("SECUENCIA").InnerXml = "0" And xmlNode("VALIDACION").InnerXml = "" Then
                    Return consultaSqlRm(cn, jMessage, xmlNode)
                ElseIf xmlNode("SECUENCIA").InnerXml = "0" And xmlNode("VALIDACION").InnerXml = "S" Then
                    Return tranRm(cn, jMessage, xmlNode, tipoTranRm.pago)
                ElseIf xmlNode("SECUENCIA").InnerXml <> "0" And xmlNode("VALIDACION").InnerXml = "S" Then
                    Return tranRm(cn, jMessage, xmlNode, tipoTranRm.reversion)
                End If

            End If

        Catch Ex As Exception
            ' Any exception from a handler, including the rethrown stack-trace messages, becomes a
            ' status 1 reply instead of reaching the caller.
            jTellerCommon.addJTellerNodes(jMessage, "1", "Error RM, threw: " & Ex.Message, "N", "0")
            Return jMessage.InnerXml

        Finally
            ' cerrar conexiones y liberar recursos 
            Try
                ' Errors while closing are swallowed so they cannot replace the reply already
                ' returned.
                cn.Close()
                cn.Dispose()
                jMessage = Nothing
                cn = Nothing
            Catch Ex As Exception
                ' do nothing
            End Try

        End Try


    End Function

    ''' <summary>
    ''' Repeats hilera no_veces times, so (3, "-") gives "---". A count of zero or less gives an
    ''' empty string.
    ''' </summary>
    Private Shared Function relleno(ByVal no_veces As Integer, ByVal hilera As String) As String
        Dim i
        Dim cadena As String = ""
        For i = 1 To no_veces
            cadena = cadena + hilera
        Next
        Return cadena
    End Function

    ''' <summary>
    ''' Makes sure a remittance of the external payment network exists locally before consultaSqlRm
    ''' reads it. For a network number, a local row with status R is refused, one with status A is
    ''' deleted, any other status is refused, and no row is fine. The remittance is then retrieved
    ''' from the network and, if CheckExternalRemitance reports it absent, inserted with a new
    ''' sender and beneficiary through wsRemitances. It returns True for numbers outside the network
    ''' or on success, and each False leaves an error in jxml.
    ''' </summary>
    Private Shared Function ConsultaRemesaEldavel(ByRef jxml As XmlDocument, ByRef xmlNode As XmlNode) As Boolean

        Try

            Dim remesa As String = Trim(xmlNode("QN12-NUMERO-DE-REMESA").InnerXml)

            ' Marks a number as belonging to the payment network: 10 characters starting with "5",
            ' or 11 characters with "670" in positions 2–4.
            If remesa.Length = 10 AndAlso remesa.ToString.Substring(0, 1) = "5" OrElse remesa.Length = 11 AndAlso remesa.ToString.Substring(1, 3) = "670" Then
                Dim codeBank As String = "1301"
                Dim strSql As String
                Dim Remitid As Integer
                Dim cn As New SqlClient.SqlConnection
                Dim cmd As SqlClient.SqlCommand
                Dim reader As SqlClient.SqlDataReader

                strSql = "select REMITID, STATUS FROM RM_REMITANCES WHERE REMITIDEXT = @remesa "
                cn.ConnectionString = ConfigurationSettings.AppSettings.Get("sqlServerRemesas")
                cn.Open()
                cmd = New SqlClient.SqlCommand(strSql, cn)
                cmd.Parameters.Add("@remesa", SqlDbType.VarChar).Value = remesa
                reader = cmd.ExecuteReader()

                If reader.HasRows Then
                    reader.Read()
                    If reader("STATUS") = "R" Then
                        reader.Close()
                        cn.Close()
                        addJTellerNodes(jxml, "1", "La remesa " & remesa & " ya fue pagada", "N", "0")
                        Return False
                    ElseIf reader("STATUS") = "A" Then
                        reader.Close()
                        ' The delete reuses cmd and its @remesa parameter, so the network data
                        ' below can insert the remittance again.
                        cmd.CommandText = "DELETE FROM RM_REMITANCES WHERE REMITIDEXT = @remesa "
                        cmd.ExecuteNonQuery()
                    Else
                        reader.Close()
                        cn.Close()
                        addJTellerNodes(jxml, "1", "La remesa " & remesa & " no esta disponible en sistema local", "N", "0")
                        Return False
                    End If
                    cn.Close()
                End If
                reader.Close()
                cn.Close()

                'Creamos el objeto config para eldavel'
                Dim objConfig As com.eldavel.support.common.UFSBasicConfigMgr = com.eldavel.support.common.UFSBasicConfigMgr.getInstance(ConfigurationSettings.AppSettings.Get("ConfigFileUT"))
                ' The configuration and security managers come from the files named by the
                ' ConfigFileUT and SecFileUT settings and are handed to a new UFSPaymentClient for
                ' this call.
                Dim objSec As com.eldavel.support.common.UFSBasicSecurityMgr = com.eldavel.support.common.UFSBasicSecurityMgr.getInstance(ConfigurationSettings.AppSettings.Get("SecFileUT"))

                'Instanciamos el Objeto The UFS Client App Interface (Produce una sola instancia por solicitud)'
                Dim client As UFSPaymentClient = New UFSPaymentClient(objConfig, objSec)

                'Creacion del request'
                Dim req As UFSRetrieveTxReq = New UFSRetrieveTxReq()

                ' branchId is the CodeBank setting followed by the agencia attribute left-padded
                ' to five digits, so agencia 12 adds 00012.
                req.branchId = ConfigurationSettings.AppSettings.Get("CodeBank") & jxml.ChildNodes(1).Attributes("agencia").InnerText.PadLeft(5, "0")
                req.operator = jxml.ChildNodes(1).Attributes("cajero").InnerText
                ' The network identifier is codeBank followed by the remittance number, and
                ' CheckExternalRemitance is asked about this same prefixed value.
                req.txIdentifier = codeBank & remesa

                Dim resp As UFSRetrieveTxResp = New UFSRetrieveTxResp()

                resp = client.retrieveTx(req)

                ' Both 00000000 and 10202001 are accepted as a retrievable remittance. 10204001
                ' and 10204002 have their own messages, and any other code is shown as it is.
                If resp.responseCode = "00000000" Or resp.responseCode = "10202001" Then
                    Dim objRemitance As wsRemitances = New wsRemitances()
                    Dim customid As Integer
                    Dim beneficiaryid As Integer
                    Dim i As Integer

                    Dim firstname As String
                    Dim middlename As String
                    Dim lastname As String

                    Dim firstnamed As String()
                    Dim lastnamed As String()

                    Dim moneda As Integer

                    ' The network currency is translated to the local MONEDA values, GTQ to 2 and
                    ' DLS to 1, and any other currency stops the import.
                    If resp.paymentCurrency = "GTQ" Then
                        moneda = rmMoneda.Quetzal
                    ElseIf resp.paymentCurrency = "DLS" Then
                        moneda = rmMoneda.Dolares
                    Else
                        addJTellerNodes(jxml, "1", "ERROR, MONEDA DE PAGO NO PERMITIDA -*" & resp.paymentCurrency & "**", "N", "0")
                        Return False
                    End If

                    ' The customer, the beneficiary and the remittance are created only when the
                    ' remittance is not yet registered. A registered one goes straight to Return
                    ' True.
                    If objRemitance.CheckExternalRemitance(req.txIdentifier, _
                    codeBank, Remitid) = False Then

                        objRemitance.CheckExternalCustomer(0, customid)

                        ' The sender name is split on single spaces. Two words give first and last
                        ' names, three give first, middle and last, and four or more put the third
                        ' word onward into the last name, so A B C D gives first A, middle B and
                        ' last C D.
                        firstnamed = objRemitance.CheckSpecialCharacters(resp.senderName).ToString.Split(" ")

                        If firstnamed.GetLength(0) = 2 Then
                            firstname = firstnamed(0)
                            middlename = ""
                            lastname = firstnamed(1)
                        ElseIf firstnamed.GetLength(0) = 3 Then
                            firstname = firstnamed(0)
                            middlename = firstnamed(1)
                            lastname = firstnamed(2)
                        ElseIf firstnamed.GetLength(0) >= 4 Then
                            firstname = firstnamed(0)
                            middlename = firstnamed(1)
                            lastname = ""
                            For i = 2 To firstnamed.GetLength(0) - 1
                                lastname = lastname + " " + CStr(firstnamed(i))
                            Next
                            lastname = LTrim(lastname)
                        End If

                        customid = objRemitance.UpdateCustomer(customid, codeBank, firstname, middlename, lastname, " ", " ", " ", " ", " ", " ", 82, " ", 0, 0, " ", " ", "I", 0, "", Now, Remitid)
                        objRemitance.CheckExternalBeneficiary(0, beneficiaryid)

                        ' The beneficiary split reuses firstname and lastname. A single word
                        ' becomes the first name with an empty last name. Three or more words put
                        ' the first two into the first name.
                        lastnamed = objRemitance.CheckSpecialCharacters(resp.beneficiaryName).ToString.Split(" ")

                        ' For example, A B C D gives first name A B and last name C D, while A B C
                        ' gives A B and C.
                        If lastnamed.GetLength(0) = 1 Then
                            firstname = lastnamed(0)
                            lastname = ""
                        ElseIf lastnamed.GetLength(0) = 2 Then
                            firstname = lastnamed(0)
                            lastname = lastnamed(1)
                        ElseIf lastnamed.GetLength(0) = 3 Then
                            firstname = lastnamed(0) + " " + lastnamed(1)
                            lastname = lastnamed(2)
                        ElseIf lastnamed.GetLength(0) >= 4 Then
                            firstname = lastnamed(0) + " " + lastnamed(1)
                            lastname = ""
                            For i = 2 To lastnamed.GetLength(0) - 1
                                lastname = lastname + " " + CStr(lastnamed(i))
                            Next
                            lastname = LTrim(lastname)
                        End If

                        beneficiaryid = objRemitance.UpdateBeneficiary(beneficiaryid, codeBank, firstname, lastname, objRemitance.CheckSpecialCharacters(resp.beneficiaryAddress1), objRemitance.CheckSpecialCharacters(resp.beneficiaryPhone), "", objRemitance.CheckSpecialCharacters(resp.beneficiaryCity), objRemitance.CheckSpecialCharacters(resp.beneficiaryMunicipio), objRemitance.CheckSpecialCharacters(resp.beneficiaryState), objRemitance.CheckSpecialCharacters(resp.beneficiaryCountry), 0, 0, "", 0, "", 82, "I", 0)

                        ' Any non-zero return from InsertNewRemitance counts as failure. The
                        ' amount and the transaction identifier come from the network response.
                        If objRemitance.InsertNewRemitance(Remitid, customid, beneficiaryid, 82, codeBank, _
                        1301, 1, moneda, 0, 0, 0, 0, resp.paymentAmount, "N", "", "", "", resp.txIdentifier, "", "", 0, 0, 0, 0, "") <> 0 Then
                            addJTellerNodes(jxml, "1", "ERROR INTERNO EN VALIDACION DE REMESA", "N", "0")
                            Return False
                        End If

                    End If
                ElseIf resp.responseCode = "10204001" Then
                    addJTellerNodes(jxml, "1", "ERROR, REMESA NO EXISTE", "N", "0")
                    Return False
                ElseIf resp.responseCode = "10204002" Then
                    addJTellerNodes(jxml, "1", "ERROR, REMESA YA PAGADA", "N", "0")
                    Return False
                Else
                    addJTellerNodes(jxml, "1", "ERROR " & resp.responseCode, "N", "0")
                    Return False
                End If

            End If

            Return True

        Catch objEx As UFSPaymentClientException
            ' Payment-client exceptions report their own error code, and any other exception falls
            ' to the general handler below.
            addJTellerNodes(jxml, "1", "Error " & objEx.getErrorCode & ", " & objEx.getMessage, "N", "0")
            Return False

        Catch Ex As Exception
            addJTellerNodes(jxml, "1", "Error RM, threw: " & Ex.Message, "N", "0")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Sends the payment or its reversal to the payment network for network remittance numbers,
    ''' between tranRm's local update and its commit. Payment fails on four mapped codes and on any
    ''' code other than 00000000 and 10202002. Reversal first refuses when RM_INS_CERT_PMT has rows
    ''' for the local id, then fails on any code other than 00000000. Returns False with an error in
    ''' jxml on failure, otherwise True.
    ''' </summary>
    Private Shared Function PagoExtornoRemesaEldavel(ByRef jxml As XmlDocument, ByRef xmlNode As XmlNode, ByVal tipo As tipoTranRm) As Boolean

        Try

            Dim remesa As String = Trim(xmlNode("QN12-NUMERO-DE-REMESA").InnerXml)

            ' Same recognition rule as in ConsultaRemesaEldavel. Numbers outside it skip the
            ' network and return True, so tranRm goes straight to the local update.
            If remesa.Length = 10 AndAlso remesa.ToString.Substring(0, 1) = "5" OrElse remesa.Length = 11 AndAlso remesa.ToString.Substring(1, 3) = "670" Then

                'Creamos el objeto config para eldavel'
                'Inicia Secuencia de Pago de Remesas TELLER
                'Este objeto retorna una instancia de la configuracion creada en
                ' config.cfg
                Dim objConfig As com.eldavel.support.common.UFSBasicConfigMgr = com.eldavel.support.common.UFSBasicConfigMgr.getInstance(ConfigurationSettings.AppSettings.Get("ConfigFileUT"))
                Dim objSec As com.eldavel.support.common.UFSBasicSecurityMgr = com.eldavel.support.common.UFSBasicSecurityMgr.getInstance(ConfigurationSettings.AppSettings.Get("SecFileUT"))

                Dim client As UFSPaymentClient = New UFSPaymentClient(objConfig, objSec)

                If tipo = tipoTranRm.pago Then

                    Dim req As UFSPayTxReq = New UFSPayTxReq()

                    ' Unlike the retrieve call in ConsultaRemesaEldavel, this request sends the
                    ' bare remittance number without the codeBank prefix.
                    req.txIdentifier = remesa

                    ' The amount and currency follow MONEDA: 2 sends VALORQ as GTQ and 1 sends
                    ' VALORD as USD. Other values leave both at the request object's defaults.
                    If CDbl(Trim(xmlNode("MONEDA").InnerXml)) = rmMoneda.Quetzal Then
                        req.paymentAmount = CDbl(Trim(xmlNode("VALORQ").InnerXml))
                        req.paymentCurrency = "GTQ"
                    ElseIf CDbl(Trim(xmlNode("MONEDA").InnerXml)) = rmMoneda.Dolares Then
                        req.paymentAmount = CDbl(Trim(xmlNode("VALORD").InnerXml))
                        req.paymentCurrency = "USD"
                    End If

                    req.beneficiaryIdType = "CEDULA"
                    ' The beneficiary id is the CEDULA field that consultaSqlRm filled, and the
                    ' reference number is IDEXTERNO, the local REMITID.
                    req.beneficiaryIdNumber = Trim(xmlNode("CEDULA").InnerXml)
                    req.paymentReferenceNumber = Trim(xmlNode("IDEXTERNO").InnerXml)
                    req.branchId = ConfigurationSettings.AppSettings.Get("CodeBank") & jxml.ChildNodes(1).Attributes("agencia").InnerText.ToString.PadLeft(5, "0")
                    req.operator = jxml.ChildNodes(1).Attributes("cajero").InnerText

                    Dim resp As UFSPayTxResp = New UFSPayTxResp()

                    resp = client.payTx(req)

                    If resp.responseCode = "10204016" Then
                        addJTellerNodes(jxml, "1", "ERROR, REMESA YA PAGADA", "N", "0")
                        Return False
                    ElseIf resp.responseCode = "10204017" Then
                        addJTellerNodes(jxml, "1", "ERROR, REMESA NO PUEDE SER PAGADA", "N", "0")
                        Return False
                    ElseIf resp.responseCode = "10204021" Then
                        addJTellerNodes(jxml, "1", "ERROR, MONEDA DE PAGO INCORRECTA", "N", "0")
                        Return False
                    ElseIf resp.responseCode = "10204013" Then
                        addJTellerNodes(jxml, "1", "ERROR, TIPO DE DOCUMENTO DE IDENTIFICACION INVALIDO", "N", "0")
                        Return False
                    ElseIf resp.responseCode <> "00000000" And resp.responseCode <> "10202002" Then
                        addJTellerNodes(jxml, "1", "ERROR " & resp.responseCode, "N", "0")
                        Return False
                    End If

                ElseIf tipo = tipoTranRm.reversion Then

                    ' This check uses its own connection, apart from the transaction that tranRm
                    ' has open on the shared one.
                    Dim cn As New SqlClient.SqlConnection(ConfigurationSettings.AppSettings.Get("SQLServerRemesas"))
                    Dim strSql As String = "select * FROM RM_INS_CERT_PMT WHERE REMITID = @remitid"
                    Dim cmd As SqlClient.SqlCommand
                    Dim reader As SqlClient.SqlDataReader
                    cn.Open()
                    cmd = New SqlClient.SqlCommand(strSql, cn)
                    cmd.Parameters.Add("@remitid", SqlDbType.VarChar).Value = xmlNode("IDEXTERNO").InnerXml
                    reader = cmd.ExecuteReader()
                    ' Any row linked to this remittance blocks the reversal, with the same text
                    ' the stored procedure gives for code 208062.
                    If reader.HasRows Then
                        addJTellerNodes(jxml, "1", "EXTORNAR PRIMERO SEGURO DE VIDA Y EMIGRANTE", "N", "0")
                        cn.Dispose()
                        cmd.Dispose()
                        reader.Close()
                        Return False
                    End If
                    cn.Dispose()
                    cmd.Dispose()
                    reader.Close()


                    Dim req As UFSReversePaymentReq = New UFSReversePaymentReq()

                    req.txIdentifier = remesa

                    If CDbl(Trim(xmlNode("MONEDA").InnerXml)) = rmMoneda.Quetzal Then
                        req.paymentAmount = CDbl(Trim(xmlNode("VALORQ").InnerXml))
                        req.paymentCurrency = "GTQ"
                    ElseIf CDbl(Trim(xmlNode("MONEDA").InnerXml)) = rmMoneda.Dolares Then
                        req.paymentAmount = CDbl(Trim(xmlNode("VALORD").InnerXml))
                        req.paymentCurrency = "USD"
                    End If

                    ' IDEXTERNO serves as the reversal reference, and the reason is always
                    ' TLR_ERR.
                    req.reversalReferenceNumber = Trim(xmlNode("IDEXTERNO").InnerXml)
                    req.reasonForReversal = "TLR_ERR"
                    req.branchId = ConfigurationSettings.AppSettings.Get("CodeBank") & jxml.ChildNodes(1).Attributes("agencia").InnerText.ToString.PadLeft(5, "0")
                    req.operator = jxml.ChildNodes(1).Attributes("cajero").InnerText

                    Dim resp As UFSReversePaymentResp = New UFSReversePaymentResp()

                    resp = client.reversePayment(req)

                    If resp.responseCode <> "00000000" Then
                        addJTellerNodes(jxml, "1", "ERROR " & resp.responseCode, "N", "0")
                        Return False
                    End If

                End If

            End If

            Return True

        Catch objEx As UFSPaymentClientException
            addJTellerNodes(jxml, "1", "Error " & objEx.getErrorCode & ", " & objEx.getMessage, "N", "0")
            Return False

        Catch Ex As Exception
            addJTellerNodes(jxml, "1", "Error RM, threw: " & Ex.Message, "N", "0")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns True only when vCUI equals itself rebuilt with a freshly computed check digit. The
    ''' input is compared unchanged, so a value with spaces at the ends or hyphens never matches,
    ''' because CalculaDigito strips them. For example, 1236 is valid and 1234 is not.
    ''' </summary>
    Private Shared Function ValidaCuiDPI(ByVal vCUI As String, ByVal ValidaK As Boolean) As Boolean
        Dim vCUI2 As String

        vCUI2 = CalculaDigito(vCUI, ValidaK)

        If vCUI = vCUI2 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Appends a placeholder 0, which CalculaDigito drops, so the result is oClienteUnico followed
    ''' by its check digit; 123 gives 1236.
    ''' </summary>
    Private Shared Function ObtieneDigito(ByVal oClienteUnico As String, ByVal ValidaK As Boolean) As String
        Dim vCUI2 As String

        vCUI2 = CalculaDigito(oClienteUnico & "0", ValidaK)

        Return vCUI2
    End Function

    ''' <summary>
    ''' Accepts DDMMYYYY with optional / or - separators. Once these are removed, the value must be
    ''' eight numeric characters with a day from 01 to 31, a month from 01 to 12 and a year of 1900
    ''' or later. Day and month are not checked against each other, so day 31 passes in any month.
    ''' </summary>
    Private Shared Function ValidaFecha(ByVal Fecha As String) As Boolean
        Fecha = Replace(Fecha, "/", "")
        Fecha = Replace(Fecha, "-", "")
        If Fecha.Length <> 8 Then
            Return False
        End If

        If Not IsNumeric(Fecha) Then
            Return False
        End If

        If Not (CInt(Mid(Fecha, 1, 2)) > 0 And CInt(Mid(Fecha, 1, 2)) <= 31) Then
            Return False
        End If

        If Not (CInt(Mid(Fecha, 3, 2)) > 0 And CInt(Mid(Fecha, 3, 2)) <= 12) Then
            Return False
        End If

        If CInt(Mid(Fecha, 5, 4)) < 1900 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the body of cuenta followed by a new check digit. Spaces at the ends and all hyphens
    ''' are removed, the last character is dropped as the old digit, and the remaining digits are
    ''' weighted 2, 3, 4 and so on from the right. With r = 11 - (sum mod 11), r of 11 gives 0, r of
    ''' 10 gives K when ValidaK is set and 1 otherwise, and any other r gives that digit.
    ''' </summary>
    Private Shared Function CalculaDigito(ByVal cuenta As String, ByVal ValidaK As Boolean) As String
        Dim i As Integer
        Dim cta As String
        Dim cta_aux As String
        Dim multiplicador As Integer = 1
        Dim j As Integer
        Dim resto As Integer
        Dim digitoI As Integer

        'Eliminar espacios
        cta = Trim(cuenta)
        'retirar guiones'
        cta_aux = ""
        i = 0

        cta_aux = cta.Replace("-", "")

        cta = cta_aux

        'Separa digito cta
        j = Len(cta)
        ' For cuenta 1234 the body is 123 and the sum is 3×2 + 2×3 + 1×4 = 16. 16 mod 11 is 5, so
        ' r is 6 and the result is 1236. A one-character input leaves an empty body, a sum of 0
        ' and the result 0.
        cta = Mid(cta, 1, j - 1) 'Sin digito

        multiplicador = 0

        For i = Len(cta) To 1 Step -1

            ' CInt throws on a character that is not a digit, so the body must contain only
            ' digits.
            digitoI = CInt(Mid(cta, i, 1))
            multiplicador = multiplicador + (digitoI * (Len(cta) - i + 2))

        Next

        resto = 11 - (multiplicador Mod 11)

        If resto = 10 Then
            If ValidaK Then
                Return cta & "K"
            Else
                Return cta & "1"
            End If
        ElseIf resto = 11 Then
            Return cta & "0"
        Else
            ' r is between 1 and 9 here, so its single character is the digit.
            Return cta & Mid(CType(resto, String), 1, 1)
        End If

    End Function

    Private Enum rmErrores

        No_existe_numero_de_remesa = 200476

    End Enum

End Class
