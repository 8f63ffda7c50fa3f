' Validates a remittance document before the teller pays it. It first checks the series and the
' name separator locally, then calls sp_sb_wu_jt over Sybase with values from the request's
' attributes and nodes. The procedure's return value selects the reply text. Empty optional nodes
' are filled with placeholders first. Every outcome, including validation failures and exceptions,
' is written into the request document through addJTellerNodes, and that XML is returned.
Imports Sybase.Data.AseClient
Imports System.Xml


Public Class wsConsWU
	Public Shared Function ValidaDocumento(ByVal jTellerXml As String) As String

		Dim cnx As AseConnection
		Dim cmd As AseCommand
		Dim sql As String
		Dim myDocument As New Xml.XmlDocument
		Dim returned As Integer
		Dim serie As String
		Dim serieLit As String
		Dim serieNum As String
		Dim xmlNode As Xml.XmlNode
		Dim nombreEx As String

		' LoadXml runs before the Try, so malformed input throws to the caller rather than
		' producing a reply document.
		myDocument.LoadXml(jTellerXml)
		xmlNode = myDocument.ChildNodes.Item(1)

		Try
			' The series must be literal-hyphen-number: "AB-1234" gives "AB" and "1234". With
			' "A-1-2", only the first two pieces, "A" and "1", are used.
			serie = xmlNode("SERIE-LITERAL-NUMERICA").InnerXml.Trim
			If serie.Trim.Length = 0 Then 'valida serie literal
				jTellerCommon.addJTellerNodes(myDocument, 1, "Error: Debe ingresar el valor de la serie literal", "N", "0")
				ValidaDocumento = myDocument.OuterXml
				Exit Function
			End If
			If serie.IndexOf("-") = -1 Then
				jTellerCommon.addJTellerNodes(myDocument, 1, "Error: La serie no viene separada de la literal", "N", "0")
				ValidaDocumento = myDocument.OuterXml
				Exit Function
			Else
				serieLit = serie.Split("-")(0)
				serieNum = serie.Split("-")(1)
			End If
			' Names need "/" between names and surnames, but a blank value passes here and later
			' becomes ".".
			nombreEx = xmlNode("NOMBRES-APELLIDOS").InnerXml
			If nombreEx.IndexOf("/") = -1 Then
				If nombreEx.Trim.Length = 0 Then
				Else
					jTellerCommon.addJTellerNodes(myDocument, 1, "No existe el separador entre nombres y apellidos", "N", "0")
					ValidaDocumento = myDocument.OuterXml
					Exit Function
				End If
			End If

			cnx = New AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("sybaseBancaSAT"))
			cnx.Open()
			' If the connection is not open after Open, the else branch replies with a connection
			' error without calling the procedure.
			If cnx.State = ConnectionState.Open Then
				sql = "cob_sbancarios..sp_sb_wu_jt"
				cmd = New AseCommand(sql, cnx)
				cmd.CommandType = CommandType.StoredProcedure
				' @retorno receives the procedure's return value, which is read after
				' ExecuteNonQuery to pick the reply.
				cmd.Parameters.Add("@retorno", AseDbType.Integer)
				cmd.Parameters("@retorno").Direction = Data.ParameterDirection.ReturnValue
				cmd.Parameters.Add("@s_date", AseDbType.DateTime)
				' CDate parses the date attribute, which is then sent as a yyyy-MM-dd string.
				' Unparsable dates throw and reach the catch.
				cmd.Parameters("@s_date").Value = CDate(myDocument.ChildNodes(1).Attributes("date").InnerText).ToString("yyyy-MM-dd")
				cmd.Parameters.Add("@s_ofi", AseDbType.SmallInt)
				cmd.Parameters("@s_ofi").Value = CInt(myDocument.ChildNodes(1).Attributes("agencia").InnerText)
				cmd.Parameters.Add("@t_trn", AseDbType.SmallInt)
				cmd.Parameters("@t_trn").Value = 29429 'codigo de transacción
				cmd.Parameters.Add("@i_tipo", AseDbType.Char)
				cmd.Parameters("@i_tipo").Value = "V"
				cmd.Parameters.Add("@i_serie_lit", AseDbType.Char)
				cmd.Parameters("@i_serie_lit").Value = serieLit
				cmd.Parameters.Add("@i_serie_num", AseDbType.Money)
				cmd.Parameters("@i_serie_num").Value = serieNum
				cmd.Parameters.Add("@i_mtcn", AseDbType.Char)
				cmd.Parameters("@i_mtcn").Value = xmlNode("NUMERO-REMESA").InnerXml
				cmd.Parameters.Add("@i_moneda", AseDbType.TinyInt)
				cmd.Parameters("@i_moneda").Value = 0
				cmd.Parameters.Add("@i_valor", AseDbType.Money)
				' A non-numeric QN10-VALOR makes CDbl throw, and the catch turns that into an
				' error reply.
				cmd.Parameters("@i_valor").Value = CDbl(xmlNode("QN10-VALOR").InnerXml)
				cmd.Parameters.Add("@i_cod_cajero", AseDbType.VarChar)
				' Only the first four characters of the cajero attribute are sent, so "12345"
				' becomes "1234" and shorter values go whole.
				cmd.Parameters("@i_cod_cajero").Value = Mid(myDocument.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)

				cmd.ExecuteNonQuery()

				returned = CInt(cmd.Parameters("@retorno").Value)

				' Placeholders are written after the call, so they change only the returned
				' document. Blank fields get ".", except the beneficiary phone, which gets "0".
				' Each listed node must exist.
				If xmlNode("NOMBRE-EX").InnerXml = "" Then
					xmlNode("NOMBRE-EX").InnerXml = "."
				End If

				If xmlNode("DIRECCION1-EX").InnerXml = "" Then
					xmlNode("DIRECCION1-EX").InnerXml = "."
				End If

				If xmlNode("DIRECCION2-EX").InnerXml = "" Then
					xmlNode("DIRECCION2-EX").InnerXml = "."
				End If
				If xmlNode("TELEFONO-EX").InnerXml = "" Then
					xmlNode("TELEFONO-EX").InnerXml = "."
				End If
				If xmlNode("NOMBRES-APELLIDOS").InnerXml = "" Then
					xmlNode("NOMBRES-APELLIDOS").InnerXml = "."
				End If
				If xmlNode("FECHA").InnerXml = "" Then
					xmlNode("FECHA").InnerXml = "."
				End If
				If xmlNode("TELEFONO-BENEFICARIO").InnerXml = "" Then
					xmlNode("TELEFONO-BENEFICARIO").InnerXml = "0"
				End If
				If xmlNode("DIRECCION-BENEFICIARIO-1").InnerXml = "" Then
					xmlNode("DIRECCION-BENEFICIARIO-1").InnerXml = "."
				End If
				If xmlNode("DIRECCION-BENEFICIARIO-2").InnerXml = "" Then
					xmlNode("DIRECCION-BENEFICIARIO-2").InnerXml = "."
				End If
				If xmlNode("CEDULA").InnerXml = "" Then
					xmlNode("CEDULA").InnerXml = "."
				End If
				If xmlNode("MUNICIPIO").InnerXml = "" Then
					xmlNode("MUNICIPIO").InnerXml = "."
				End If
				If xmlNode("DEPARTAMENTO").InnerXml = "" Then
					xmlNode("DEPARTAMENTO").InnerXml = "."
				End If

				Select Case returned 'Case sobre el valor de retorno del sp sp_sb_wu_jt
					Case 0 'El cheque esta habilitado
						jTellerCommon.addJTellerNodes(myDocument, 0, "", "S", "El documento está habilitado.")
						ValidaDocumento = myDocument.OuterXml
						Exit Function

					Case -1 'Transaccion no habilitada
						jTellerCommon.addJTellerNodes(myDocument, 1, "Transacción no habilitada.", "N", "0")
						ValidaDocumento = myDocument.OuterXml
						Exit Function

					Case -2 'La cuenta es en dolares
						jTellerCommon.addJTellerNodes(myDocument, 1, "Únicamente se puede pagar documentos en quetzales.", "N", "0")
						ValidaDocumento = myDocument.OuterXml
						Exit Function

					Case -3 'El cheque no esta entregado o ya fue retirado
						jTellerCommon.addJTellerNodes(myDocument, 1, "Este documento no está entregado o ya está pagado", "N", "0")
						ValidaDocumento = myDocument.OuterXml
						Exit Function

					Case Else
						' Any other return code is appended after "::" in the message.
						jTellerCommon.addJTellerNodes(myDocument, 1, "Error de aplicación. Por favor intente de nuevo::" & returned, "N", "0")
						ValidaDocumento = myDocument.OuterXml
						Exit Function
				End Select

			Else
				jTellerCommon.addJTellerNodes(myDocument, 1, "Error: No se puede abrir conexión a la base de datos", "N", "0")
				ValidaDocumento = myDocument.OuterXml
				Exit Function
			End If
		Catch Exc As Exception
			' Only the exception message is reported here, without a stack trace.
			jTellerCommon.addJTellerNodes(myDocument, 1, "Error:" & Exc.Message, "N", "0")
			ValidaDocumento = myDocument.OuterXml
		Finally
			' cnx stays Nothing when validation exits early, so Close is skipped in that case.
			If Not cnx Is Nothing Then
				cnx.Close()
			End If
		End Try
	End Function


End Class
