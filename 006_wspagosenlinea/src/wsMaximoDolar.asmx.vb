' Checks a teller transaction against a dollar-amount limit kept in a Sybase ASE database, and
' returns the request XML with the results written into it. Transaccion parses the incoming XML
' and picks the transaction element. Only when that element's VALIDACION field is blank does it
' call sp_monto_maximo_dolares, with inputs chosen by the element's code attribute. The
' procedure's output parameters are copied back into fields of the same element, and
' jTellerCommon.addJTellerNodes appends a success or failure block before the document is
' serialised. Errors inside the Try are logged through writeToBULog and reported in the XML
' instead of thrown.
Imports System.Web.Services
Imports System.Xml
Imports wspagosenlinea.ClienteServicios
Imports Sybase.Data.AseClient

Public Class wsMaximoDolar
    ''' <summary>
    ''' Returns the modified document as a string, and jTellerXml is only read. When VALIDACION
    ''' holds any text, no branch runs and the result stays Nothing.
    ''' </summary>
    Public Shared Function Transaccion(ByRef jTellerXml As String) As String
        Dim xmlDoc As XmlDocument
        Dim Nodo_JTeller As XmlNode
        Dim ConAse As AseConnection
        Dim Cmd As AseCommand
        Dim codReturn As Integer
        Dim strconsMontoIngresado As String

        xmlDoc = New XmlDocument
        xmlDoc.LoadXml(jTellerXml)


        ' Takes the second top-level node, so the input needs a node before the transaction
        ' element, such as an XML declaration. Parsing and the VALIDACION lookup sit outside the
        ' Try, so bad input reaches the caller as an exception.
        Nodo_JTeller = xmlDoc.ChildNodes.Item(1)

        ' Created before the Try so that the Finally block can check its state. The connection
        ' string comes from the ConexionCobCuenta setting.
        ConAse = New AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionCobCuenta"))

        If Nodo_JTeller("VALIDACION").InnerXml.Trim.Length = 0 Then
            Try
                Dim Param_codReturn As AseParameter
                Dim Param_cliente As AseParameter
                Dim Param_nombre_cliente As AseParameter
                Dim Param_estado As AseParameter
                Dim Param_nit As AseParameter
                Dim Param_tasa As AseParameter
                Dim Param_valor As AseParameter

                Dim strCodProducto As String
                Dim strNumCta As String

                ' A return value and six output parameters carry the procedure's results, which
                ' are copied into XML fields after the call.
                Param_codReturn = New AseParameter("@w_return", AseDbType.Integer)
                Param_cliente = New AseParameter("@o_cliente", AseDbType.Integer)
                Param_nombre_cliente = New AseParameter("@o_nombre_cliente", AseDbType.VarChar, 200)
                Param_estado = New AseParameter("@o_estado", AseDbType.Char)
                Param_tasa = New AseParameter("@o_tasa", AseDbType.Money)
                Param_valor = New AseParameter("@o_valor", AseDbType.Money)
                Param_nit = New AseParameter("@o_nit", AseDbType.VarChar, 25)


                Param_codReturn.Direction = System.Data.ParameterDirection.ReturnValue
                Param_cliente.Direction = ParameterDirection.Output
                Param_nombre_cliente.Direction = ParameterDirection.Output
                Param_estado.Direction = ParameterDirection.Output
                Param_tasa.Direction = ParameterDirection.Output
                Param_valor.Direction = ParameterDirection.Output

                Param_nit.Direction = ParameterDirection.Output

                strCodProducto = ""
                strNumCta = ""

                ' Codes 85, 151, 169 and 185 carry no product or account, so PRODUCTO and
                ' NO.-DE-CUENTA are not read for them.
                If CDbl(Nodo_JTeller.Attributes("code").InnerText) = 85 Or _
                    CDbl(Nodo_JTeller.Attributes("code").InnerText) = 151 Or _
                    CDbl(Nodo_JTeller.Attributes("code").InnerText) = 169 Or _
                    CDbl(Nodo_JTeller.Attributes("code").InnerText) = 185 Then
                    strCodProducto = Convert.DBNull.ToString
                    strNumCta = Convert.DBNull.ToString
                Else
                    strCodProducto = Nodo_JTeller("PRODUCTO").InnerXml.Trim
                    strNumCta = Nodo_JTeller("NO.-DE-CUENTA").InnerXml.Trim
                End If

                strconsMontoIngresado = ""

                ConAse.Open()

                Cmd = New AseCommand("sp_monto_maximo_dolares", ConAse)
                Cmd.CommandType = CommandType.StoredProcedure

                Cmd.Parameters.Clear()
                Cmd.Parameters.Add(Param_codReturn)
                Cmd.Parameters.Add(Param_cliente)
                Cmd.Parameters.Add(Param_nombre_cliente)
                Cmd.Parameters.Add(Param_estado)
                Cmd.Parameters.Add(Param_tasa)
                Cmd.Parameters.Add(Param_valor)
                Cmd.Parameters.Add(Param_nit)

                ' The date is sent as month/day/year text.
                Cmd.Parameters.Add("@s_date", Today.ToString("MM/dd/yyyy"))
                ' Only codes 150, 160, 167 and 168 send a product and an account. The product text
                ' must convert to an integer, or the conversion throws into the Catch below.
                If CDbl(Nodo_JTeller.Attributes("code").InnerText) = 150 Or _
                    CDbl(Nodo_JTeller.Attributes("code").InnerText) = 160 Or _
                    CDbl(Nodo_JTeller.Attributes("code").InnerText) = 167 Or _
                    CDbl(Nodo_JTeller.Attributes("code").InnerText) = 168 Then

                    Cmd.Parameters.Add("@i_producto", CType(strCodProducto, Integer))
                    Cmd.Parameters.Add("@i_cta_banco", strNumCta.ToString)
                End If

                Cmd.Parameters.Add("@i_opcion", "N")
                Cmd.Parameters.Add("@t_trn", CType(Nodo_JTeller.Attributes("code").InnerText, Integer))

                'Setteo del monto para la consulta del sp
                Select Case Nodo_JTeller.Attributes("code").InnerText
                    ' The text code is compared numerically with these cases, so "85" matches 85.
                    ' Codes in neither list send no @i_efectivod. Example: code 160 with
                    ' QN10-VALOR "250.00" sends 250, while code 150 reads the EFECTIVO field
                    ' instead.
                    Case 85, 160, 168, 185
                        strconsMontoIngresado = Nodo_JTeller("QN10-VALOR").InnerXml.Trim
                        Cmd.Parameters.Add("@i_efectivod", CDbl(strconsMontoIngresado))
                    Case 150, 151, 167, 169
                        strconsMontoIngresado = Nodo_JTeller("EFECTIVO").InnerXml.Trim
                        Cmd.Parameters.Add("@i_efectivod", CDbl(strconsMontoIngresado))
                End Select

                Cmd.ExecuteNonQuery()

                ' Zero is the only return value treated as success. Any other value produces the
                ' failure block in the Else branch.
                codReturn = CType(Param_codReturn.Value, Integer)

                If codReturn = 0 Then
                    Dim strMensajeRespuesta As String
                    strMensajeRespuesta = ""


                    ' Only these four codes, the same ones that sent an account, get the customer
                    ' name back from the procedure, and a null name becomes one space.
                    If CDbl(Nodo_JTeller.Attributes("code").InnerText) = 160 Or _
                        CDbl(Nodo_JTeller.Attributes("code").InnerText) = 150 Or _
                        CDbl(Nodo_JTeller.Attributes("code").InnerText) = 167 Or _
                        CDbl(Nodo_JTeller.Attributes("code").InnerText) = 168 Then
                        ' Setting InnerText stores the value as plain text, so characters like
                        ' & or < in the name are escaped in the reply.
                        Nodo_JTeller("NOMBRES").InnerText = CStr(IIf(Param_nombre_cliente.Value Is Convert.DBNull, " ", Param_nombre_cliente.Value))
                    End If

                    ' For 85 and 185 the caller's name is kept, but an empty NOMBRES gets one
                    ' space.
                    If CDbl(Nodo_JTeller.Attributes("code").InnerText) = 85 Or _
                        CDbl(Nodo_JTeller.Attributes("code").InnerText) = 185 Then
                        If Nodo_JTeller("NOMBRES").InnerXml.ToString.Length = 0 Then Nodo_JTeller("NOMBRES").InnerXml = " "
                    End If

                    ' Codes 85, 160, 168 and 185 receive the rate, the NIT (N/A when null) and the
                    ' returned value in both EFECTIVO and TOTAL. Codes 150 and 167 get 0.00 or a
                    ' space for null outputs. Codes 151 and 169 keep their own customer fields,
                    ' and any blank one becomes a single space.
                    Select Case Nodo_JTeller.Attributes("code").InnerText
                        Case 85, 160, 168, 185
                            Nodo_JTeller("QN10-TIPO-DE-CAMBIO").InnerXml = Param_tasa.Value
                            Nodo_JTeller("NIT").InnerXml = IIf(Param_nit.Value Is Convert.DBNull, "N/A", Param_nit.Value)

                            Nodo_JTeller("EFECTIVO").InnerXml = Param_valor.Value
                            Nodo_JTeller("TOTAL").InnerXml = Param_valor.Value

                        Case 150, 167
                            Nodo_JTeller("QN10-TIPO-DE-CAMBIO").InnerXml = IIf(Param_tasa.Value Is Convert.DBNull, "0.00", Param_tasa.Value)
                            Nodo_JTeller("NIT").InnerXml = IIf(Param_nit.Value Is Convert.DBNull, " ", Param_nit.Value)
                            Nodo_JTeller("QN10-VALOR").InnerXml = IIf(Param_valor.Value Is Convert.DBNull, "0.00", Param_valor.Value)

                        Case 151, 169
                            Nodo_JTeller("QN10-TIPO-DE-CAMBIO").InnerXml = Param_tasa.Value
                            Nodo_JTeller("QN10-VALOR").InnerXml = Param_valor.Value
                            Nodo_JTeller("PAIS").InnerXml = IIf(Nodo_JTeller("PAIS").InnerXml.Trim.Length = 0, " ", Nodo_JTeller("PAIS").InnerXml)
                            Nodo_JTeller("PASAPORTE").InnerXml = IIf(Nodo_JTeller("PASAPORTE").InnerXml.Trim.Length = 0, " ", Nodo_JTeller("PASAPORTE").InnerXml)
                            Nodo_JTeller("PRIMER-NOMBRE").InnerXml = IIf(Nodo_JTeller("PRIMER-NOMBRE").InnerXml.Trim.Length = 0, " ", Nodo_JTeller("PRIMER-NOMBRE").InnerXml)
                            Nodo_JTeller("SEGUNDO-NOMBRE").InnerXml = IIf(Nodo_JTeller("SEGUNDO-NOMBRE").InnerXml.Trim.Length = 0, " ", Nodo_JTeller("SEGUNDO-NOMBRE").InnerXml)
                            Nodo_JTeller("PRIMER-APELLIDO").InnerXml = IIf(Nodo_JTeller("PRIMER-APELLIDO").InnerXml.Trim.Length = 0, " ", Nodo_JTeller("PRIMER-APELLIDO").InnerXml)
                            Nodo_JTeller("SEGUNDO-APELLIDO").InnerXml = IIf(Nodo_JTeller("SEGUNDO-APELLIDO").InnerXml.Trim.Length = 0, " ", Nodo_JTeller("SEGUNDO-APELLIDO").InnerXml)
                            Nodo_JTeller("DIRECCION1").InnerXml = IIf(Nodo_JTeller("DIRECCION1").InnerXml.Trim.Length = 0, " ", Nodo_JTeller("DIRECCION1").InnerXml)
                    End Select

                    ' Compares the code as text. Every other code has its origin-of-funds fields
                    ' trimmed, or set to one space when blank.
                    If Not "160" = Nodo_JTeller.Attributes("code").InnerText And Not "168" = Nodo_JTeller.Attributes("code").InnerText Then
                        Nodo_JTeller("ORIGEN-DE-LOS-FONDOS").InnerXml = IIf(Nodo_JTeller("ORIGEN-DE-LOS-FONDOS").InnerXml.Trim.Length = 0, " ", Nodo_JTeller("ORIGEN-DE-LOS-FONDOS").InnerXml.Trim)
                        Nodo_JTeller("ORIGEN-FONDOS--OTROS-").InnerXml = IIf(Nodo_JTeller("ORIGEN-FONDOS--OTROS-").InnerXml.Trim.Length = 0, " ", Nodo_JTeller("ORIGEN-FONDOS--OTROS-").InnerXml.Trim)
                    End If

                    ' These four codes report just "0" as the message. The others get three lines:
                    ' Cliente, Nombre and Estado, with *** when no state came back.
                    If CDbl(Nodo_JTeller.Attributes("code").InnerText) = 85 Or _
                        CDbl(Nodo_JTeller.Attributes("code").InnerText) = 151 Or _
                        CDbl(Nodo_JTeller.Attributes("code").InnerText) = 169 Or _
                        CDbl(Nodo_JTeller.Attributes("code").InnerText) = 185 Then
                        strMensajeRespuesta = "0"
                    Else
                        strMensajeRespuesta += "Cliente: " & CStr(IIf(Param_cliente.Value Is Convert.DBNull, " ", Param_cliente.Value)).Trim & vbCrLf
                        strMensajeRespuesta += "Nombre: " & CStr(IIf(Param_nombre_cliente.Value Is Convert.DBNull, " ", Param_nombre_cliente.Value)).Trim & vbCrLf
                        strMensajeRespuesta += "Estado: " & CStr(IIf(Param_estado.Value Is Convert.DBNull, "***", Param_estado.Value)).Trim
                    End If

                    ' Success passes "0" and "S" with the message above, while the failure call
                    ' below passes 1, a fixed text and "N".
                    jTellerCommon.addJTellerNodes(xmlDoc, "0", "", "S", strMensajeRespuesta)
                Else
                    jTellerCommon.addJTellerNodes(xmlDoc, 1, "No hay datos para esta cuenta ó no ingreso valor Dólares ", "N", "0")
                End If

                ' The state check makes the repeated close in Finally do nothing after a normal
                ' run.
                If ConAse.State = System.Data.ConnectionState.Open Then
                    ConAse.Close()
                    Cmd.Dispose()
                End If

                Transaccion = xmlDoc.OuterXml
            Catch ex As Exception
                ' The log entry holds the whole request XML and the stack trace. The caller then
                ' gets the document with a failure block carrying the exception message.
                writeToBULog("[Maximo Dolar][" & "Problema al ejecutar el sp_monto_maximo_dolares. " + ex.Message & "][" & xmlDoc.InnerXml & "]" & vbCrLf & ex.StackTrace)
                'Catcheando Excepciones
                jTellerCommon.addJTellerNodes(xmlDoc, 1, "Problema al ejecutar el sp_monto_maximo_dolares. " & ex.Message, "N", "0")
                Transaccion = xmlDoc.OuterXml
            Finally
                If ConAse.State = System.Data.ConnectionState.Open Then
                    ConAse.Close()
                    Cmd.Dispose()
                End If
            End Try
        End If
    End Function
End Class
