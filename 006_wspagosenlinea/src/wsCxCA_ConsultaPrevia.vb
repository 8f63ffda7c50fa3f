' Answers payment lookups sent by a teller application as an XML string: each public function
' loads the request, reads a cause code and a lookup key from the second top-level node, and
' rejects causes it does not serve. Valid requests query a Sybase ASE database, opened from the
' "SybaseCxCA" application setting, either through a stored procedure with output parameters or
' through a text command read with a data reader. The results are written back into the request's
' own elements, and a status block is appended through jTellerCommon.addJTellerNodes: "S" with a
' summary message on success, or "1"/"N" for invalid causes, unknown keys and exceptions. The
' whole document is returned as InnerXml. Each call creates, opens and disposes its own connection
' in its Finally block and keeps no state between calls; the only call between members is AltaMira
' formatting instalment dates through the private FechaCuota.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Sybase.Data.AseClient

''' <summary>
''' Holds only Shared functions and no fields, so concurrent calls share nothing but the
''' configuration setting they read. Every public function takes the raw request string and returns
''' a string built from the same document, on success and on failure alike.
''' </summary>
Public Class wsCxCA_ConsultaPrevia

#Region "Consulta de Proveedores COBANbn"

    ''' <summary>
    ''' Accepts only cause 418 and looks up CODIGO-DE-FAMILIA through a stored procedure. On success
    ''' it fills NOMBRE, MONTO and the CEROS fields and appends a success block. On an unknown
    ''' family, invalid cause or any exception it appends an error block instead. In every case it
    ''' returns the request document rather than throwing.
    ''' </summary>
    Public Shared Function ColegioMontanoOtrosServicios(ByVal jTellerXML As String) As String

        ' The connection is built before parsing but opened only inside the cause branch, so
        ' requests with an invalid cause never reach the database.
        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode

        Dim strNombre As String = String.Empty

        Dim oCommand As New AseCommand
        Dim strLog As String = String.Empty
        Dim strCodigo As String
        Try
            jXML.LoadXml(jTellerXML)
            ' Index 1 is the second top-level node. When the request starts with an XML
            ' declaration, that node is the root element. If there is no such node, jnodo is
            ' Nothing, and the next member access throws into the Catch below, which returns an
            ' error block.
            jnodo = jXML.ChildNodes.Item(1)

            ' Item returns Nothing when the element is absent. Reading InnerText then throws a
            ' NullReferenceException, which the Catch turns into an error reply carrying the
            ' exception message. Trim lets a padded value such as " 418 " still match.
            strCodigo = jnodo.Item("CAUSA-COBROXCTA-AJENA-WS-MONTANO-OTROS-S").InnerText.Trim

            ' The string comparison is exact after the trim. A value like "0418" fails and falls
            ' to the invalid-cause branch.
            If strCodigo = "418" Then

                'Variables para el Procedimiento almacenado 
                Dim p_CodFamilia As AseParameter
                Dim p_Codoperacion As AseParameter

                Dim p_Nombres As AseParameter
                Dim p_Total_Pagar As AseParameter

                strLog = jnodo.Item("CODIGO-DE-FAMILIA").InnerText.Trim
                ' The family code is sent as VarChar(20), and any longer text is left to the
                ' provider. The same key is echoed in the success message.
                p_CodFamilia = New AseParameter("@i_CodFamilia", AseDbType.VarChar, 20)
                p_CodFamilia.Direction = ParameterDirection.Input
                p_CodFamilia.Value = strLog

                ' The cause code itself goes to the procedure as a three-character operation code.
                ' The same procedure serves both ColegioMontano functions, and this value is what
                ' tells their requests apart.
                p_Codoperacion = New AseParameter("@i_CodOperacion", AseDbType.VarChar, 3)
                p_Codoperacion.Direction = ParameterDirection.Input
                p_Codoperacion.Value = strCodigo

                ' Only these two outputs are read back. Together they decide whether the family
                ' exists: a name of up to 100 characters and a Money total.
                p_Nombres = New AseParameter("@o_Nombres", AseDbType.VarChar, 100)
                p_Nombres.Direction = ParameterDirection.Output
                p_Total_Pagar = New AseParameter("@o_Total_Pagar", AseDbType.Money)
                p_Total_Pagar.Direction = ParameterDirection.Output

                With oCommand
                    .Connection = DataContext
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "cob_dramerix..sp_bn_cons_ColegioMontano"
                    .Parameters.Clear()
                    .Parameters.Add(p_CodFamilia)
                    .Parameters.Add(p_Codoperacion)
                    .Parameters.Add(p_Nombres)
                    .Parameters.Add(p_Total_Pagar)
                End With

                ' The connection must be assigned to the command before this call. ExecuteNonQuery
                ' returns no rows here; its effect is to fill the Value of each output parameter,
                ' which the checks below read.
                oCommand.Connection.Open()
                oCommand.ExecuteNonQuery()

                ' And, not AndAlso, so both sides are always evaluated. The family counts as
                ' missing only when both name and total come back null. A null in just one of them
                ' continues to the success path.
                If IsDBNull(p_Nombres.Value) And IsDBNull(p_Total_Pagar.Value) Then
                    jnodo.Item("NOMBRE").InnerXml = " "
                    jTellerCommon.addJTellerNodes(jXML, "1", "Código de familia ingresado no existe" & vbNewLine & "Favor verifique.", "N", "*")
                    Return jXML.InnerXml
                End If

                'Pagos de otros Servicios
                strNombre = p_Nombres.Value.ToString.PadRight(20, " ").Substring(0, 20).Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u").Replace("ñ", "n").Replace("Ñ", "N")
                ' The name was first padded with spaces and cut to exactly 20 characters. Then
                ' lowercase accented vowels, ñ and Ñ were folded to plain letters. For example,
                ' "José Pérez" (10 characters) becomes "Jose Perez" followed by 10 spaces, and a
                ' 25-character name keeps only its first 20. InnerText escapes any markup
                ' characters in the name.
                jnodo.Item("NOMBRE").InnerText = strNombre
                ' The Money output is converted implicitly to text. Assigning it through InnerXml
                ' means the text is parsed as markup, which a plain number passes unchanged.
                jnodo.Item("MONTO").InnerXml = p_Total_Pagar.Value
                ' The CEROS fields are forced to "0" only on the success path. The not-found
                ' branch above blanks NOMBRE and leaves them as the request sent them.
                jnodo.Item("CEROS").InnerXml = "0"
                jnodo.Item("CEROS1").InnerXml = "0"
                jnodo.Item("CEROS2").InnerXml = "0"
                jnodo.Item("CEROS3").InnerXml = "0"
                jnodo.Item("CEROS4").InnerXml = "0"

                ' For the summary, the padded name is trimmed and uppercased, apostrophes and
                ' ampersands become spaces, and Ñ is removed; at most 30 characters are kept.
                ' Example: "O'Neil & Hijos" becomes "O NEIL   HIJOS". The family code is shown
                ' exactly as trimmed from the request.
                Dim strMensaje = "Numero de familia: " + strLog + vbNewLine + "Nombre: " + Mid(strNombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", ""), 1, 30)
                ' Success uses the argument pattern 0, "", "S" plus the summary. Failures
                ' elsewhere pass "1" with a reason and "N".
                jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

            Else
                ' The Return below still runs the Finally. At that point the command has no
                ' connection assigned, so the Finally only disposes the objects.
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

        Catch ex As Exception
            ' Unexpected errors are reported with the exception text and "0" as the last argument,
            ' while business rejections pass "*". A caller can tell the two apart by that
            ' argument.
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            ' oCommand.Connection is Nothing whenever the code left before the With block: on an
            ' invalid cause, or when parsing failed. The Nothing test keeps the Finally from
            ' throwing in those cases.
            If Not oCommand.Connection Is Nothing AndAlso oCommand.Connection.State = ConnectionState.Open Then
                oCommand.Connection.Close()
            End If
            oCommand.Dispose()
            ' The connection is disposed separately because it is created unconditionally at the
            ' top, even on paths where it was never attached to the command.
            DataContext.Dispose()
        End Try

        ' Reached only from the success path. The early Returns inside the Try compute their value
        ' before the Finally runs.
        Return jXML.InnerXml
    End Function

    ''' <summary>
    ''' Identical in flow to ColegioMontanoOtrosServicios, but it reads its own cause element and
    ''' accepts only 419. It calls the same stored procedure, with 419 as the operation code.
    ''' </summary>
    Public Shared Function ColegioMontanoColegiatura(ByVal jTellerXML As String) As String

        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode

        Dim strNombre As String = String.Empty

        Dim oCommand As New AseCommand
        Dim strLog As String = String.Empty
        Dim strCodigo As String
        Try
            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)

            ' The cause element name differs from the other Montano function. A request built for
            ' one fails here with a NullReferenceException reported through the Catch, not with
            ' the invalid-cause message.
            strCodigo = jnodo.Item("CAUSA-COBROXCTA-AJENA-WS-MONTANO-COLEGIA").InnerText.Trim

            If strCodigo = "419" Then

                'Variables para el Procedimiento almacenado 
                Dim p_CodFamilia As AseParameter
                Dim p_Codoperacion As AseParameter

                Dim p_Nombres As AseParameter
                Dim p_Total_Pagar As AseParameter

                strLog = jnodo.Item("CODIGO-DE-FAMILIA").InnerText.Trim
                p_CodFamilia = New AseParameter("@i_CodFamilia", AseDbType.VarChar, 20)
                p_CodFamilia.Direction = ParameterDirection.Input
                p_CodFamilia.Value = strLog

                p_Codoperacion = New AseParameter("@i_CodOperacion", AseDbType.VarChar, 3)
                p_Codoperacion.Direction = ParameterDirection.Input
                ' Passing strCodigo, here always "419", is what makes the shared procedure answer
                ' for this service and not the 418 one.
                p_Codoperacion.Value = strCodigo

                p_Nombres = New AseParameter("@o_Nombres", AseDbType.VarChar, 100)
                p_Nombres.Direction = ParameterDirection.Output
                p_Total_Pagar = New AseParameter("@o_Total_Pagar", AseDbType.Money)
                p_Total_Pagar.Direction = ParameterDirection.Output

                With oCommand
                    .Connection = DataContext
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "cob_dramerix..sp_bn_cons_ColegioMontano"
                    .Parameters.Clear()
                    .Parameters.Add(p_CodFamilia)
                    .Parameters.Add(p_Codoperacion)
                    .Parameters.Add(p_Nombres)
                    .Parameters.Add(p_Total_Pagar)
                End With

                oCommand.Connection.Open()
                oCommand.ExecuteNonQuery()

                ' Both outputs null means the family was not found for this operation code. A
                ' family known only under 418 would be reported missing here.
                If IsDBNull(p_Nombres.Value) And IsDBNull(p_Total_Pagar.Value) Then
                    jnodo.Item("NOMBRE").InnerXml = " "
                    jTellerCommon.addJTellerNodes(jXML, "1", "Código de familia ingresado no existe" & vbNewLine & "Favor verifique.", "N", "*")
                    Return jXML.InnerXml
                End If

                'Pagos de otros Servicios
                strNombre = p_Nombres.Value.ToString.PadRight(20, " ").Substring(0, 20).Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u").Replace("ñ", "n").Replace("Ñ", "N")
                jnodo.Item("NOMBRE").InnerText = strNombre
                ' The total written to MONTO comes straight from the Money output and is converted
                ' to text implicitly.
                jnodo.Item("MONTO").InnerXml = p_Total_Pagar.Value
                jnodo.Item("CEROS").InnerXml = "0"
                jnodo.Item("CEROS1").InnerXml = "0"
                jnodo.Item("CEROS2").InnerXml = "0"
                jnodo.Item("CEROS3").InnerXml = "0"
                jnodo.Item("CEROS4").InnerXml = "0"

                Dim strMensaje = "Numero de familia: " + strLog + vbNewLine + "Nombre: " + Mid(strNombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", ""), 1, 30)
                jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

            Else
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If Not oCommand.Connection Is Nothing AndAlso oCommand.Connection.State = ConnectionState.Open Then
                oCommand.Connection.Close()
            End If
            oCommand.Dispose()
            DataContext.Dispose()
        End Try

        Return jXML.InnerXml
    End Function

    ''' <summary>
    ''' Accepts cause 408 and looks up a loan by NO.-PRESTAMO through a stored procedure that takes
    ''' only the loan number, with no operation code. On success it fills NOMBRE-DEUDOR and TOTAL,
    ''' zeroes the CEROS fields and reports the debtor name.
    ''' </summary>
    Public Shared Function FinacieraSanMiguel(ByVal jTellerXML As String) As String

        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode

        Dim strNombre As String = String.Empty

        Dim oCommand As New AseCommand
        Dim strLog As String = String.Empty
        Dim strCodigo As String
        Try
            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)

            strCodigo = jnodo.Item("CAUSA-COBROXCTA-AJENA-WS-FINAN-SN-MIGUEL").InnerText.Trim

            If strCodigo = "408" Then

                'Variables para el Procedimiento almacenado 
                Dim p_Noprestamo As AseParameter
                Dim p_Nombres As AseParameter
                Dim p_Total_Pagar As AseParameter

                strLog = jnodo.Item("NO.-PRESTAMO").InnerText.Trim
                ' The loan number is sent as VarChar(30), wider than the 20 used for family codes
                ' elsewhere in this class.
                p_Noprestamo = New AseParameter("@i_Noprestamo", AseDbType.VarChar, 30)
                p_Noprestamo.Direction = ParameterDirection.Input
                p_Noprestamo.Value = strLog

                p_Nombres = New AseParameter("@o_Nombres", AseDbType.VarChar, 100)
                p_Nombres.Direction = ParameterDirection.Output
                p_Total_Pagar = New AseParameter("@o_Total_Pagar", AseDbType.Money)
                p_Total_Pagar.Direction = ParameterDirection.Output

                With oCommand
                    .Connection = DataContext
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "cob_dramerix..sp_bn_cons_FinacieraSanMiguel"
                    .Parameters.Clear()
                    .Parameters.Add(p_Noprestamo)
                    .Parameters.Add(p_Nombres)
                    .Parameters.Add(p_Total_Pagar)
                End With

                oCommand.Connection.Open()
                oCommand.ExecuteNonQuery()

                ' Not found only when both the debtor name and the total are null, the same test
                ' the family lookups use.
                If IsDBNull(p_Nombres.Value) And IsDBNull(p_Total_Pagar.Value) Then
                    jnodo.Item("NOMBRE-DEUDOR").InnerXml = " "
                    jTellerCommon.addJTellerNodes(jXML, "1", "Numero de préstamo ingresado no existe." & vbNewLine & "Favor verifique.", "N", "*")
                    Return jXML.InnerXml
                End If

                'Pagos de otros Servicios
                strNombre = p_Nombres.Value.ToString.PadRight(20, " ").Substring(0, 20).Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u").Replace("ñ", "n").Replace("Ñ", "N")

                ' The debtor name gets the same 20-character padding and accent folding as the
                ' family lookups. Longer names are cut before they reach the document.
                jnodo.Item("NOMBRE-DEUDOR").InnerText = strNombre
                jnodo.Item("TOTAL").InnerXml = p_Total_Pagar.Value
                jnodo.Item("CEROS").InnerXml = "0"
                jnodo.Item("CEROS1").InnerXml = "0"
                jnodo.Item("CEROS2").InnerXml = "0"
                jnodo.Item("CEROS3").InnerXml = "0"
                jnodo.Item("CEROS4").InnerXml = "0"

                ' The summary labels the key as a loan number. It shows the trimmed request value
                ' and at most 30 characters of the cleaned name.
                Dim strMensaje = "Numero de préstamo: " + strLog + vbNewLine + "Nombre Deudor: " + Mid(strNombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", ""), 1, 30)
                jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)


            Else
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If Not oCommand.Connection Is Nothing AndAlso oCommand.Connection.State = ConnectionState.Open Then
                oCommand.Connection.Close()
            End If
            oCommand.Dispose()
            DataContext.Dispose()
        End Try

        Return jXML.InnerXml
    End Function

    ''' <summary>
    ''' Same request shape and result fields as FinacieraSanMiguel: the loan key NO.-PRESTAMO,
    ''' NOMBRE-DEUDOR and TOTAL. It accepts cause 409 instead and calls a different stored
    ''' procedure.
    ''' </summary>
    Public Shared Function ArrendamientosSanMiguel(ByVal jTellerXML As String) As String

        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode

        Dim strNombre As String = String.Empty

        Dim oCommand As New AseCommand
        Dim strLog As String = String.Empty
        Dim strCodigo As String
        Try
            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)

            ' The cause element name is specific to this service. Requests for 408 carry a
            ' different element and fail here through the Catch.
            strCodigo = jnodo.Item("CAUSA-COBROXCTA-AJENA-WS-ARRE-INV-SN-MIG").InnerText.Trim

            If strCodigo = "409" Then

                'Variables para el Procedimiento almacenado 
                Dim p_Noprestamo As AseParameter
                Dim p_Nombres As AseParameter
                Dim p_Total_Pagar As AseParameter

                strLog = jnodo.Item("NO.-PRESTAMO").InnerText.Trim
                p_Noprestamo = New AseParameter("@i_Noprestamo", AseDbType.VarChar, 30)
                p_Noprestamo.Direction = ParameterDirection.Input
                p_Noprestamo.Value = strLog

                p_Nombres = New AseParameter("@o_Nombres", AseDbType.VarChar, 100)
                p_Nombres.Direction = ParameterDirection.Output
                p_Total_Pagar = New AseParameter("@o_Total_Pagar", AseDbType.Money)
                p_Total_Pagar.Direction = ParameterDirection.Output

                With oCommand
                    .Connection = DataContext
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "cob_dramerix..sp_bn_cons_ArrendamientosSanMiguel"
                    .Parameters.Clear()
                    .Parameters.Add(p_Noprestamo)
                    .Parameters.Add(p_Nombres)
                    .Parameters.Add(p_Total_Pagar)
                End With

                oCommand.Connection.Open()
                oCommand.ExecuteNonQuery()

                If IsDBNull(p_Nombres.Value) And IsDBNull(p_Total_Pagar.Value) Then
                    jnodo.Item("NOMBRE-DEUDOR").InnerXml = " "
                    jTellerCommon.addJTellerNodes(jXML, "1", "Numero de préstamo ingresado no existe." & vbNewLine & "Favor verifique.", "N", "*")
                    Return jXML.InnerXml
                End If

                'Pagos de otros Servicios
                strNombre = p_Nombres.Value.ToString.PadRight(20, " ").Substring(0, 20).Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u").Replace("ñ", "n").Replace("Ñ", "N")

                jnodo.Item("NOMBRE-DEUDOR").InnerText = strNombre
                ' TOTAL is filled from the Money output, and CEROS through CEROS4 are reset to "0"
                ' for the response.
                jnodo.Item("TOTAL").InnerXml = p_Total_Pagar.Value
                jnodo.Item("CEROS").InnerXml = "0"
                jnodo.Item("CEROS1").InnerXml = "0"
                jnodo.Item("CEROS2").InnerXml = "0"
                jnodo.Item("CEROS3").InnerXml = "0"
                jnodo.Item("CEROS4").InnerXml = "0"

                Dim strMensaje = "Numero de préstamo: " + strLog + vbNewLine + "Nombre Deudor: " + Mid(strNombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", ""), 1, 30)
                jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)


            Else
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If Not oCommand.Connection Is Nothing AndAlso oCommand.Connection.State = ConnectionState.Open Then
                oCommand.Connection.Close()
            End If
            oCommand.Dispose()
            DataContext.Dispose()
        End Try

        Return jXML.InnerXml
    End Function

    ''' <summary>
    ''' Accepts cause 393 and looks up a user code. Besides name and total, it returns an operator,
    ''' a previous balance and monthly charges, and writes them to their own elements. Only CEROS
    ''' and CEROS4 are zeroed, unlike the four or five CEROS fields of the other procedure lookups.
    ''' </summary>
    Public Shared Function ServiciosInnovadores(ByVal jTellerXML As String) As String


        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode

        Dim strNombre As String = String.Empty

        Dim oCommand As New AseCommand
        Dim strLog As String = String.Empty
        Dim strCodigo As String
        Dim strMensaje As String
        Try
            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)

            ' FncConsultaInstiTurisoAviacion reads this same element name. The cause value (393
            ' here, 389 there) is what keeps the two services' requests apart.
            strCodigo = jnodo.Item("CAUSA-COBRO-X-CTA-AJENA--WS-").InnerText.Trim

            If strCodigo = "393" Then

                'Variables para el Procedimiento almacenado 
                Dim p_CodigoUsuario As AseParameter
                Dim p_Nombres As AseParameter
                Dim p_Operador As AseParameter
                Dim p_SaldoAnterior As AseParameter
                Dim p_CargosMes As AseParameter
                Dim p_Total_Pagar As AseParameter

                ' Unlike the other lookups, the user code is not trimmed, so leading or trailing
                ' spaces are passed to the procedure as part of the key.
                strLog = jnodo.Item("CODIGO-DE-USUARIO").InnerText
                p_CodigoUsuario = New AseParameter("@i_CodigoUsuario", AseDbType.VarChar, 20)
                p_CodigoUsuario.Direction = ParameterDirection.Input
                p_CodigoUsuario.Value = strLog

                p_Nombres = New AseParameter("@o_Nombres", AseDbType.VarChar, 100)
                p_Nombres.Direction = ParameterDirection.Output
                ' Operator, previous balance and monthly charges come back as VarChar(80) strings,
                ' not Money. Only the total is typed as money.
                p_Operador = New AseParameter("@o_Operador", AseDbType.VarChar, 80)
                p_Operador.Direction = ParameterDirection.Output
                p_SaldoAnterior = New AseParameter("@o_SaldoAnterior", AseDbType.VarChar, 80)
                p_SaldoAnterior.Direction = ParameterDirection.Output
                p_CargosMes = New AseParameter("@o_CargosMes", AseDbType.VarChar, 80)
                p_CargosMes.Direction = ParameterDirection.Output
                p_Total_Pagar = New AseParameter("@o_Total_Pagar", AseDbType.Money)
                p_Total_Pagar.Direction = ParameterDirection.Output

                With oCommand
                    .Connection = DataContext
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "cob_dramerix..sp_bn_cons_ServiciosInnovadores"
                    .Parameters.Clear()
                    .Parameters.Add(p_CodigoUsuario)
                    .Parameters.Add(p_Nombres)
                    .Parameters.Add(p_Operador)
                    .Parameters.Add(p_SaldoAnterior)
                    .Parameters.Add(p_CargosMes)
                    .Parameters.Add(p_Total_Pagar)
                End With

                oCommand.Connection.Open()
                oCommand.ExecuteNonQuery()

                ' The user counts as missing only when both name and total are null. The element
                ' name NOMBRE-DE-USAURIO must match the request exactly as spelled.
                If IsDBNull(p_Nombres.Value) And IsDBNull(p_Total_Pagar.Value) Then
                    jnodo.Item("NOMBRE-DE-USAURIO").InnerXml = " "
                    jTellerCommon.addJTellerNodes(jXML, "1", "Codigo de usuario ingresado no existe." & vbNewLine & "Favor verifique.", "N", "*")
                    Return jXML.InnerXml
                End If

                'Pagos 
                strNombre = p_Nombres.Value.ToString.PadRight(20, " ").Substring(0, 20).Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u").Replace("ñ", "n").Replace("Ñ", "N")

                jnodo.Item("NOMBRE-DE-USAURIO").InnerText = strNombre
                ' The operator is trimmed and accent-folded but not padded. It is assigned through
                ' InnerXml, so its text is parsed as markup rather than escaped like the name.
                jnodo.Item("OPERADOR").InnerXml = p_Operador.Value.ToString.Trim.Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u").Replace("ñ", "n").Replace("Ñ", "N")
                ' The balance and charges strings are placed as returned by the procedure, parsed
                ' through InnerXml.
                jnodo.Item("SALDO-ANTERIOR").InnerXml = p_SaldoAnterior.Value
                jnodo.Item("CARGOS-DEL-MES").InnerXml = p_CargosMes.Value
                jnodo.Item("MONTO-TOTAL").InnerXml = p_Total_Pagar.Value
                jnodo.Item("CEROS").InnerXml = "0"
                jnodo.Item("CEROS4").InnerXml = "0"

                strMensaje = "Codigo Usuario: " + strLog + vbNewLine + "Nombre Usuario: " + Mid(strNombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", ""), 1, 30)
                jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

            Else
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If Not oCommand.Connection Is Nothing AndAlso oCommand.Connection.State = ConnectionState.Open Then
                oCommand.Connection.Close()
            End If
            oCommand.Dispose()
            DataContext.Dispose()
        End Try

        Return jXML.InnerXml

    End Function

    ''' <summary>
    ''' Accepts cause 385 and looks up a student code with a text command executed through a data
    ''' reader. It fills first names, surnames, grade, section, last month paid and total from the
    ''' first row returned.
    ''' </summary>
    Public Shared Function FncConsutalBressani(ByVal jTellerXML As String) As String

        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode
        Dim strTmp As String
        Dim strCodigo As String
        Dim strTipoServicio As String

        Dim strNombre As String = String.Empty
        Dim strApellidos As String = String.Empty
        Try

            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)
            strTipoServicio = jnodo.Item("CAUSA-COBRO-X-CTA-AJENA-BRESSANI").InnerText.Trim
            ' CEROS2 and CEROS3 are blanked before the cause check. Every response after a
            ' successful parse, including the invalid-cause one, carries them as a single space.
            jnodo.Item("CEROS2").InnerXml = " "
            jnodo.Item("CEROS3").InnerXml = " "


            If strTipoServicio = "385" Then
                Dim drResultados As AseDataReader
                strCodigo = jnodo.Item("CODIGO-DEL-ALUMNO").InnerText.Trim
                ' Quotes in the code are doubled so the value stays one string literal inside the
                ' exec text. For example, the code A'1 is sent as 'A''1'.
                strTmp = "exec cob_remesas..sp_consulta_alumnos '" & strCodigo.Replace("'", "''") & "'"
                DataContext.Open()
                DataCommand = New AseCommand(strTmp, DataContext)
                ' The command may run for at most 15 seconds. A CommandType of 1 is
                ' CommandType.Text, so the exec string is sent as written.
                DataCommand.CommandTimeout = 15
                DataCommand.CommandType = 1
                drResultados = DataCommand.ExecuteReader

                ' HasRows is checked before Read. An unknown code blanks both name fields and
                ' returns with an error block without reading.
                If Not drResultados.HasRows Then
                    jnodo.Item("NOMBRE--20-").InnerXml = " "
                    jnodo.Item("APELLIDOS--20-").InnerXml = " "
                    jTellerCommon.addJTellerNodes(jXML, "1", "Codigo de alumno ingresado no existe." & vbNewLine & "Favor verifique.", "N", "*")
                    Return jXML.InnerXml
                End If
                ' Only the first row is read. Any further rows from the procedure are ignored.
                drResultados.Read()

                ' Names are trimmed and only lowercase accented vowels are folded. Uppercase
                ' accented letters and ñ stay in the text, unlike the procedure lookups, which
                ' also fold ñ.
                strNombre = drResultados.Item("Nombres").ToString.Trim.Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u")
                strApellidos = drResultados.Item("Apellidos").ToString.Trim.Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u")

                ' First names go in through InnerText, which escapes markup. Surnames go in
                ' through InnerXml, which parses the text as markup.
                jnodo.Item("NOMBRE--20-").InnerText = strNombre
                jnodo.Item("APELLIDOS--20-").InnerXml = strApellidos

                ' Reader values are Objects converted implicitly to text. A database null in these
                ' columns does not convert to a string and ends in the Catch.
                jnodo.Item("GRADO").InnerXml = drResultados.Item("Grado")
                jnodo.Item("SECCION").InnerXml = drResultados.Item("Seccion")
                jnodo.Item("ULTIMO-MES-PAGADO").InnerXml = drResultados.Item("UltimoMes")
                jnodo.Item("TOTAL").InnerXml = drResultados.Item("SaldoPagar")

                ' The summary adds the amount due as the reader returns it, with no rounding or
                ' formatting.
                Dim strMensaje = "Codigo Alumno: " + strCodigo + vbNewLine + "Nombre Alumno: " + Mid(strNombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", ""), 1, 30) + vbNewLine + "Valor: " & drResultados.Item("SaldoPagar")
                jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

            Else
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            ' Connection and command are checked separately. The command exists only when the
            ' cause branch ran, and the connection is open only after DataContext.Open succeeded.
            If DataContext.State = ConnectionState.Open Then
                DataContext.Close()
            End If
            If Not DataCommand Is Nothing Then
                DataCommand.Dispose()
                DataCommand = Nothing
            End If
            DataContext.Dispose()
            DataContext = Nothing
        End Try

        Return jXML.InnerXml
    End Function

    ''' <summary>
    ''' Accepts cause 367 and looks up a student by a numeric code. It fills name, grade, month and
    ''' total from the first row returned, and sets CEROS to "0".
    ''' </summary>
    Public Shared Function FncConsultaUnaVidaFeliz(ByVal jTellerXML As String) As String
        'Matricula
        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode
        Dim strTmp As String
        Dim strCodigo As Integer
        Dim strTipoServicio As String

        Dim strNombre As String = String.Empty
        Try

            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)
            strTipoServicio = jnodo.Item("CAUSA-COBRO-X-CTA-AJENA-COL.-VIDA-FELIZ").InnerText.Trim

            If strTipoServicio = "367" Then
                Dim drResultados As AseDataReader
                ' The code must parse as an integer: "00123" becomes 123, and text such as "12a"
                ' throws InvalidCastException into the Catch. The summary later shows the parsed
                ' number, so leading zeros from the request disappear.
                strCodigo = CInt(jnodo.Item("CODIGO-DEL-ALUMNO").InnerText.Trim)
                ' Because the key is an Integer, it is appended without quotes: code 123 gives
                ' "exec cob_remesas..sp_consulta_unavidafeliz 123".
                strTmp = "exec cob_remesas..sp_consulta_unavidafeliz " + strCodigo.ToString
                DataContext.Open()
                DataCommand = New AseCommand(strTmp, DataContext)
                DataCommand.CommandTimeout = 15
                DataCommand.CommandType = 1
                drResultados = DataCommand.ExecuteReader

                If Not drResultados.HasRows Then
                    jnodo.Item("NOMBRE-DEL-ALUMNO").InnerXml = " "
                    jTellerCommon.addJTellerNodes(jXML, "1", "Codigo de alumno ingresado no existe." & vbNewLine & "Favor verifique.", "N", "*")
                    Return jXML.InnerXml
                End If
                drResultados.Read()

                strNombre = drResultados.Item("Nombres").ToString.Trim.Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u")

                jnodo.Item("NOMBRE-DEL-ALUMNO").InnerText = strNombre

                jnodo.Item("GRADO").InnerXml = drResultados.Item("Grado")
                jnodo.Item("MES").InnerXml = drResultados.Item("UltimoMes")
                jnodo.Item("MONTO-TOTAL").InnerXml = drResultados.Item("SaldoPagar")
                ' The Double 0.0 converts to the text "0".
                jnodo.Item("CEROS").InnerXml = 0.0
                Dim strMensaje = "Codigo Alumno: " + CStr(strCodigo) + vbNewLine + "Nombre Alumno: " + Mid(strNombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", ""), 1, 30)
                jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

                ' This success path returns inside the Try. The value is taken before the Finally
                ' closes the connection.
                Return jXML.InnerXml
            Else
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If DataContext.State = ConnectionState.Open Then
                DataContext.Close()
            End If
            If Not DataCommand Is Nothing Then
                DataCommand.Dispose()
                DataCommand = Nothing
            End If
            DataContext.Dispose()
            DataContext = Nothing
        End Try
        Return jXML.InnerXml
    End Function

    ''' <summary>
    ''' Accepts cause 196 and looks up an IPU identifier. It rewrites that identifier and the name
    ''' from the first row returned, fills amount fields, and resets a block of payment fields to
    ''' zero.
    ''' </summary>
    Public Shared Function FncConsultaCarreraCoban(ByVal jTellerXML As String) As String
        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode
        Dim strTmp As String
        Dim strTipoServicio As String

        Dim strNombre As String = String.Empty
        Dim strCodigoIPU As String = String.Empty
        Try

            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)
            strTipoServicio = jnodo.Item("CAUSA-COBRO-X-CTA-AJENA-CARRERA-COBAN").InnerText.Trim

            If strTipoServicio = "196" Then
                Dim drResultados As AseDataReader
                strCodigoIPU = jnodo.Item("IPU-IDENTIFICADOR").InnerText.Trim
                ' CStr leaves the string unchanged. Quotes are doubled so the identifier stays one
                ' literal in the exec text.
                strTmp = "exec cob_remesas..sp_consulta_carreracoban '" & CStr(strCodigoIPU).Replace("'", "''") & "'"
                DataContext.Open()
                DataCommand = New AseCommand(strTmp, DataContext)
                DataCommand.CommandTimeout = 15
                DataCommand.CommandType = 1
                drResultados = DataCommand.ExecuteReader

                If Not drResultados.HasRows Then
                    jnodo.Item("NOMBRE--20-").InnerXml = " "
                    jTellerCommon.addJTellerNodes(jXML, "1", "Codigo IPU ingresado no existe." & vbNewLine & "Favor verifique.", "N", "*")
                    Return jXML.InnerXml
                End If
                drResultados.Read()

                strNombre = drResultados.Item("Nombres").ToString.Trim.Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u")
                ' The name gets a second pass that uppercases it, turns apostrophes and ampersands
                ' into spaces and maps Ñ to N. For example, "Peña O'Brien" becomes "PENA O BRIEN".
                ' Only lowercase accented vowels were folded in the first pass.
                strNombre = strNombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", "N")

                jnodo.Item("NOMBRE--20-").InnerText = strNombre

                ' The identifier element is overwritten with CodigoIPU from the database, so the
                ' response carries the stored form of the key, not the typed one.
                jnodo.Item("IPU-IDENTIFICADOR").InnerXml = drResultados.Item("CodigoIPU")
                jnodo.Item("IPU").InnerXml = drResultados.Item("IPU")
                jnodo.Item("MONTO-TOTAL").InnerXml = drResultados.Item("SaldoPagar")
                ' Boleta, phone, sequence and every payment-method and total field are reset. The
                ' integer 0 and the Double 0.0 both convert to "0".
                jnodo.Item("NO.-DE-BOLETA").InnerXml = 0
                jnodo.Item("TELEFONO").InnerXml = 0
                jnodo.Item("CEROS2").InnerXml = 0.0
                jnodo.Item("CEROS3").InnerXml = 0.0
                jnodo.Item("EFECTIVO").InnerXml = 0.0
                jnodo.Item("CHEQUE-PROPIO").InnerXml = 0.0
                jnodo.Item("CHEQUES-O-BANCOS").InnerXml = 0.0
                jnodo.Item("CHEQUES-DEL-EXTERIOR").InnerXml = 0.0
                jnodo.Item("TOTAL").InnerXml = 0.0
                jnodo.Item("EFECTIVO-ELECTRONICO").InnerXml = 0.0
                jnodo.Item("SECUENCIA").InnerXml = 0
                ' The name is already uppercased and cleaned, so repeating the cleanup only
                ' applies the 30-character limit.
                Dim strMensaje = "Codigo IPU: " + CStr(strCodigoIPU) + vbNewLine + "Nombre: " + Mid(strNombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", "N"), 1, 30)
                jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

                Return jXML.InnerXml
            Else
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If


        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If DataContext.State = ConnectionState.Open Then
                DataContext.Close()
            End If
            If Not DataCommand Is Nothing Then
                DataCommand.Dispose()
                DataCommand = Nothing
            End If
            DataContext.Dispose()
            DataContext = Nothing
        End Try
        Return jXML.InnerXml
    End Function

    ''' <summary>
    ''' Accepts cause 389 and looks up a student code. It fills grade and career, month, course,
    ''' trips, late fee and the total due, and zeroes the payment-method fields.
    ''' </summary>
    Public Shared Function FncConsultaInstiTurisoAviacion(ByVal jTellerXML As String) As String


        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode
        Dim strTmp As String
        Dim strCodigo As String = String.Empty
        Dim strTipoServicio As String

        Dim strNombre As String = String.Empty
        Try

            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)
            ' The element name is shared with ServiciosInnovadores. The cause value 389 is what
            ' routes a request here.
            strTipoServicio = jnodo.Item("CAUSA-COBRO-X-CTA-AJENA--WS-").InnerText.Trim


            If strTipoServicio = "389" Then

                Dim drResultados As AseDataReader
                strCodigo = jnodo.Item("CODIGO-DEL-ALUMNO").InnerText.Trim
                strTmp = "exec cob_remesas..sp_consulta_turismoaviacion '" & CStr(strCodigo).Replace("'", "''") & "'"
                DataContext.Open()
                DataCommand = New AseCommand(strTmp, DataContext)
                DataCommand.CommandTimeout = 15
                DataCommand.CommandType = 1
                drResultados = DataCommand.ExecuteReader

                If Not drResultados.HasRows Then
                    jnodo.Item("NOMBRE-DEL-ALUMNO").InnerXml = " "
                    jTellerCommon.addJTellerNodes(jXML, "1", "Codigo de alumno ingresado no existe." & vbNewLine & "Favor verifique.", "N", "*")
                    Return jXML.InnerXml
                End If
                drResultados.Read()

                strNombre = drResultados.Item("Nombres").ToString.Trim.Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u")

                jnodo.Item("NOMBRE-DEL-ALUMNO").InnerText = strNombre


                ' Each reader column is copied through InnerXml. A database null in any of them
                ' ends in the Catch with an error block.
                jnodo.Item("GRADO-Y-CARRERA").InnerXml = drResultados.Item("Grado")
                jnodo.Item("MES-A-PAGAR").InnerXml = drResultados.Item("Mes")
                jnodo.Item("CURSO-DE-AVIACION").InnerXml = drResultados.Item("Curso")
                jnodo.Item("GIRAS-EDUCATIVAS").InnerXml = drResultados.Item("Gira")
                jnodo.Item("MORA").InnerXml = drResultados.Item("mora")
                jnodo.Item("EFECTIVO").InnerXml = 0.0
                jnodo.Item("CHEQUE-PROPIO").InnerXml = 0.0
                jnodo.Item("CHEQUES-O-BANCOS").InnerXml = 0.0
                jnodo.Item("CHEQUES-DEL-EXTERIOR").InnerXml = 0.0
                ' MONTO-TOTAL receives the Total column, while the separate TOTAL element is set
                ' to "0" like the payment-method fields.
                jnodo.Item("MONTO-TOTAL").InnerXml = drResultados.Item("Total")
                jnodo.Item("TOTAL").InnerXml = 0.0


                Dim strMensaje = "Codigo Alumno: " + strCodigo + vbNewLine + "Nombre Alumno: " + Mid(strNombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", ""), 1, 30)
                jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

            Else
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If DataContext.State = ConnectionState.Open Then
                DataContext.Close()
            End If
            If Not DataCommand Is Nothing Then
                DataCommand.Dispose()
                DataCommand = Nothing
            End If
            DataContext.Dispose()
            DataContext = Nothing
        End Try

        Return jXML.InnerXml
    End Function

#End Region


#Region "Servicios Cobro X Cuenta Ajena CxCA"

    ''' <summary>
    ''' Serves causes 303 and 305 from two different tables. Both queries alias their columns to
    ''' CodFamilia, MesPago and TotalaPagar, so the reading and response code below is shared. It
    ''' fills family code, payment month and total from the first matching row.
    ''' </summary>
    Public Shared Function ConsultaBelga(ByVal jTellerXML As String) As String

        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode
        Dim strTmp As String
        Dim strCodigo As String
        Dim strFamilia As String = ""
        Dim strDocumento As String
        Dim strMesPago As String = ""
        Dim dTotalPagar As Double = 0.0

        Try

            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)
            strCodigo = jnodo.Item("CAUSA--COBRO-X-CTA.-AJENA-BELGA-").InnerText.Trim

            ' Causes other than the two supported ones return here. That guarantees strTmp is
            ' assigned by one of the two branches below.
            If strCodigo <> "303" AndAlso strCodigo <> "305" Then
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

            ' The document number is read only after the cause check, and is the key in either
            ' table.
            strDocumento = jnodo.Item("DOCUMENTO").InnerText.Trim

            ' Cause 303 matches the document against cb_unico, and cause 305 against cc_documento.
            ' Both selects alias their columns to the same names.
            If strCodigo = "303" Then
                strTmp = "Select " _
                             & "'CodFamilia' = cb_codfamilia, " _
                             & "'MesPago' = cb_mes, " _
                             & "'TotalaPagar' = cb_pago " _
                             & "From cob_remesas..cc_colegiobelga where cb_unico = '" & strDocumento.Replace("'", "''") & "'"
            ElseIf strCodigo = "305" Then
                strTmp = "select " _
                             & "'CodFamilia' = cc_cod_familia, " _
                             & "'MesPago' = cc_mes, " _
                             & "'TotalaPagar' = cc_monto " _
                             & "From cob_remesas..cc_cronopios where cc_documento = '" & strDocumento.Replace("'", "''") & "'"
            End If

            Dim drResultados As AseDataReader

            DataContext.Open()
            DataCommand = New AseCommand(strTmp, DataContext)
            DataCommand.CommandTimeout = 15
            DataCommand.CommandType = 1
            drResultados = DataCommand.ExecuteReader

            ' With no matching row, the family and month fields are blanked and CEROS through
            ' CEROS3 zeroed. The error text asks the teller to type the document as printed.
            If Not drResultados.HasRows Then
                jnodo.Item("CODIGO-FAMILIA-ALFA--7-").InnerXml = " "
                jnodo.Item("MES-DE-PAGO---INSCRIPCION").InnerXml = " "
                jnodo.Item("CEROS").InnerXml = "0"
                jnodo.Item("CEROS1").InnerXml = "0"
                jnodo.Item("CEROS2").InnerXml = "0"
                jnodo.Item("CEROS3").InnerXml = "0"
                jTellerCommon.addJTellerNodes(jXML, "1", "No existe documento de pago ingresado." & vbNewLine & "Favor ingrese el documento como aparece en la boleta.", "N", "*")
                Return jXML.InnerXml

            End If

            drResultados.Read()

            ' Only the first row is used. The family code is taken as a String and trimmed only
            ' when written.
            strFamilia = drResultados.Item("CodFamilia")
            ' Months are left-padded to two digits: 3 becomes "03" and 12 stays "12".
            strMesPago = drResultados.Item("MesPago").ToString.PadLeft(2, "0")
            dTotalPagar = drResultados.Item("TotalaPagar")

            jnodo.Item("CODIGO-FAMILIA-ALFA--7-").InnerXml = strFamilia.Trim
            jnodo.Item("MES-DE-PAGO---INSCRIPCION").InnerXml = strMesPago
            ' The Double total is converted implicitly to text for the element. The summary
            ' formats the same total separately.
            jnodo.Item("QN10-TOTAL-A-PAGAR").InnerXml = dTotalPagar
            jnodo.Item("CEROS").InnerXml = "0"
            jnodo.Item("CEROS1").InnerXml = "0"
            jnodo.Item("CEROS2").InnerXml = "0"
            jnodo.Item("CEROS3").InnerXml = "0"
            ' n2 gives two decimals with group separators: 1234.5 shows as 1,234.50 under a
            ' culture using comma grouping.
            Dim strMensaje = "Codigo de Familia: " & strFamilia.ToUpper.Trim & vbNewLine & "Mes a pagar: " & strMesPago & vbNewLine & "Total: " & String.Format("{0:n2}", dTotalPagar)
            jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If DataContext.State = ConnectionState.Open Then
                DataContext.Close()
            End If
            If Not DataCommand Is Nothing Then
                DataCommand.Dispose()
                DataCommand = Nothing
            End If
            DataContext.Dispose()
            DataContext = Nothing
        End Try

        Return jXML.InnerXml
    End Function

    ''' <summary>
    ''' Accepts cause 222 and looks up a consultant code in a single table. It returns the
    ''' consultant name inside a CDATA section and zeroes CEROS through CEROS2.
    ''' </summary>
    Public Shared Function ConsultaCosmetica(ByVal jTellerXML As String) As String

        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode
        Dim strTmp As String
        Dim strCodigo As String
        Dim strCodigoConsejera As String
        Dim strNombreConsejera As String = ""

        Try

            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)
            strCodigo = jnodo.Item("CAUSA-COSMETICA-222").InnerText.Trim

            If strCodigo <> "222" Then
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

            strCodigoConsejera = jnodo.Item("CODIGO-CONSEJERA").InnerText.Trim

            ' Quotes in the consultant code are doubled to keep it one literal. Only cg_nombre is
            ' selected, and only the first row is read.
            strTmp = "select cg_nombre from cob_remesas..cc_cosmetica_global where cg_codigo ='" & strCodigoConsejera.Replace("'", "''") & "'"

            Dim drResultados As AseDataReader

            DataContext.Open()
            DataCommand = New AseCommand(strTmp, DataContext)
            DataCommand.CommandTimeout = 15
            DataCommand.CommandType = 1
            drResultados = DataCommand.ExecuteReader

            If Not drResultados.HasRows Then
                jnodo.Item("NOMBRE-CONSEJERA").InnerXml = " "
                jnodo.Item("CEROS").InnerXml = "0"
                jnodo.Item("CEROS1").InnerXml = "0"
                jnodo.Item("CEROS2").InnerXml = "0"
                jTellerCommon.addJTellerNodes(jXML, "1", "Codigo de consejera ingresado no existe." & vbNewLine & "Favor verifique.", "N", "*")
                Return jXML.InnerXml

            End If

            drResultados.Read()

            strNombreConsejera = drResultados.Item("cg_nombre").ToString.Trim.Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u")

            ' The name is trimmed, uppercased, cut to 30 characters, and then Ñ becomes N.
            ' Uppercasing first means ñ is caught too: "Peña" is written as "PENA". CDATA keeps &
            ' and < as literal text when InnerXml parses the content.
            jnodo.Item("NOMBRE-CONSEJERA").InnerXml = "<![CDATA[" & Mid(strNombreConsejera.Trim.ToUpper, 1, 30).Replace("Ñ", "N") & "]]>"
            jnodo.Item("CEROS").InnerXml = "0"
            jnodo.Item("CEROS1").InnerXml = "0"
            jnodo.Item("CEROS2").InnerXml = "0"

            ' The summary removes Ñ instead of mapping it, so "Peña" shows as "PEA" in the message
            ' while the element holds "PENA".
            Dim strMensaje = "Codigo Consejera: " + strCodigoConsejera + vbNewLine + "Nombre Consejera: " + Mid(strNombreConsejera.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", ""), 1, 30)
            jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If DataContext.State = ConnectionState.Open Then
                DataContext.Close()
            End If
            If Not DataCommand Is Nothing Then
                DataCommand.Dispose()
                DataCommand = Nothing
            End If
            DataContext.Dispose()
            DataContext = Nothing
        End Try

        Return jXML.InnerXml
    End Function

    ''' <summary>
    ''' Accepts cause 370 and looks up a student code, returning the name in CDATA and the grade,
    ''' and listing code, name and grade in the summary.
    ''' </summary>
    Public Shared Function ColegioENA(ByVal jTellerXML As String) As String

        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode
        Dim strTmp As String
        Dim strCodigo As String
        Dim strCodigoAlumno As String
        Dim strNombre As String = ""

        Try

            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)
            strCodigo = jnodo.Item("CAUSA-COBRO-X-CTA-AJENA").InnerText.Trim

            If strCodigo <> "370" Then
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

            strCodigoAlumno = jnodo.Item("CODIGO-DEL-ALUMNO").InnerText.Trim

            ' The table has no database prefix, so it is resolved in the connection's default
            ' database, unlike the other queries in this class.
            strTmp = "select ce_codigo,ce_nombre,ce_grado from cc_colegio_ena where ce_codigo = '" & strCodigoAlumno.Replace("'", "''") & "'"

            Dim drResultados As AseDataReader

            DataContext.Open()
            DataCommand = New AseCommand(strTmp, DataContext)
            DataCommand.CommandTimeout = 15
            DataCommand.CommandType = 1
            drResultados = DataCommand.ExecuteReader

            If Not drResultados.HasRows Then
                jnodo.Item("NOMBRE-DEL-ALUMNO").InnerXml = " "
                jTellerCommon.addJTellerNodes(jXML, "1", "Código del alumno ingresado no existe." & vbNewLine & "Favor verifique.", "N", "*")
                Return jXML.InnerXml

            End If

            drResultados.Read()

            strNombre = drResultados.Item("ce_nombre").ToString.Trim.Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u")

            ' The name is trimmed, uppercased, cut to 30 characters and Ñ mapped to N, then
            ' wrapped in CDATA, as for the consultant lookup.
            jnodo.Item("NOMBRE-DEL-ALUMNO").InnerXml = "<![CDATA[" & Mid(strNombre.Trim.ToUpper, 1, 30).Replace("Ñ", "N") & "]]>"
            ' The grade goes through InnerText, so the database value is escaped, not parsed as
            ' markup.
            jnodo.Item("GRADO").InnerText = drResultados.Item("ce_grado")

            ' The summary is built in three lines; the grade line is read again from the reader
            ' rather than from the element.
            Dim strMensaje = ""
            strMensaje = strMensaje & ("Código del alumno: " & strCodigoAlumno & vbNewLine)
            strMensaje = strMensaje & ("Nombre alumno: " & Mid(strNombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", ""), 1, 30)) & vbNewLine
            strMensaje = strMensaje & ("Grado del alumno: " & drResultados.Item("ce_grado"))
            jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If DataContext.State = ConnectionState.Open Then
                DataContext.Close()
            End If
            If Not DataCommand Is Nothing Then
                DataCommand.Dispose()
                DataCommand = Nothing
            End If
            DataContext.Dispose()
            DataContext = Nothing
        End Try

        Return jXML.InnerXml
    End Function

    ''' <summary>
    ''' Accepts cause 371 and looks up an insurance requirement. It returns policy, customer name
    ''' and total, and blanks NIT and DOCUMENTO. CEROS1 and CEROS2 are zeroed.
    ''' </summary>
    Public Shared Function ConsultaRoble(ByVal jTellerXML As String) As String

        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode
        Dim strTmp As String
        Dim strCodigo As String
        Dim strReq As String
        Dim strnombre As String = ""

        Try

            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)
            strCodigo = jnodo.Item("CAUSA-COBRO-X-CTA-AJENA").InnerText.Trim

            If strCodigo <> "371" Then
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

            strReq = jnodo.Item("REQUERIMIENTO").InnerText.Trim

            ' select * returns every column. The code below reads srv_nombre, srv_poliza and
            ' srv_valor by name from the first row.
            strTmp = "select * from cob_remesas..cc_seguros_roble where srv_requerimiento ='" & strReq.Replace("'", "''") & "'"

            Dim drResultados As AseDataReader

            DataContext.Open()
            DataCommand = New AseCommand(strTmp, DataContext)
            DataCommand.CommandTimeout = 15
            DataCommand.CommandType = 1
            drResultados = DataCommand.ExecuteReader

            If Not drResultados.HasRows Then
                jnodo.Item("POLIZA").InnerXml = " "
                jnodo.Item("NOMBRE-CLIENTE").InnerXml = " "
                jnodo.Item("NIT").InnerXml = " "
                jnodo.Item("CEROS1").InnerXml = "0"
                jnodo.Item("CEROS2").InnerXml = "0"
                jnodo.Item("DOCUMENTO").InnerXml = " "
                jTellerCommon.addJTellerNodes(jXML, "1", "NO EXISTE REQUERIMIENTO DE CLIENTE." & vbNewLine & "Favor verifique.", "N", "*")
                Return jXML.InnerXml

            End If

            drResultados.Read()

            ' Lowercasing before the accent replacements also folds uppercase accented vowels:
            ' "ÁLVAREZ" becomes "alvarez", which the CDATA line uppercases back to "ALVAREZ".
            strnombre = drResultados.Item("srv_nombre").ToString.ToLower.Trim.Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u")

            ' An empty or all-space policy is written as a single space, the same placeholder the
            ' not-found branch uses.
            jnodo.Item("POLIZA").InnerXml = IIf(drResultados.Item("srv_poliza").ToString.Trim.Length = 0, " ", drResultados.Item("srv_poliza").ToString.Trim)
            jnodo.Item("NOMBRE-CLIENTE").InnerXml = "<![CDATA[" & Mid(strnombre.Trim.ToUpper, 1, 30).Replace("Ñ", "N") & "]]>"
            jnodo.Item("NIT").InnerXml = " "
            ' CDec then Math.Round to two places, which for Decimal rounds halves to even: 10.125
            ' becomes 10.12 and 10.135 becomes 10.14.
            jnodo.Item("TOTAL").InnerXml = Math.Round(CDec(drResultados.Item("srv_valor")), 2)
            jnodo.Item("CEROS1").InnerXml = "0"
            jnodo.Item("CEROS2").InnerXml = "0"
            jnodo.Item("DOCUMENTO").InnerXml = " "


            ' The summary prints the policy as stored, not trimmed and without the blank
            ' placeholder. It recomputes the rounded total in the same way.
            Dim strMensaje = "Requerimiento: " + strReq + vbNewLine + "Poliza: " + drResultados.Item("srv_poliza").ToString() + vbNewLine + "Nombre: " + Mid(strnombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", ""), 1, 30) + " TOTAL:" & Math.Round(CDec(drResultados.Item("srv_valor")), 2)
            jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If DataContext.State = ConnectionState.Open Then
                DataContext.Close()
            End If
            If Not DataCommand Is Nothing Then
                DataCommand.Dispose()
                DataCommand = Nothing
            End If
            DataContext.Dispose()
            DataContext = Nothing
        End Try


        Return jXML.InnerXml
    End Function

    ''' <summary>
    ''' Serves seven causes for property instalments. It validates the instalment count and property
    ''' number, then lists every pending instalment returned, and totals both all pending amounts
    ''' and the first N instalments to be paid. N may be raised by the data itself. MONTO gets the
    ''' amount to pay, and the summary shows both lists.
    ''' </summary>
    Public Shared Function AltaMira(ByVal jTellerXML As String) As String

        ' Accumulators for the summary text and totals. strCuotasPendientes and strTotalApagar
        ' start as Nothing, which VB string concatenation treats as empty.
        Dim strPendientes As String = ""
        Dim strCuotasPendientes As String
        Dim strPorPagar As String = ""
        Dim strNombre As String = "" : Dim dTotalPorPagarTmp As Double : Dim strTotalApagar As String
        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim dTotalPorPagar As Double = 0
        Dim strNo_inmueble As String
        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode

        Dim strCodigo As String
        Dim strCuota As String
        Dim intC As Integer = 0
        Dim strTmp As String = ""

        Try
            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)

            ' The cause is not trimmed, so a padded value such as " 397" falls to Case Else.
            strCodigo = jnodo.Item("CAUSAS-ALTAMIRA").InnerText

            ' Set before the Select, so every response after parsing carries CEROS1 as "0", even
            ' an invalid cause.
            jnodo.Item("CEROS1").InnerXml = "0"

            Select Case strCodigo

                ' All seven causes share the same handling. The cause text is passed to the
                ' procedure as its second argument.
                Case "397", "398", "399", "400", "401", "352", "402"
                    strNo_inmueble = Trim(jnodo.Item("NO.-INMUEBLE").InnerText)
                    strCuota = jnodo.Item("NUMERO-DE-CUOTAS").InnerText


                    ' Only an empty string or exactly "0" is rejected here. "00" passes, and so
                    ' does non-numeric text, which then throws in CInt below and is reported by
                    ' the Catch.
                    If strCuota = "" Or strCuota = "0" Then
                        jTellerCommon.addJTellerNodes(jXML, "1", "EL NUMERO DE CUOTAS DEBE SER MAYOR A CERO", "N", "*")
                        Return jXML.InnerXml
                    End If

                    ' The property number is trimmed before this check, so blank input is rejected
                    ' as invalid.
                    If strNo_inmueble = "" Or strNo_inmueble = "0" Then
                        jTellerCommon.addJTellerNodes(jXML, "1", "EL NUMERO DE INMUEBLE INGRESADO NO ES VALIDO", "N", "*")
                        Return jXML.InnerXml
                    End If

                    ' The count is inserted as an integer, and quotes in the property number are
                    ' doubled. Cause 397, property A-12 and count 3 give: Exec sp_pagos_altamira
                    ' 'C','397','A-12',3.
                    strTmp = String.Format("Exec sp_pagos_altamira 'C','{0}','{1}',{2}", strCodigo, strNo_inmueble.Replace("'", "''"), CInt(strCuota))
                    Dim drResultados As AseDataReader

                    DataContext.Open()
                    DataCommand = New AseCommand(strTmp, DataContext)
                    DataCommand.CommandTimeout = 15
                    DataCommand.CommandType = 1
                    drResultados = DataCommand.ExecuteReader
                    ' With no pending rows, Exit Try jumps to the Finally and then to the final
                    ' Return. The response has the same shape as the early Returns used elsewhere.
                    If Not drResultados.HasRows Then
                        jnodo.Item("NOMBRE-40-").InnerXml = " "
                        jTellerCommon.addJTellerNodes(jXML, "1", "Inmueble no tiene cuotas pendientes." & vbNewLine & "Favor verifique.", "N", "*")
                        Exit Try
                    End If

                    ' Rows are taken in the order the procedure returns them. That order decides
                    ' which instalments count as the first N to be paid.
                    Do While drResultados.Read

                        ' The header is built from the first row only: property code, name and a
                        ' separator line.
                        If intC = 0 Then
                            strPendientes = "Inmueble....:" & drResultados.Item("sa_codigo")
                            strPendientes = strPendientes + vbNewLine & "Nombre.....:" + drResultados.Item("sa_nombre")
                            strPendientes = strPendientes & vbNewLine & "____________________________________"

                            ' When the first row flags a reconnection (1) or a client status of 2,
                            ' the requested count is replaced by the Cuotas column. For example, a
                            ' request for 1 with Cuotas 4 makes the first four rows count toward
                            ' payment.
                            If drResultados.Item("reconexion") = 1 Then
                                strCuota = drResultados.Item("Cuotas")
                                strPendientes = strPendientes & vbNewLine & "** El cliente posee una reconexion, debera pagar todas las cuotas pendientes.**"
                            End If
                            If drResultados.Item("sa_estatus_del_cliente") = 2 Then
                                strCuota = drResultados.Item("Cuotas")
                                strPendientes = strPendientes & vbNewLine & "** El cliente está en estado Desconectado(2), debera pagar todas las cuotas pendientes.**"
                            End If

                            strPendientes = strPendientes & vbNewLine & "Cuotas pendientes de pago:                  " & vbNewLine

                            strNombre = drResultados.Item("sa_nombre")

                        End If
                        ' Every row adds to the full pending total, whether or not it will be paid
                        ' in this request.
                        dTotalPorPagar = dTotalPorPagar + drResultados.Item("sa_valor")

                        ' FechaCuota turns the instalment date into "-Month" text. Each line adds
                        ' the concept and the amount with two decimals.
                        strCuotasPendientes = strCuotasPendientes + FechaCuota(drResultados.Item("sa_fecha_cuota")) & " " & drResultados.Item("sa_concepto") & " " & String.Format("   Total...: {0:N2}", drResultados.Item("sa_valor")) + vbNewLine

                        ' Verificar Cuotas a pagar

                        If intC + 1 <= CInt(strCuota) Then
                            ' Only rows whose position (intC + 1) is within the count are added to
                            ' the amount to pay. With rows of 100, 100 and 50 and a count of 2,
                            ' the pending total is 250 and the amount to pay is 200. A count above
                            ' the number of rows takes them all.
                            dTotalPorPagarTmp = dTotalPorPagarTmp + drResultados.Item("sa_valor")
                            strTotalApagar = strTotalApagar + FechaCuota(drResultados.Item("sa_fecha_cuota")) & " " & drResultados.Item("sa_concepto") & " " & String.Format("   Total...: {0:N2}", drResultados.Item("sa_valor")) + vbNewLine
                        End If

                        ' Position counter for the row just processed. It drives both the header
                        ' test and the count limit.
                        intC = intC + 1

                    Loop

                    ' Separator and heading that introduce the list of instalments being paid in
                    ' the summary.
                    strPorPagar = "____________________________________" + vbNewLine + "Cuotas a cancelar:" + vbNewLine

                    ' The response echoes the count actually applied, which differs from the
                    ' request when the reconnection or status override fired.
                    jnodo.Item("CUOTAS-A-PAGAR").InnerXml = strCuota.ToString

                    ' The name from the first row, cut to 40 characters and escaped through
                    ' InnerText.
                    jnodo.Item("NOMBRE-40-").InnerText = Mid(strNombre, 1, 40)
                    jnodo.Item("CEROS2").InnerXml = "0"
                    ' MONTO holds only the total of the instalments selected for payment, not the
                    ' full pending total.
                    jnodo.Item("MONTO").InnerXml = dTotalPorPagarTmp

                    ' The summary stacks the header, every pending instalment, the pending total,
                    ' then the instalments to pay and their total. Both totals use two decimals
                    ' with grouping.
                    Dim strMensaje = strPendientes + vbNewLine + strCuotasPendientes + String.Format("Total Pendiente...: {0:N2}", dTotalPorPagar).ToString + vbNewLine + strPorPagar + vbNewLine + strTotalApagar + String.Format("Total a cancelar...: {0:N2}", dTotalPorPagarTmp).ToString
                    ' The whole summary is uppercased, apostrophes and ampersands become spaces,
                    ' and Ñ is dropped, including in the month names and concepts.
                    strMensaje = strMensaje.ToString.ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", "")
                    jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)
                ' Any other cause returns the invalid-cause block. CEROS1 was already set to "0"
                ' above.
                Case Else
                    jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                    Return jXML.InnerXml

            End Select

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If DataContext.State = ConnectionState.Open Then
                DataContext.Close()
            End If
            If Not DataCommand Is Nothing Then
                DataCommand.Dispose()
                DataCommand = Nothing
            End If
            DataContext.Dispose()
            DataContext = Nothing
        End Try

        Return jXML.InnerXml
    End Function

    ''' <summary>
    ''' Turns an instalment code into "-" plus a Spanish month name plus four more characters. The
    ''' first two characters select the month, and characters 3 to 6 are appended as they are. For
    ''' example, "032024" becomes "-Marzo      2024". The argument is untyped and read as text by
    ''' Mid.
    ''' </summary>
    Private Shared Function FechaCuota(ByVal sFechaCuota) As String
        Dim strFechaCuota As String
        Dim strMes As String
        Dim strPeriodo As String

        ' Only the exact strings "01" to "12" match. "1" or "13" match no Case.
        strPeriodo = Mid(sFechaCuota, 1, 2)

        Select Case strPeriodo

            Case "01"

                ' Every month name is padded to 11 characters, the length of "Septiembre " with
                ' its trailing space, so the text after the month starts in the same column on
                ' every line.
                strMes = "Enero      "
                strFechaCuota = "-" & strMes & Mid(sFechaCuota, 3, 4)

            Case "02"

                strMes = "Febrero    "
                strFechaCuota = "-" & strMes & Mid(sFechaCuota, 3, 4)

            Case "03"

                strMes = "Marzo      "
                strFechaCuota = "-" & strMes & Mid(sFechaCuota, 3, 4)

            Case "04"

                strMes = "Abril      "
                strFechaCuota = "-" & strMes & Mid(sFechaCuota, 3, 4)

            Case "05"

                strMes = "Mayo       "
                strFechaCuota = "-" & strMes & Mid(sFechaCuota, 3, 4)

            Case "06"

                strMes = "Junio      "
                strFechaCuota = "-" & strMes & Mid(sFechaCuota, 3, 4)

            Case "07"

                strMes = "Julio      "
                strFechaCuota = "-" & strMes & Mid(sFechaCuota, 3, 4)

            Case "08"

                strMes = "Agosto     "
                strFechaCuota = "-" & strMes & Mid(sFechaCuota, 3, 4)

            Case "09"

                strMes = "Septiembre "
                strFechaCuota = "-" & strMes & Mid(sFechaCuota, 3, 4)

            Case "10"

                strMes = "Octubre    "
                strFechaCuota = "-" & strMes & Mid(sFechaCuota, 3, 4)

            Case "11"

                strMes = "Noviembre  "
                strFechaCuota = "-" & strMes & Mid(sFechaCuota, 3, 4)

            Case "12"

                strMes = "Diciembre  "
                strFechaCuota = "-" & strMes & Mid(sFechaCuota, 3, 4)

        End Select

        ' With no matching month, strFechaCuota was never assigned and Nothing is returned. The
        ' caller's concatenation then shows the line without a date.
        Return strFechaCuota

    End Function

    ''' <summary>
    ''' Searches customers by any combination of criteria under a search type. It always clears the
    ''' criteria fields in the response, and lists the name, DPI and cedula of every matching row in
    ''' the summary.
    ''' </summary>
    Public Shared Function ConsultaCliente_DPI(ByVal jTellerXML As String) As String

        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode

        Dim strTmp As String = ""
        Dim strCodigo As String
        Dim strProceso As String
        Dim strCuenta As String
        Dim strNombre1 As String
        Dim strNombre2 As String
        Dim strApellido1 As String
        Dim strApellido2 As String

        Try

            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)

            ' All seven elements are read up front. A request missing any of them fails in the
            ' Catch, even when that criterion would be left blank.
            strProceso = jnodo.Item("TIPO-DE-BUSQUEDA-F4-").InnerText.Trim
            strCodigo = jnodo.Item("COD.-CLIENTE").InnerText.Trim
            strCuenta = jnodo.Item("QN10-NO.-CUENTA-DEL-CLIENTE").InnerText.Trim
            strNombre1 = jnodo.Item("PRIMER-NOMBRE").InnerText.Trim
            strNombre2 = jnodo.Item("SEGUNDO-NOMBRE").InnerText.Trim
            strApellido1 = jnodo.Item("PRIMER-APELLIDO").InnerText.Trim
            strApellido2 = jnodo.Item("SEGUNDO-APELLIDO").InnerText.Trim

            ' Only the process type is always sent. Each other criterion is appended as a named
            ' argument only when entered. Example: process 1 with account 123 gives Exec
            ' lantano..sp_cons_cliente_dpi @i_proceso = '1',@i_cuenta = '123'.
            strTmp = String.Format("Exec lantano..sp_cons_cliente_dpi @i_proceso = '{0}'", strProceso.Replace("'", "''"))

            ' The customer code is converted with CInt and sent unquoted. Non-numeric text throws
            ' InvalidCastException into the Catch before any query runs.
            If strCodigo.Length > 0 Then strTmp = strTmp & ",@i_ente = " & CInt(strCodigo)
            If strCuenta.Length > 0 Then strTmp = strTmp & ",@i_cuenta = '" & strCuenta.Replace("'", "''") & "'"
            If strNombre1.Length > 0 Then strTmp = strTmp & ",@i_nombre1 = '" & strNombre1.Replace("'", "''") & "'"
            If strNombre2.Length > 0 Then strTmp = strTmp & ",@i_nombre2 = '" & strNombre2.Replace("'", "''") & "'"
            If strApellido1.Length > 0 Then strTmp = strTmp & ",@i_apellido1 = '" & strApellido1.Replace("'", "''") & "'"
            If strApellido2.Length > 0 Then strTmp = strTmp & ",@i_apellido2 = '" & strApellido2.Replace("'", "''") & "'"

            Dim drResultados As AseDataReader

            DataContext.Open()
            DataCommand = New AseCommand(strTmp, DataContext)
            DataCommand.CommandTimeout = 15
            DataCommand.CommandType = 1
            drResultados = DataCommand.ExecuteReader

            ' No match resets code and account to "0" and the name fields to a space.
            If Not drResultados.HasRows Then
                jnodo.Item("COD.-CLIENTE").InnerText = "0"
                jnodo.Item("QN10-NO.-CUENTA-DEL-CLIENTE").InnerText = "0"
                jnodo.Item("PRIMER-NOMBRE").InnerText = " "
                jnodo.Item("SEGUNDO-NOMBRE").InnerText = " "
                jnodo.Item("PRIMER-APELLIDO").InnerText = " "
                jnodo.Item("SEGUNDO-APELLIDO").InnerText = " "
                jTellerCommon.addJTellerNodes(jXML, "1", "No se encontraron coincidencias." & vbNewLine & "Favor verifique.", "N", "*")
                Return jXML.InnerXml

            End If

            ' The same reset runs when matches are found. The results go only into the summary
            ' text, never into the fields.
            jnodo.Item("COD.-CLIENTE").InnerText = "0"
            jnodo.Item("QN10-NO.-CUENTA-DEL-CLIENTE").InnerText = "0"
            jnodo.Item("PRIMER-NOMBRE").InnerText = " "
            jnodo.Item("SEGUNDO-NOMBRE").InnerText = " "
            jnodo.Item("PRIMER-APELLIDO").InnerText = " "
            jnodo.Item("SEGUNDO-APELLIDO").InnerText = " "

            Dim strMensaje As String = ""

            ' Every returned row adds three lines, so the summary grows with the number of matches
            ' and has no cap here.
            Do While drResultados.Read

                strMensaje = strMensaje & "Nombre: " & drResultados.Item("nombre") & vbNewLine
                strMensaje = strMensaje & "DPI: " & drResultados.Item("dpi") & vbNewLine
                strMensaje = strMensaje & "Cedula: " & drResultados.Item("cedula") & vbNewLine

            Loop

            jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If DataContext.State = ConnectionState.Open Then
                DataContext.Close()
            End If
            If Not DataCommand Is Nothing Then
                DataCommand.Dispose()
                DataCommand = Nothing
            End If
            DataContext.Dispose()
            DataContext = Nothing
        End Try

        Return jXML.InnerXml
    End Function

    ''' <summary>
    ''' Accepts cause 406 and looks up a share number through a stored procedure. It returns a
    ''' company name of up to 40 characters and the amount, and zeroes CEROS through CEROS4.
    ''' </summary>
    Public Shared Function ClubCampestreLaMontania(ByVal jTellerXML As String) As String

        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode

        Dim strNombre As String = String.Empty

        Dim oCommand As New AseCommand
        Dim strLog As String = String.Empty
        Dim strCodigo As String
        Try
            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)

            strCodigo = jnodo.Item("CAUSA-COBROXCTA-AJENA-WS-CLUB-LA-MONTANA").InnerText.Trim

            If strCodigo = "406" Then

                'Variables para el Procedimiento almacenado 
                Dim p_Accionista As AseParameter
                Dim p_Nombres As AseParameter
                Dim p_Total_Pagar As AseParameter

                strLog = jnodo.Item("NO.-DE-ACCION").InnerText.Trim
                p_Accionista = New AseParameter("@i_Accionista", AseDbType.VarChar, 30)
                p_Accionista.Direction = ParameterDirection.Input
                p_Accionista.Value = strLog

                ' The name output allows 150 characters, wider than the 100 used by the other
                ' lookups. It is still cut to 40 below.
                p_Nombres = New AseParameter("@o_Nombre_Empresa", AseDbType.VarChar, 150)
                p_Nombres.Direction = ParameterDirection.Output
                p_Total_Pagar = New AseParameter("@o_Total_Pagar", AseDbType.Money)
                p_Total_Pagar.Direction = ParameterDirection.Output

                With oCommand
                    .Connection = DataContext
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "cob_dramerix..sp_bn_cons_ClubLaMontania"
                    .Parameters.Clear()
                    .Parameters.Add(p_Accionista)
                    .Parameters.Add(p_Nombres)
                    .Parameters.Add(p_Total_Pagar)
                End With

                oCommand.Connection.Open()
                oCommand.ExecuteNonQuery()

                If IsDBNull(p_Nombres.Value) And IsDBNull(p_Total_Pagar.Value) Then
                    jnodo.Item("NOMBRE-DE-LA-EMPRESA").InnerXml = " "
                    jTellerCommon.addJTellerNodes(jXML, "1", "Codigo de accionista ingresado no existe." & vbNewLine & "Favor verifique.", "N", "*")
                    Return jXML.InnerXml
                End If

                'Pagos de Club Campestre La Montaña
                strNombre = p_Nombres.Value.ToString.PadRight(40, " ").Substring(0, 40).Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u").Replace("ñ", "n").Replace("Ñ", "N")
                ' The name is padded and cut to exactly 40 characters, then accent-folded, the
                ' same treatment the 20-character lookups use.
                jnodo.Item("NOMBRE-DE-LA-EMPRESA").InnerText = strNombre
                jnodo.Item("VALOR").InnerXml = p_Total_Pagar.Value
                jnodo.Item("CEROS").InnerXml = "0"
                jnodo.Item("CEROS1").InnerXml = "0"
                jnodo.Item("CEROS2").InnerXml = "0"
                jnodo.Item("CEROS3").InnerXml = "0"
                jnodo.Item("CEROS4").InnerXml = "0"

                ' The summary shows at most 30 characters of the trimmed name. A 35-character
                ' company name is cut in the message while the element keeps it whole.
                Dim strMensaje = "Codigo Accionista: " + strLog + vbNewLine + "Nombre Accionista: " + Mid(strNombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", ""), 1, 30)
                jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)
            Else
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If Not oCommand.Connection Is Nothing AndAlso oCommand.Connection.State = ConnectionState.Open Then
                oCommand.Connection.Close()
            End If
            oCommand.Dispose()
            DataContext.Dispose()
        End Try

        Return jXML.InnerXml

    End Function

    ''' <summary>
    ''' Looks up the current instalment for a property through a stored procedure, with no cause
    ''' check. It fills instalment number, value, credit code, due date, client name, concept and
    ''' total.
    ''' </summary>
    Public Shared Function Financiara_Credicorp(ByVal jTellerXML As String) As String


        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode

        Dim strInmueble As String

        Dim oCommand As New AseCommand


        Try


            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)

            ' Any request with an INMUEBLE element is accepted; no cause code is read or compared.
            strInmueble = jnodo.Item("INMUEBLE").InnerText.Trim


            Dim p_CodInmueble As AseParameter
            Dim p_Concepto As AseParameter
            Dim p_NoCuota As AseParameter
            Dim p_Nocredito As AseParameter
            Dim p_Codcredito As AseParameter
            Dim p_ValorCuota As AseParameter
            Dim p_FechaVencimiento As AseParameter
            Dim p_NombreCliente As AseParameter

            p_CodInmueble = New AseParameter("@i_CodInmueble", AseDbType.VarChar, 20)
            p_CodInmueble.Direction = ParameterDirection.Input
            p_CodInmueble.Value = strInmueble

            ' Instalment number and credit code come back as integers and the value as Money.
            ' Credit number, due date, name and concept are strings of up to 100 characters.
            p_NoCuota = New AseParameter("@o_NoCuota", AseDbType.Integer)
            p_NoCuota.Direction = ParameterDirection.Output
            p_Codcredito = New AseParameter("@o_CodCredito", AseDbType.Integer)
            p_Codcredito.Direction = ParameterDirection.Output
            p_ValorCuota = New AseParameter("@o_ValorCuota", AseDbType.Money)
            p_ValorCuota.Direction = ParameterDirection.Output
            p_Nocredito = New AseParameter("@o_NoCredito", AseDbType.VarChar, 100)
            p_Nocredito.Direction = ParameterDirection.Output
            p_FechaVencimiento = New AseParameter("@o_FechaVencimiento", AseDbType.VarChar, 100)
            p_FechaVencimiento.Direction = ParameterDirection.Output
            p_NombreCliente = New AseParameter("@o_NombreCliente", AseDbType.VarChar, 100)
            p_NombreCliente.Direction = ParameterDirection.Output
            p_Concepto = New AseParameter("@o_Concepto", AseDbType.VarChar, 100)
            p_Concepto.Direction = ParameterDirection.Output


            With oCommand
                .Connection = DataContext
                .CommandType = CommandType.StoredProcedure
                .CommandText = "cob_dramerix..sp_bn_cons_credicorp"
                .Parameters.Clear()
                .Parameters.Add(p_CodInmueble)
                .Parameters.Add(p_NoCuota)
                .Parameters.Add(p_ValorCuota)
                .Parameters.Add(p_Codcredito)
                .Parameters.Add(p_Nocredito)
                .Parameters.Add(p_FechaVencimiento)
                .Parameters.Add(p_NombreCliente)
                .Parameters.Add(p_Concepto)
            End With

            oCommand.Connection.Open()
            oCommand.ExecuteNonQuery()

            ' Only a null instalment number means the property was not found. The other outputs
            ' are not checked.
            If IsDBNull(p_NoCuota.Value) Then

                jnodo.Item("NO.-CUOTA").InnerXml = " "
                ' In the not-found branch the value is set to the integer 0, written as "0", while
                ' the other fields get a space.
                jnodo.Item("VALOR-CUOTA").InnerXml = 0
                jnodo.Item("CODIGO-DE-CREDITO").InnerXml = " "
                jnodo.Item("FECHA-VENCIMIENTO").InnerXml = " "
                jnodo.Item("NOMBRE-DEL-CLIENTE").InnerXml = " "
                jnodo.Item("CONCEPTO").InnerXml = " "
                jTellerCommon.addJTellerNodes(jXML, "1", "Número de Inmueble no existe." & vbNewLine & "Favor verifique.", "N", "*")
                Return jXML.InnerXml
            Else

                jnodo.Item("NO.-CUOTA").InnerXml = p_NoCuota.Value
                jnodo.Item("VALOR-CUOTA").InnerXml = p_ValorCuota.Value
                jnodo.Item("CODIGO-DE-CREDITO").InnerXml = p_Codcredito.Value
                jnodo.Item("FECHA-VENCIMIENTO").InnerXml = p_FechaVencimiento.Value
                ' The name is padded to 40 and then cut to 39 characters. Uppercase accented
                ' vowels are folded as well as lowercase ones: "ÁNGEL" becomes "ANGEL".
                jnodo.Item("NOMBRE-DEL-CLIENTE").InnerText = p_NombreCliente.Value.ToString.PadRight(40, " ").Substring(0, 39).Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u").Replace("ñ", "n").Replace("Ñ", "N").Replace("Á", "A").Replace("É", "E").Replace("Í", "I").Replace("Ó", "O").Replace("Ú", "U")
                jnodo.Item("CONCEPTO").InnerXml = p_Concepto.Value
                ' TOTAL repeats the instalment value, so the amount due equals one instalment.
                jnodo.Item("TOTAL").InnerXml = p_ValorCuota.Value

                ' The summary includes the credit number, which is not written to any element. It
                ' prints the client name as returned, without the 39-character cut or accent
                ' folding, and rounds the value to two places.
                Dim strMensaje = "No Imueble: " + strInmueble + vbNewLine + "No. Cuota: " & p_NoCuota.Value & vbNewLine + "Valor Cuota: " & System.Math.Round(CDec(p_ValorCuota.Value), 2) & vbNewLine + "Codigo de Credito: " & p_Codcredito.Value & vbNewLine + "Número de Credito: " & p_Nocredito.Value & vbNewLine + "Fecha Vencimiento: " & p_FechaVencimiento.Value & vbNewLine + "Nombre del Cliente: " & p_NombreCliente.Value & vbNewLine + "Concepto: " & p_Concepto.Value
                jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)
            End If

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If Not oCommand.Connection Is Nothing AndAlso oCommand.Connection.State = ConnectionState.Open Then
                oCommand.Connection.Close()
            End If
            oCommand.Dispose()
            DataContext.Dispose()
        End Try



        Return jXML.InnerXml

    End Function

    ''' <summary>
    ''' Looks up a contract through a stored procedure that also receives the query type and
    ''' currency from the caller as one-character strings. It returns DPI, name and value. The
    ''' CEROS1 to CEROS4 fields are set to a space on both outcomes, and there is no cause check.
    ''' </summary>
    Public Shared Function Parques_y_Siempre(ByVal jTellerXML As String, ByVal strTipo As String, ByVal strMoneda As String) As String

        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode

        Dim strContrato As String

        Dim oCommand As New AseCommand


        Try


            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)

            strContrato = jnodo.Item("CONTRATO").InnerText.Trim


            Dim p_Contrato As AseParameter
            Dim p_Tipo As AseParameter
            Dim p_Moneda As AseParameter
            Dim p_Dpi As AseParameter
            Dim p_Nombre As AseParameter
            Dim p_Valor As AseParameter

            p_Contrato = New AseParameter("@i_Contrato", AseDbType.VarChar, 20)
            p_Contrato.Direction = ParameterDirection.Input
            p_Contrato.Value = strContrato

            ' Both caller arguments are declared VarChar(1). Each is meant to carry a single
            ' character, and the procedure receives them unchanged.
            p_Tipo = New AseParameter("@i_TipoConsulta", AseDbType.VarChar, 1)
            p_Tipo.Direction = ParameterDirection.Input
            p_Tipo.Value = strTipo

            p_Moneda = New AseParameter("@i_Moneda", AseDbType.VarChar, 1)
            p_Moneda.Direction = ParameterDirection.Input
            p_Moneda.Value = strMoneda

            p_Dpi = New AseParameter("@o_Dpi", AseDbType.VarChar, 20)
            p_Dpi.Direction = ParameterDirection.Output
            p_Valor = New AseParameter("@o_Valor", AseDbType.Money)
            p_Valor.Direction = ParameterDirection.Output
            p_Nombre = New AseParameter("@o_Nombre", AseDbType.VarChar, 100)
            p_Nombre.Direction = ParameterDirection.Output


            With oCommand
                .Connection = DataContext
                .CommandType = CommandType.StoredProcedure
                .CommandText = "cob_dramerix..sp_bn_cons_Parques_Siempre"
                .Parameters.Clear()
                .Parameters.Add(p_Contrato)
                .Parameters.Add(p_Tipo)
                .Parameters.Add(p_Moneda)
                .Parameters.Add(p_Dpi)
                .Parameters.Add(p_Valor)
                .Parameters.Add(p_Nombre)
            End With

            oCommand.Connection.Open()
            oCommand.ExecuteNonQuery()

            ' Only a null value marks the contract as missing. DPI and name are not checked.
            If IsDBNull(p_Valor.Value) Then

                jnodo.Item("DPI").InnerXml = " "
                jnodo.Item("NOMBRE").InnerXml = " "
                jnodo.Item("CEROS1").InnerXml = " "
                jnodo.Item("CEROS2").InnerXml = " "
                jnodo.Item("CEROS3").InnerXml = " "
                jnodo.Item("CEROS4").InnerXml = " "
                jTellerCommon.addJTellerNodes(jXML, "1", "Número de Inmueble no existe." & vbNewLine & "Favor verifique.", "N", "*")
                Return jXML.InnerXml
            Else

                ' CEROS1 to CEROS4 get a space here, unlike most lookups in this class, which
                ' write "0".
                jnodo.Item("CEROS1").InnerXml = " "
                jnodo.Item("CEROS2").InnerXml = " "
                jnodo.Item("CEROS3").InnerXml = " "
                jnodo.Item("CEROS4").InnerXml = " "
                jnodo.Item("DPI").InnerXml = p_Dpi.Value
                jnodo.Item("VALOR").InnerXml = p_Valor.Value
                ' The name is assigned as escaped text without accent replacement.
                jnodo.Item("NOMBRE").InnerText = p_Nombre.Value

                ' The summary prints the name as returned, without accent folding, and the value
                ' rounded to two places.
                Dim strMensaje = "Contrato: " + strContrato + vbNewLine + "DPI: " & p_Dpi.Value & vbNewLine + "Nombre del Cliente: " & p_Nombre.Value & vbNewLine + "Valor: " & System.Math.Round(CDec(p_Valor.Value), 2)
                jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

            End If

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If Not oCommand.Connection Is Nothing AndAlso oCommand.Connection.State = ConnectionState.Open Then
                oCommand.Connection.Close()
            End If
            oCommand.Dispose()
            DataContext.Dispose()
        End Try

        Return jXML.InnerXml


    End Function

    ''' <summary>
    ''' Accepts cause 420 and looks up a student code through a stored procedure. It returns name,
    ''' shift, grade, section, career or level, month and amount.
    ''' </summary>
    Public Shared Function ColegioMixtoImperial(ByVal jTellerXML As String) As String

        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode

        Dim strNombre As String = String.Empty

        Dim oCommand As New AseCommand
        Dim strLog As String = String.Empty
        Dim strCodigo As String
        Try
            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)

            strCodigo = jnodo.Item("CAUSA-COBROXCTA-AJENA-WS-COL-MIX-IMPERIA").InnerText.Trim

            If strCodigo = "420" Then

                'Variables para el Procedimiento almacenado 
                Dim p_CodAlumno As AseParameter
                Dim p_Nombres As AseParameter
                Dim p_Total_Pagar As AseParameter
                Dim p_Jornada As AseParameter
                Dim p_Grado As AseParameter
                Dim p_Seccion As AseParameter
                Dim p_CarreraNivel As AseParameter
                Dim p_Mes As AseParameter

                ' The student code is trimmed and sent as VarChar(30).
                strLog = jnodo.Item("CODIGO-DEL-ALUMNO").InnerText.Trim

                p_CodAlumno = New AseParameter("@i_CodAlumno", AseDbType.VarChar, 30)
                p_CodAlumno.Direction = ParameterDirection.Input
                p_CodAlumno.Value = strLog

                p_Nombres = New AseParameter("@o_Nombres", AseDbType.VarChar, 100)
                p_Nombres.Direction = ParameterDirection.Output
                p_Jornada = New AseParameter("@o_Jornada", AseDbType.VarChar, 100)
                p_Jornada.Direction = ParameterDirection.Output
                p_Grado = New AseParameter("@o_Grado", AseDbType.VarChar, 100)
                p_Grado.Direction = ParameterDirection.Output
                p_Seccion = New AseParameter("@o_Seccion", AseDbType.VarChar, 100)
                p_Seccion.Direction = ParameterDirection.Output
                p_CarreraNivel = New AseParameter("@o_CarreraNivel", AseDbType.VarChar, 100)
                p_CarreraNivel.Direction = ParameterDirection.Output
                p_Mes = New AseParameter("@o_Mes", AseDbType.VarChar, 100)
                p_Mes.Direction = ParameterDirection.Output
                p_Total_Pagar = New AseParameter("@o_Total_Pagar", AseDbType.Money)
                p_Total_Pagar.Direction = ParameterDirection.Output

                With oCommand
                    .Connection = DataContext
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "cob_dramerix..sp_bn_cons_ColegioMixtoImperial"
                    .Parameters.Clear()
                    .Parameters.Add(p_CodAlumno)
                    .Parameters.Add(p_Nombres)
                    .Parameters.Add(p_Jornada)
                    .Parameters.Add(p_Grado)
                    .Parameters.Add(p_Seccion)
                    .Parameters.Add(p_CarreraNivel)
                    .Parameters.Add(p_Mes)
                    .Parameters.Add(p_Total_Pagar)
                End With

                oCommand.Connection.Open()
                oCommand.ExecuteNonQuery()

                ' Not found only when both name and total are null. Only the name field is blanked
                ' in that case.
                If IsDBNull(p_Nombres.Value) And IsDBNull(p_Total_Pagar.Value) Then
                    jnodo.Item("NOMBRE-Y-APELLIDO").InnerXml = " "
                    jTellerCommon.addJTellerNodes(jXML, "1", "Código del alumno ingresado no existe" & vbNewLine & "Favor verifique.", "N", "*")
                    Return jXML.InnerXml
                End If

                'Pagos de otros Servicios
                strNombre = p_Nombres.Value.ToString.PadRight(20, " ").Substring(0, 20).Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u").Replace("ñ", "n").Replace("Ñ", "N")

                jnodo.Item("NOMBRE-Y-APELLIDO").InnerText = strNombre
                ' The text outputs go in through InnerXml and are parsed as markup, while the name
                ' is escaped through InnerText. No CEROS fields are touched here.
                jnodo.Item("JORNADA").InnerXml = p_Jornada.Value
                jnodo.Item("GRADO").InnerXml = p_Grado.Value
                jnodo.Item("SECCION").InnerXml = p_Seccion.Value
                jnodo.Item("CARRERA-O-NIVEL").InnerXml = p_CarreraNivel.Value
                jnodo.Item("MES").InnerXml = p_Mes.Value
                jnodo.Item("VALOR").InnerXml = p_Total_Pagar.Value

                Dim strMensaje = "Código del  alumno: " + strLog + vbNewLine + "Nombre: " + Mid(strNombre.Trim().ToUpper().Replace("'", " ").Replace("&", " ").Replace("Ñ", ""), 1, 30)
                jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

            Else
                jTellerCommon.addJTellerNodes(jXML, "1", "Causa enviada no valida", "N", "*")
                Return jXML.InnerXml
            End If

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If Not oCommand.Connection Is Nothing AndAlso oCommand.Connection.State = ConnectionState.Open Then
                oCommand.Connection.Close()
            End If
            oCommand.Dispose()
            DataContext.Dispose()
        End Try

        Return jXML.InnerXml

    End Function

    ''' <summary>
    ''' Looks up a customer code through a stored procedure, with no cause check. It returns name,
    ''' address, previous and current instalments and total, and blanks CEROS3 and CEROS4.
    ''' </summary>
    Public Shared Function HidroSoluciones(ByVal jTellerXML As String) As String


        Dim DataContext As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("SybaseCxCA"))
        Dim DataCommand As AseCommand = Nothing

        Dim jXML As New System.Xml.XmlDocument
        Dim jnodo As System.Xml.XmlNode

        Dim strCodigo As String
        Dim oCommand As New AseCommand

        Try

            jXML.LoadXml(jTellerXML)
            jnodo = jXML.ChildNodes.Item(1)
            ' Any request with a CODIGO element is processed. No cause element is read.
            strCodigo = jnodo.Item("CODIGO").InnerText.Trim

            Dim p_codigo As AseParameter
            Dim p_nombre As AseParameter
            Dim p_direccion As AseParameter
            Dim p_cuotaanterior As AseParameter
            Dim p_cuotadelmes As AseParameter
            Dim p_totalapagar As AseParameter
            Dim p_tipo As AseParameter

            p_codigo = New AseParameter("@i_codigo", AseDbType.VarChar, 20)
            p_codigo.Direction = ParameterDirection.Input
            p_codigo.Value = strCodigo

            p_tipo = New AseParameter("@i_tipo", AseDbType.VarChar, 20)
            p_tipo.Direction = ParameterDirection.Input
            ' The type argument is fixed to "C" for every call from this function.
            p_tipo.Value = "C"

            p_nombre = New AseParameter("@o_Nombre", AseDbType.VarChar, 100)
            p_nombre.Direction = ParameterDirection.Output
            p_direccion = New AseParameter("@o_Direccion", AseDbType.VarChar, 100)
            p_direccion.Direction = ParameterDirection.Output
            p_cuotaanterior = New AseParameter("@o_Cuota_Anterior", AseDbType.Money)
            p_cuotaanterior.Direction = ParameterDirection.Output
            p_cuotadelmes = New AseParameter("@o_Cuota_del_Mes", AseDbType.Money)
            p_cuotadelmes.Direction = ParameterDirection.Output
            p_totalapagar = New AseParameter("@o_Total_a_Pagar", AseDbType.Money)
            p_totalapagar.Direction = ParameterDirection.Output


            With oCommand
                .Connection = DataContext
                .CommandType = CommandType.StoredProcedure
                .CommandText = "cob_dramerix..sp_pagos_hidrosoluciones_DrameRix"
                .Parameters.Clear()
                .Parameters.Add(p_codigo)
                .Parameters.Add(p_tipo)
                .Parameters.Add(p_nombre)
                .Parameters.Add(p_direccion)
                .Parameters.Add(p_cuotaanterior)
                .Parameters.Add(p_cuotadelmes)
                .Parameters.Add(p_totalapagar)
            End With

            oCommand.Connection.Open()
            oCommand.ExecuteNonQuery()

            ' Only a null total marks the code as missing. The amount fields are then set to the
            ' integer 0, written as "0".
            If IsDBNull(p_totalapagar.Value) Then
                jnodo.Item("NOMBRE").InnerXml = " "
                jnodo.Item("DIRECCION").InnerXml = " "
                jnodo.Item("CUOTA-ANTERIOR").InnerXml = 0
                jnodo.Item("CUOTA-DEL-MES").InnerXml = 0
                jnodo.Item("TOTAL-A-PAGAR").InnerXml = 0
                jnodo.Item("CEROS3").InnerXml = " "
                jnodo.Item("CEROS4").InnerXml = " "
                jTellerCommon.addJTellerNodes(jXML, "1", "Código no existe." & vbNewLine & "Favor verifique.", "N", "*")
                Return jXML.InnerXml
            End If

            ' Name and address are escaped through InnerText. The three Money amounts are
            ' converted to text and placed through InnerXml.
            jnodo.Item("NOMBRE").InnerText = p_nombre.Value
            jnodo.Item("DIRECCION").InnerText = p_direccion.Value
            jnodo.Item("CUOTA-ANTERIOR").InnerXml = p_cuotaanterior.Value
            jnodo.Item("CUOTA-DEL-MES").InnerXml = p_cuotadelmes.Value
            jnodo.Item("TOTAL-A-PAGAR").InnerXml = p_totalapagar.Value
            jnodo.Item("CEROS3").InnerXml = " "
            jnodo.Item("CEROS4").InnerXml = " "

            ' Each amount in the summary passes through CDec and Math.Round to two places, so
            ' 125.4567 shows as 125.46.
            Dim strMensaje = "Código: " + strCodigo + vbNewLine + "Nombre: " & p_nombre.Value & vbNewLine + "Dirección: " & p_direccion.Value & vbNewLine + "Cuota Anterior: " & System.Math.Round(CDec(p_cuotaanterior.Value), 2) & vbNewLine + "Cuota Mes: " & System.Math.Round(CDec(p_cuotadelmes.Value), 2) & vbNewLine + "Total Pago: " & System.Math.Round(CDec(p_totalapagar.Value), 2)
            jTellerCommon.addJTellerNodes(jXML, 0, "", "S", strMensaje)

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jXML, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jXML.InnerXml
        Finally
            If Not oCommand.Connection Is Nothing AndAlso oCommand.Connection.State = ConnectionState.Open Then
                oCommand.Connection.Close()
            End If
            oCommand.Dispose()
            DataContext.Dispose()
        End Try

        Return jXML.InnerXml

    End Function

#End Region


End Class
