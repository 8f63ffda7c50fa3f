' Looks up a declared cheque for a teller request. consultaChequeDeclarado parses the incoming XML
' and reads terminal attributes and account fields. It passes them to getChqData, which runs one
' Sybase batch that calls sp_busca_cheque_cliente and selects its nine output values as one row.
' Those values are written back into the same XML node. When getChqData reports a known procedure
' error, the lookup fields are blanked and the procedure message is returned instead.
Imports Sybase.Data.AseClient
Imports System.Xml


Public Class wsChqD


	''' <summary>
	''' Returns the rewritten request document on every path. Unexpected failures are written into
	''' it through addJTellerNodes with stack trace and message, not thrown.
	''' </summary>
	Shared Function consultaChequeDeclarado(ByVal jTellerXml As String, ByVal tran As String) As String
		Dim mensaje As String
		Dim operacion As String
		Dim myDocument As New Xml.XmlDocument
		Dim xmlNode As Xml.XmlNode
		Dim IdTerminal As String
		Dim IdTerminalPosicion As String
		Dim tipoCuenta As String
		Dim noCta As String
		Dim valorCheque As String
		Dim datos() As String

		Try
			myDocument.LoadXml(jTellerXml)
			xmlNode = myDocument.ChildNodes.Item(1)
			'Validar que el tLLER ENVí transacciones validas
			If tran = "324" Then
				' Transaction 324 maps to "0" and 1324 to "1". Any other code leaves operacion
				' Nothing, which valorSql hands back unchanged. getChqData receives operacion as
				' its moneda argument.
				operacion = "0"
			End If
			If tran = "1324" Then
				operacion = "1"
			End If
			tipoCuenta = xmlNode("QN02-TIPO-CUENTA").InnerXml
			noCta = xmlNode("QN10-NO.-DE-CUENTA").InnerXml
			' Attributes are read by position. The first is passed as the agency (@i_ofi) and the
			' second as the cashier (@i_user), so attribute order in the request matters.
			IdTerminal = myDocument.ChildNodes(1).Attributes(0).InnerText
			IdTerminalPosicion = myDocument.ChildNodes(1).Attributes(1).InnerText
			valorCheque = xmlNode("VALOR-CHEQUE-DE-CAJA").InnerXml

			ReDim datos(8)
			' Slot 0 equal to "Error" marks a recognised procedure message, which is held in slot
			' 1.
			datos = getChqData(myDocument, IdTerminal, IdTerminalPosicion, operacion, tipoCuenta, noCta, valorCheque)

			'Antes de regresar el mensaje a Teller comparar si la transaccion tuvo exito o no.
			If datos(0) = "Error" Then
				' On a known error, the six lookup fields become a single space. The three
				' commission nodes keep what the request carried.
				xmlNode("NUMERO-SERIE").InnerXml = " "
				xmlNode("NO-CHEQUE").InnerXml = " "
				xmlNode("NOMBRE-CUENTA").InnerXml = " "
				xmlNode("CODIGO-CLIENTE").InnerXml = " "
				xmlNode("LUGAR").InnerXml = " "
				xmlNode("FECHA").InnerXml = " "
				poneVaciosXml(xmlNode)
				mensaje = datos(1)
				jTellerCommon.addJTellerNodes(myDocument, 0, "", "N", mensaje)
				consultaChequeDeclarado = myDocument.InnerXml
				Exit Function
			End If

			' Slot order follows the batch's final select: serie, cheque, nombre, codigoCliente,
			' nomCiudad, fecha, then the three commissions.
			xmlNode("NUMERO-SERIE").InnerXml = datos(0)
			xmlNode("NO-CHEQUE").InnerXml = datos(1)
			xmlNode("NOMBRE-CUENTA").InnerXml = datos(2)
			xmlNode("CODIGO-CLIENTE").InnerXml = datos(3)
			xmlNode("LUGAR").InnerXml = datos(4)
			xmlNode("FECHA").InnerXml = datos(5)
			xmlNode("COMISION-CHEQUE-DE-CAJA").InnerXml = datos(6)
			xmlNode("COMISION-PAGO").InnerXml = datos(7)
			xmlNode("COMISION").InnerXml = datos(8)
			poneVaciosXml(xmlNode)
			Dim msgTrnJt As String = "Numero de serie: " & datos(0) & vbNewLine & vbNewLine & "Numero de cheque: " & datos(1)
			jTellerCommon.addJTellerNodes(myDocument, 0, "", "S", msgTrnJt)


			consultaChequeDeclarado = myDocument.InnerXml

		Catch ex As Exception
			jTellerCommon.addJTellerNodes(myDocument, "1", "Error, threw: " & ex.StackTrace & vbCrLf & " " & ex.Message, "N", "0")
			consultaChequeDeclarado = myDocument.InnerXml
		Finally
			myDocument = Nothing
		End Try

	End Function

	''' <summary>
	''' Each named child must exist in the node, or the indexer yields Nothing and the assignment
	''' throws.
	''' </summary>
	Private Shared Sub poneVaciosXml(ByRef xmlNode As Xml.XmlNode)
		xmlNode("NOMBRE").InnerXml = " "
		xmlNode("NOMBRE2").InnerXml = " "
		xmlNode("OBSERVACIONES").InnerXml = " "
		xmlNode("NOMBRE-SOLICITANTE").InnerXml = " "
		xmlNode("IDENTIFICACION").InnerXml = " "
	End Sub

	''' <summary>
	''' Keeps only letters, digits, dot, underscore and hyphen, then collapses hyphen runs into one.
	''' For example, "12--3 4'" becomes "12--34" and then "12-34".
	''' </summary>
	Private Shared Function valorSql(ByVal valor As String) As String
		If valor Is Nothing Then
			Return valor
		End If
		valor = System.Text.RegularExpressions.Regex.Replace(valor, "[^A-Za-z0-9._\-]", "")
		Return System.Text.RegularExpressions.Regex.Replace(valor, "-{2,}", "-")
	End Function

	Private Shared Function getChqData(ByRef xmlD As Xml.XmlDocument, ByVal noAgencia As String, _
	 ByVal cajero As String, ByVal moneda As String, ByVal tipoCuenta As String, ByVal cta As String, _
	 ByVal valorCheque As String) As String()

		Dim errmsg As String
		Dim errmsgTrim As String
		Dim stSql As String
		Dim i As Integer
		Dim resultados(8) As String
		Dim cnx As AseConnection
		Dim cmd As AseCommand
		Dim dr As AseDataReader

		Dim whereClausa As String

		' whereClausa is spliced in just before @o_ii_serie and carries its own trailing comma.
		' When cta is empty, @i_cuenta is left out entirely.
		whereClausa = " "
		Try
			cnx = New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("sybaseChequesDeclarados"))


			If cta <> "" Then
				' The account is the only value sent as a quoted literal, and its single quotes
				' are doubled rather than stripped.
				whereClausa = "@i_cuenta        = '" & Replace(cta, "'", "''") & "',"
			End If

			' The procedure writes into local variables, and the closing select returns them as
			' one nine-column row for the loop below.
			stSql = "declare @w_nombre varchar(40), @w_cod_cliente int, @w_serie varchar(25), @w_cheque int, @w_nom_ciudad varchar(40), @w_fecha varchar(40), @w_comision money, @w_comision_pago money, @w_comision_cliente_externo money" & vbCrLf _
			 & "exec cob_sbancarios..sp_busca_cheque_cliente @i_user          = " & valorSql(cajero) & ",@i_ofi           = " & valorSql(noAgencia) _
			 & ",@i_moneda        = " & valorSql(moneda) & ",@i_tipo_cuenta   = " & valorSql(tipoCuenta) _
			 & ",@i_valorchq   = " & valorSql(valorCheque) & "," & whereClausa _
			 & "@o_ii_serie      = @w_serie out" _
			 & ",@o_ii_cheque     = @w_cheque out" _
			 & ",@o_nombre        = @w_nombre out,@o_cod_cliente   = @w_cod_cliente out" _
			 & ",@o_nom_ciudad   = @w_nom_ciudad out,@o_fecha   = @w_fecha out" _
			 & ",@o_comision   = @w_comision out" _
			 & ",@o_comision_pago   = @w_comision_pago out" _
			 & ",@o_comision_cliente_externo   = @w_comision_cliente_externo out" _
			 & vbCrLf & "select 'serieCheque' = @w_serie," _
			 & "  'cheque' = @w_cheque, 'nombre'=@w_nombre, 'codigoCliente'=@w_cod_cliente," _
			 & " 'nomCiudad'=@w_nom_ciudad, 'fecha'=@w_fecha, 'comision'=@w_comision," _
			 & " 'comision_pago'=@w_comision_pago, 'comision_cliente_externo'=@w_comision_cliente_externo"

			cmd = New AseCommand(stSql, cnx)
			cmd.CommandType = CommandType.Text
			cnx.Open()
			dr = cmd.ExecuteReader()
			' Only the first row is read. Convert.ToString turns NULL columns into empty strings.
			dr.Read()
			For i = 0 To 8
				resultados(i) = Convert.ToString(dr(i))
			Next
			dr.Close()
			getChqData = resultados

		Catch SmallEx As AseException
			' The trimmed message must exactly match one of six texts, each with two spaces after
			' the bracket. A match is returned as data; anything else is rethrown with its stack
			' trace.
			errmsg = Trim(SmallEx.Message)
			errmsgTrim = Trim(errmsg)
			If errmsgTrim = "[sp_busca_cheque_cliente]  No existe usuario" _
			OrElse errmsgTrim = "[sp_busca_cheque_cliente]  EL FUNCIONARIO NO POSEE FORMAS DISPONIBLES" _
			OrElse errmsgTrim = "[sp_busca_cheque_cliente]  CUENTA NO EXISTE" _
			OrElse errmsgTrim = "[sp_busca_cheque_cliente]  No existe producto" _
			OrElse errmsgTrim = "[sp_busca_cheque_cliente]  NO EXISTE DESCRIPCION PARA ESTA CIUDAD" _
			OrElse errmsgTrim = "[sp_busca_cheque_cliente]  Valor debe ser mayor a cero" Then 'Validacion por si se crea un nuevo mensaje
				resultados(0) = "Error"
				resultados(1) = SmallEx.Message
				getChqData = resultados
				Exit Function
			Else
				Throw New Exception(SmallEx.StackTrace & vbCrLf & " " & SmallEx.Message)
			End If

		Catch Exc As Exception
			Throw New Exception(Exc.StackTrace & vbCrLf & " " & Exc.Message)
		Finally
			dr = Nothing
			cmd.Dispose()
			cmd = Nothing
			cnx.Dispose()
			cnx.Close()
			cnx = Nothing
		End Try
	End Function
End Class
