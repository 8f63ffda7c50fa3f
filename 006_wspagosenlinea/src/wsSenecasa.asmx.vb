' Three shared-method classes answer teller XML requests: each parses the request text, reads
' fields from the document's second top-level node, queries a database, writes the results back
' into the same document and returns it as a string. wsSenecasa sums fines for a plate from SQL
' Server. In wsSorteoRueda, consultaRueda hands deposit figures to getRuedaData, which runs an ASE
' procedure through AseClient and returns a sequence and two message texts. wsTarjeta5B calls an
' ASE stored procedure for a debit card number and copies the account data into the request.
' Connection strings come from appSettings keys, and caught failures are reported inside the
' returned XML through jTellerCommon.addJTellerNodes rather than thrown to the caller.
Imports System.Xml
Imports Sybase.Data.AseClient
Imports System.Configuration
Imports System.Data.SqlClient

Public Class wsSenecasa

    ''' <summary>
    ''' Looks up the fines total for the plate in the request and returns the request XML with the
    ''' total and a status appended; on any error it returns the XML with an error status ('1', 'N')
    ''' instead.
    ''' </summary>
    Public Shared Function consultaMultas(ByVal jTellerXml As String) As String
        Dim xDoc As New Xml.XmlDocument
        Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("sqlServerSenecasa"))
        Dim Cmd As SqlClient.SqlCommand
        Dim noPlaca As String
        Dim tipoPlaca As String
        Dim montoMulta As String

        Try
            xDoc.LoadXml(jTellerXml)
            ' Item(1) is the second top-level node, so the request must have one node (normally
            ' the XML declaration) ahead of the message element.
            Dim element As XmlNode = xDoc.ChildNodes.Item(1)
            conn.Open()
            tipoPlaca = jTellerCommon.plateNameFromType(Trim(element("CODIGO-DE-PLACA").InnerXml))
            ' Plates are left-padded with zeros to six characters to match the stored form, e.g.
            ' "123" becomes "000123"; longer values are left unchanged.
            noPlaca = Trim(element("NO.-DE-PLACA").InnerXml).PadLeft(6, "0"c)

            Cmd = New SqlClient.SqlCommand("select montoInfracciones from bv_multas_senecasa where rtrim(tipoPlaca)=@tipoPlaca" + _
                " and rtrim(noPlaca) = @noPlaca", conn)
            Cmd.Parameters.Add("@tipoPlaca", SqlDbType.VarChar).Value = tipoPlaca & ""
            Cmd.Parameters.Add("@noPlaca", SqlDbType.VarChar).Value = noPlaca

            ' When no row matches, ExecuteScalar returns Nothing and CStr turns it into an empty
            ' string, which the next test treats as "no fines".
            montoMulta = CStr(Cmd.ExecuteScalar())

            If Convert.ToString(montoMulta) = "" Then
                montoMulta = "0.00"
                jTellerCommon.addJTellerNodes(xDoc, "0", "", "S", "No existen multas de Senecasa para esta placa")
            Else
                ' The stored amount has no decimal point and its last two digits are cents:
                ' "150000" becomes "1500.00", which FormatNumber renders with two decimals and the
                ' current culture's grouping, e.g. "1,500.00".
                montoMulta = FormatNumber(Mid(montoMulta, 1, montoMulta.Length - 2) + "." + Right(montoMulta, 2))
                jTellerCommon.addJTellerNodes(xDoc, "0", "", "S", "Monto total de multas para esta placa: " + montoMulta)
            End If
            ' Both branches fill these two reply fields, with a zero total when no fines exist.
            element("QA10-RE-INGRESO-NO.-PLACA").InnerXml = "0"
            element("QN10-VALOR-TOTAL-MULTA").InnerXml = montoMulta

            Return xDoc.InnerXml
        Catch ex As Exception
            jTellerCommon.addJTellerNodes(xDoc, "1", "Error, threw: " + ex.Message, "N", "0")
            Return xDoc.InnerXml

        Finally
            ' Cmd is only assigned after parsing succeeds, so it is checked before disposal; the
            ' connection is created up front and is always closed here.
            If Not Cmd Is Nothing Then
                Cmd.Dispose()
            End If
            conn.Close()
            conn.Dispose()
            Cmd = Nothing
            conn = Nothing
        End Try

    End Function

End Class

Public Class wsSorteoRueda

    ''' <summary>
    ''' Reads the message code, branch, teller and deposit amounts from the request, gets a sequence
    ''' and two message lines from getRuedaData, and writes them into SECUENCIA, MENSAJE7 and
    ''' MENSAJE8. Errors become an error status carrying the stack trace and message.
    ''' </summary>
    Public Shared Function consultaRueda(ByVal jTellerXml As String) As String
        Dim xRuedaList() As String
        Dim xDoc As New XmlDocument
        Dim efectivo, propios, locales, noAgencia, cajero, moneda, nMovimiento, secuencia, total, cta As String
        Dim codigoMsg As String
        Dim esReverso As Char
        Dim secuenciaInserted As String

        Try
            xDoc.LoadXml(jTellerXml)

            Dim element As XmlNode = xDoc.ChildNodes.Item(1)

            ' The message code, branch, teller and inserted sequence are attributes of the root
            ' element, while amounts and account are child elements.
            codigoMsg = xDoc.ChildNodes(1).Attributes("code").InnerText
            'consulta
            If codigoMsg = "2" Or codigoMsg = "20" Or codigoMsg = "28" Then
                moneda = "0"
            End If

            'reverso
            If codigoMsg = "1002" Or codigoMsg = "1020" Or codigoMsg = "1028" Then
                moneda = "1"
            End If


            ' The account number is padded to ten digits, e.g. "12345" becomes "0000012345".
            cta = element("QN10-NO.-DE-CUENTA").InnerXml.PadLeft(10, "0"c)
            noAgencia = xDoc.ChildNodes(1).Attributes("agencia").InnerText
            cajero = xDoc.ChildNodes(1).Attributes("cajero").InnerText

            secuenciaInserted = xDoc.ChildNodes(1).Attributes("secuencia").InnerText
            total = element("TOTAL").InnerXml
            secuencia = element("SECUENCIA").InnerXml
            efectivo = element("EFECTIVO").InnerXml
            propios = element("CHEQUE-PROPIO").InnerXml
            locales = element("CHEQUES-O-BANCOS").InnerXml

            ' Codes 2 and 1002 select movement 3; every other code, including 20, 28, 1020 and
            ' 1028, selects 4. This value is passed as the procedure's product.
            If codigoMsg = "2" Or codigoMsg = "1002" Then
                nMovimiento = "3"
            Else
                nMovimiento = "4"
            End If

            'identifica si es reverso o no
            If secuencia <> "0" Then
                esReverso = "S"c
            Else
                esReverso = "N"c
            End If

            ReDim xRuedaList(2)

            xRuedaList = getRuedaData(noAgencia, nMovimiento, cta, efectivo, propios, locales, cajero, moneda, _
                                        cta, secuencia, total, esReverso)

            ' On the known procedure errors getRuedaData returns "Error" and the error text in
            ' slots 0 and 1, so those land in SECUENCIA and MENSAJE7 while the status still
            ' reports success.
            element("SECUENCIA").InnerXml = xRuedaList(0)
            element("MENSAJE7").InnerXml = xRuedaList(1)
            element("MENSAJE8").InnerXml = xRuedaList(2)

            jTellerCommon.addJTellerNodes(xDoc, 0, "", "S", "0")
            Return xDoc.InnerXml
        Catch ex As Exception
            jTellerCommon.addJTellerNodes(xDoc, "1", "Error, threw: " + _
                                        ex.StackTrace + ControlChars.CrLf + " " + ex.Message, "N", "0")

            Return xDoc.InnerXml

        Finally
            xDoc = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Sets five child elements of the given node to a single space; each must exist or the indexer
    ''' returns Nothing and the assignment fails.
    ''' </summary>
    Private Shared Sub poneVaciosXml(ByRef xmlNode As XmlNode)
        xmlNode("NOMBRE").InnerXml = " "
        xmlNode("NOMBRE2").InnerXml = " "
        xmlNode("OBSERVACIONES").InnerXml = " "
        xmlNode("NOMBRE-SOLICITANTE").InnerXml = " "
        xmlNode("IDENTIFICACION").InnerXml = " "
    End Sub

    ''' <summary>
    ''' Runs a batch that declares three output variables, executes
    ''' cob_remesas..sp_promocion_vigente with them, then selects them back as one row so a plain
    ''' data reader can return them as a three-item array.
    ''' </summary>
    Private Shared Function getRuedaData(ByVal noAgencia As String, ByVal producto As String, ByVal cuenta As String, _
                                         ByVal efectivo As String, ByVal propios As String, _
                                         ByVal locales As String, ByVal cajero As String, _
                                         ByVal moneda As String, _
                                         ByVal cta As String, ByVal secuencia As String, ByVal total As String, _
                                         ByVal esReverso As String) As String()
        Dim reader As AseDataReader
        Dim sqlStr As String
        Dim cmd As AseCommand
        Dim conn As AseConnection
        ' Declared with upper bound 3 (four slots), but only slots 0 to 2 are filled and read by
        ' the caller.
        Dim xCampos(3) As String
        Dim sFecha As String
        Dim xMessage As String = " "

        Try
            conn = New AseConnection(ConfigurationSettings.AppSettings.Get("ahorroRaspable"))

            sFecha = Now.Month.ToString() + "/" + Now.Day.ToString() + "/" + Now.Year.ToString()
            sqlStr = "declare @w_secuencia int, @w_mensaje varchar(40), @w_mensaje2 varchar(40)" + vbCrLf + _
                    "exec cob_remesas..sp_promocion_vigente " + vbCrLf + _
                            "@i_promocion=0," + vbCrLf + _
                            "@i_moneda	      = @moneda," + vbCrLf + _
                            "@i_producto   = @producto," + vbCrLf + _
                            "@i_cuenta     = @cuenta," + vbCrLf + _
                            "@i_efectivo   = @efectivo," + vbCrLf + _
                            "@i_propios    = @propios," + vbCrLf + _
                            "@i_locales    = @locales," + vbCrLf + _
                            "@i_total      = @total," + vbCrLf + _
                            "@i_user      = @cajero," + vbCrLf + _
                            "@i_ofi       = @ofi," + vbCrLf + _
                            "@i_turno      = 0," + vbCrLf + _
                            "@i_secuencia = @secuencia," + vbCrLf + _
                            "@i_corr = @corr," + vbCrLf + _
                            "@o_secuencia    = @w_secuencia out," + vbCrLf + _
                            "@o_mensaje  = @w_mensaje out," + vbCrLf + _
                            "@o_mensaje2 = @w_mensaje2 out" + vbCrLf + _
                            "select @w_secuencia, @w_mensaje, @w_mensaje2"

            cmd = New AseCommand(sqlStr, conn)
            cmd.CommandType = CommandType.Text
            cmd.Parameters.Add("@moneda", AseDbType.Integer).Value = moneda
            cmd.Parameters.Add("@producto", AseDbType.Integer).Value = producto
            cmd.Parameters.Add("@cuenta", AseDbType.VarChar).Value = cuenta
            ' Amounts are parsed with the invariant culture, so "1500.50" or "1,500.50" both give
            ' 1500.50 on any server locale; an empty or non-numeric field raises an error that
            ' reaches the general handler below.
            cmd.Parameters.Add("@efectivo", AseDbType.Decimal).Value = Decimal.Parse(efectivo, System.Globalization.CultureInfo.InvariantCulture)
            cmd.Parameters.Add("@propios", AseDbType.Decimal).Value = Decimal.Parse(propios, System.Globalization.CultureInfo.InvariantCulture)
            cmd.Parameters.Add("@locales", AseDbType.Decimal).Value = Decimal.Parse(locales, System.Globalization.CultureInfo.InvariantCulture)
            cmd.Parameters.Add("@total", AseDbType.Decimal).Value = Decimal.Parse(total, System.Globalization.CultureInfo.InvariantCulture)
            cmd.Parameters.Add("@cajero", AseDbType.VarChar).Value = cajero
            cmd.Parameters.Add("@ofi", AseDbType.Integer).Value = noAgencia
            cmd.Parameters.Add("@secuencia", AseDbType.Integer).Value = secuencia
            cmd.Parameters.Add("@corr", AseDbType.Char).Value = esReverso
            conn.Open()
            reader = cmd.ExecuteReader
            ' Only the single row produced by the batch's final select is read.
            reader.Read()

            Dim n As Integer

            For n = 0 To 2
                ' Convert.ToString turns a NULL column into an empty string instead of failing.
                xCampos(n) = Convert.ToString(reader(n))
            Next

            reader.Close()

            getRuedaData = xCampos

        Catch e As AseException
            Dim msgText As String
            msgText = Trim(e.Message)

            Select Case Trim(msgText)
                Case "[sp_busca_cheque_cliente]  No existe usuario", _
                        "[sp_busca_cheque_cliente]  EL FUNCIONARIO NO POSEE FORMAS DISPONIBLES", _
                        "[sp_busca_cheque_cliente]  CUENTA NO EXISTE", _
                        "[sp_busca_cheque_cliente]  No existe producto", _
                        "[sp_busca_cheque_cliente]  NO EXISTE DESCRIPCION PARA ESTA CIUDAD", _
                        "[sp_busca_cheque_cliente]  Valor debe ser mayor a cero"
                    xCampos(0) = "Error"
                    xCampos(1) = e.Message
                    getRuedaData = xCampos
                    Exit Function

                Case Else
                    ' An exception thrown from this handler is not caught by the next Catch of the
                    ' same Try; it passes to consultaRueda's handler.
                    Throw New Exception(e.StackTrace + ControlChars.CrLf + " " + e.Message)

            End Select

        Catch ex As Exception
            Throw New Exception(ex.StackTrace + ControlChars.CrLf + " " + ex.Message)

        Finally

            ' Each object is disposed only if it was created, since an early failure can leave any
            ' of them unset.
            If Not reader Is Nothing Then
                reader.Dispose()
            End If
            reader = Nothing
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If Not conn Is Nothing Then
                conn.Dispose()
                conn.Close()
            End If
            conn = Nothing

        End Try

    End Function


End Class


Public Class wsTarjeta5B

    ''' <summary>
    ''' Queries the card procedure in consult mode and, when it returns 0, fills product, account,
    ''' name, currency and a sequence into the request, adding a printable summary; otherwise it
    ''' blanks name and currency and reports the procedure's error text.
    ''' </summary>
    Public Shared Function ConsultaTarjeta5B(ByVal jtellerxml As String) As String

        Dim xdoc As New XmlDocument
        Dim conn As New AseConnection(ConfigurationSettings.AppSettings.Get("ConexionTarjeta5B"))
        Dim cmd As New AseCommand
        Dim mesg As String
        Dim Tarjeta As String
        Dim agencia As String
        Dim cajero As String

        ' Parsing and attribute reads happen before the Try, so a malformed request or a missing
        ' attribute raises to the caller instead of producing an error reply.
        xdoc.LoadXml(jtellerxml)
        cmd.Connection = conn
        Dim element As XmlNode = xdoc.ChildNodes.Item(1)
        Tarjeta = Trim(element("NO.-TARJETA-DE-DEBITO").InnerXml)

        agencia = xdoc.ChildNodes(1).Attributes("agencia").InnerText
        ' Only the first four characters of the teller attribute are sent.
        cajero = Mid(xdoc.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)

        Try

            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "cob_atm..sp_atm_tarjeta_caja"

            'parametros de entrada y salida
            cmd.Parameters.Add("ReturnValue", AseDbType.SmallInt)
            cmd.Parameters("ReturnValue").Direction = ParameterDirection.ReturnValue

            'Parametro obligatorios de entrada y salida de la transaccion
            cmd.Parameters.Add("@i_correlativo", AseDbType.BigInt)
            ' The correlative is the current time as a 14-digit yyyyMMddHHmmss number, giving one
            ' value per second.
            cmd.Parameters("@i_correlativo").Value = Now.ToString("yyyyMMddHHmmss")

            'Parametro obligatorios de entrada y salida de la transaccion
            cmd.Parameters.Add("@i_fecha", AseDbType.DateTime)
            cmd.Parameters("@i_fecha").Value = Now

            cmd.Parameters.Add("@i_codigo", AseDbType.VarChar)
            cmd.Parameters("@i_codigo").Value = Tarjeta

            cmd.Parameters.Add("@i_agencia", AseDbType.SmallInt)
            cmd.Parameters("@i_agencia").Value = agencia

            cmd.Parameters.Add("@i_cajero", AseDbType.VarChar)
            cmd.Parameters("@i_cajero").Value = cajero

            cmd.Parameters.Add("@i_modo", AseDbType.Char)
            cmd.Parameters("@i_modo").Value = "C" 'consulta le pasamos como parametro C

            cmd.Parameters.Add("@o_nombre_tarjeta", AseDbType.VarChar)
            cmd.Parameters("@o_nombre_tarjeta").Direction = ParameterDirection.Output

            cmd.Parameters.Add("@o_fecha_expira", AseDbType.DateTime)
            cmd.Parameters("@o_fecha_expira").Direction = ParameterDirection.Output

            cmd.Parameters.Add("@o_moneda", AseDbType.TinyInt)
            cmd.Parameters("@o_moneda").Direction = ParameterDirection.Output

            cmd.Parameters.Add("@o_producto", AseDbType.TinyInt)
            cmd.Parameters("@o_producto").Direction = ParameterDirection.Output

            cmd.Parameters.Add("@o_cuenta", AseDbType.VarChar)
            cmd.Parameters("@o_cuenta").Direction = ParameterDirection.Output

            cmd.Parameters.Add("@o_nombre_cuenta", AseDbType.VarChar)
            cmd.Parameters("@o_nombre_cuenta").Direction = ParameterDirection.Output

            cmd.Parameters.Add("@o_cerror", AseDbType.VarChar)
            cmd.Parameters("@o_cerror").Direction = ParameterDirection.Output

            conn.Open()
            cmd.Connection = conn
            cmd.ExecuteNonQuery()

            ' A return value of 0 is the success path; anything else is reported with the text in
            ' @o_cerror.
            If cmd.Parameters("ReturnValue").Value = 0 Then
                xdoc.ChildNodes.Item(1)("PRODUCTOC").InnerXml = cmd.Parameters("@o_producto").Value
                xdoc.ChildNodes.Item(1)("QN10-NO.-DE-CUENTA").InnerXml = cmd.Parameters("@o_cuenta").Value
                ' The account name is cut to at most 40 characters for NOMBRE, while the printed
                ' summary keeps the full name.
                xdoc.ChildNodes.Item(1)("NOMBRE").InnerXml = Mid(cmd.Parameters("@o_nombre_cuenta").Value, 1, 40)
                xdoc.ChildNodes.Item(1)("MONEDA").InnerXml = cmd.Parameters("@o_moneda").Value
                ' Characters 5 to 14 of the correlative drop the four-digit year, leaving
                ' MMddHHmmss as a ten-digit sequence.
                xdoc.ChildNodes.Item(1)("SECUENCIA").InnerXml = Mid(cmd.Parameters("@i_correlativo").Value, 5, 10)

                ' PRINTS
                mesg = "Numero tarjeta: " & cmd.Parameters("@i_codigo").Value & vbCrLf & _
                        "Nombre tarjeta: " & cmd.Parameters("@o_nombre_tarjeta").Value & vbCrLf & _
                        "Numero cuenta: " & cmd.Parameters("@o_cuenta").Value & vbCrLf & _
                        "Nombre cuenta: " & cmd.Parameters("@o_nombre_cuenta").Value

                jTellerCommon.addJTellerNodes(xdoc, 0, "", "S", mesg)

            Else
                xdoc.ChildNodes.Item(1)("NOMBRE").InnerXml = " " 'no hay nombre
                xdoc.ChildNodes.Item(1)("MONEDA").InnerXml = " "
                jTellerCommon.addJTellerNodes(xdoc, 1, cmd.Parameters("@o_cerror").Value, "N", "0")

            End If

            Return xdoc.OuterXml
        Catch ex As Exception

            jTellerCommon.addJTellerNodes(xdoc, 1, ex.Message, "N", "0")

            Return xdoc.OuterXml
        Finally
            ' cmd and conn are created before the Try, so both can be released here without
            ' checks.
            cmd.Dispose()
            conn.Close()
            conn = Nothing

        End Try
    End Function
End Class
