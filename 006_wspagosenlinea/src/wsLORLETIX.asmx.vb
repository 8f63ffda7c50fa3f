' Handles teller requests to pay receipts, sent as XML. Each public Shared function parses the
' request, checks its payment fields, calls the wsPagoLORLETIX.Service proxy and writes the
' provider's reply into the same document, which it returns as a string. A payment takes three
' calls that share no server state. The query fills NO-TRANSACCION, NO-OPERACION and
' NOMBRE-PATRONO, the confirmation sends those values back and fills MARCA-CAJA, NO-OPERACION,
' SECUENCIA and FECHA, and the reversal reads those same elements. The _Offline variants follow
' the same flow but pass True to the provider. Errors, including exceptions caught in each method,
' are written into the returned document through jTellerCommon.addJTellerNodes.
Imports System.Data.OracleClient
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Xml
Imports System.Web.Mail

''' <summary>
''' The class has no fields. Each Shared method builds its own XmlDocument and service proxy on
''' every call, so the caller must carry the transaction identifiers from one step to the next
''' inside the XML it sends.
''' </summary>
Public Class wsLORLETIX

    ' WEB SERVICES AGENCIAS PAGOS LORLETIX

#Region " Web Services Pagos en Linea LORLETIX "


    ''' <summary>
    ''' Online query of a receipt before payment. On success it fills NO-TRANSACCION, NO-OPERACION
    ''' and the employer name, which PagoLORLETIX later reads back from its own request.
    ''' </summary>
    Public Shared Function ConsultaPagoLORLETIX(ByVal xml As String) As String

        ' The request document is also the response. Fields are read from it and some are
        ' overwritten with provider results, and its markup is returned on every path, including
        ' the early validation exits.
        Dim xmlInput As New XmlDocument()
        Dim agencia As String
        Dim cajero As String

        Dim importeEfectivo As Double
        Dim importeCheque As Double
        Dim chequesOBancos As Double

        Dim codigo_de_banco As Integer
        Dim cod_recibo    As String
        Dim monto_qn10    As Double
        Dim fecha_limite  As String
        Dim firma         As String
        Dim num_recibo    As String
        Dim banco         As String

        ' A new proxy is created per call. SolicitudPagoLORLETIX, ConfirmacionPagoLORLETIX and
        ' AnulacionPagoLORLETIX are the only provider operations this class uses.
        Dim servicioLORLETIX  As New wspagosenlinea.wsPagoLORLETIX.Service
        Dim objRespuestaSolicitudLORLETIX As wspagosenlinea.wsPagoLORLETIX.RespuestaSolicitudLORLETIX


        Try

            xmlInput.LoadXml(xml)

            ' ChildNodes(1) is the document's second child node, so the element carrying the
            ' agencia and cajero attributes must come after one other node, such as an XML
            ' declaration. A missing attribute yields Nothing, and the resulting exception is
            ' reported by the Catch.
            agencia = xmlInput.ChildNodes(1).Attributes("agencia").InnerText
            ' Mid keeps at most the first four characters. For example, 'CJ01234' becomes 'CJ01',
            ' and a shorter id passes through whole.
            cajero = Mid(xmlInput.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)

            ' Every element read or written below must exist in the request. Item returns Nothing
            ' for an absent child, and the NullReferenceException that follows becomes an error
            ' reply through the Catch.
            With xmlInput.ChildNodes.Item(1)
                ' Prefixing '0' lets an empty amount parse as 0 instead of throwing. For example,
                ' '' becomes '0', and '150.25' becomes '0150.25', which is 150.25.
                importeEfectivo = CDbl(Trim("0" & Trim(.Item("EFECTIVO").InnerXml)))
                importeCheque = CDbl(Trim("0" & Trim(.Item("CHEQUE-PROPIO").InnerXml)))
                chequesOBancos = CDbl(Trim("0" & .Item("CHEQUES-O-BANCOS").InnerXml))

                monto_qn10 = CDbl(Trim("0" & .Item("QN10-VALOR").InnerXml))

                cod_recibo = Trim(.Item("COD-RECIBO").InnerXml)
                num_recibo = Trim(.Item("NUM-RECIBO").InnerXml)
                fecha_limite = Trim(.Item("FECHA-VENCIMIENTO").InnerXml)
                firma = Trim(.Item("FIRMA-ELECTRONICA").InnerXml)

                ' Read without Trim, so any non-empty text, spaces included, counts as a cheque
                ' type in the empty-type check below.
                Dim ch_tipoCheque As String = .Item("TIPO-DE-CHEQUE").InnerXml
                banco = .Item("CODIGO-DE-BANCO").InnerXml

                ' An empty bank code becomes 0. The cheque branch rejects 0, and the cash branch
                ' also rejects it because cash requires 999. Any other text that is not an integer
                ' makes CInt throw into the Catch.
                If banco = "" Then
                    codigo_de_banco = 0
                Else
                    codigo_de_banco = CInt(.Item("CODIGO-DE-BANCO").InnerXml)
                End If

                Dim ch_numeroCheque As String = .Item("NUMERO-DE-CHEQUE").InnerXml
                ' QN11-VALOR receives the raw QN10-VALOR text before any validation, so the copy
                ' is present even in rejected replies.
                .Item("QN11-VALOR").InnerXml = .Item("QN10-VALOR").InnerXml

                ' ----------------------------------------------------------------------
                ' valida que no vengan pagos mixtos 
                ' ----------------------------------------------------------------------
                If importeEfectivo <> 0 AndAlso (importeCheque + chequesOBancos) <> 0 Then
                    ' Reached when cash is nonzero and the two cheque amounts add up to nonzero.
                    ' For example, EFECTIVO 100 with CHEQUE-PROPIO 50 is refused, while EFECTIVO
                    ' 100 alone goes on to the next rules.
                    jTellerCommon.addJTellerNodes(xmlInput, "1", "No se permiten pagos mixtos.", "N", "0")
                    Return xmlInput.InnerXml
                End If

                ' ----------------------------------------------------------------------
                ' valida cheques DRAMERIX 
                ' ----------------------------------------------------------------------
                If ch_tipoCheque = "" Then
                    ' The empty type is replaced with a dot before returning, so the element goes
                    ' back holding a value. Any non-empty type, whatever its text, passes this
                    ' test.
                    .Item("TIPO-DE-CHEQUE").InnerXml = "."
                    jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe de ingresar un tipo de cheque válido. Para efectivo coloque EF", "N", "0")
                    Return xmlInput.InnerXml
                End If

                ' For any cheque amount, the cheque number must parse to nonzero and the bank code
                ' must be neither 0 (empty) nor 999. This CDbl has no '0' prefix, so a cheque
                ' number that is not a number ends in the Catch.
                If importeCheque <> 0 OrElse chequesOBancos <> 0 Then
                    If CDbl(ch_numeroCheque) = 0 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe de ingresar un numero de cheque.", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                    If codigo_de_banco = 0 OrElse codigo_de_banco = 999 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe de ingresar un codigo de banco valido.", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                End If

                ' Cash payments must leave the cheque number empty or zero and carry bank code
                ' 999. For example, EFECTIVO 200 with an empty CODIGO-DE-BANCO gives
                ' codigo_de_banco 0 and is refused by the second test.
                If importeEfectivo <> 0 Then
                    If CDbl("0" & Trim(ch_numeroCheque)) <> 0 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe dejar vacío el numero de cheque.", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                    If codigo_de_banco <> 999 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "NO debe dejar vació el código de banco (colocar 999)", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                End If

                ' Bank code 44 is required for CHEQUE-PROPIO and refused for CHEQUES-O-BANCOS, so
                ' the two cheque kinds never accept the same code. These rules run only after the
                ' earlier ones have passed.
                If importeCheque <> 0 And codigo_de_banco <> 44 Then
                    jTellerCommon.addJTellerNodes(xmlInput, 1, "Si es un cheque propio el código de banco debe ser Daldevio", "N", "0")
                    ' For an XmlDocument, OuterXml holds the same markup as InnerXml, so this
                    ' return gives the caller the same shape as the other exits.
                    Return xmlInput.OuterXml
                End If

                If chequesOBancos <> 0 And codigo_de_banco = 44 Then
                    jTellerCommon.addJTellerNodes(xmlInput, 1, "Si se ingresa cheque de otro banco el código no puede ser daldevio", "N", "0")
                    Return xmlInput.OuterXml
                End If


                ' Only agency "777" is sent with Medio.DrameRix, and every other agency, an
                ' empty one included, goes as Medio.Cajas. False and the empty name mark the
                ' online path; the offline methods pass True and the name from the request.
                If agencia = "777" Then
                    objRespuestaSolicitudLORLETIX = servicioLORLETIX.SolicitudPagoLORLETIX(wsPagoLORLETIX.Medio.DrameRix, agencia, cod_recibo, num_recibo, importeEfectivo, chequesOBancos, importeCheque, monto_qn10, _
                                                  fecha_limite, firma, cajero, False, "")
                Else
                    ' Argument order matters here. SolicitudPagoLORLETIX takes chequesOBancos
                    ' before importeCheque, while ConfirmacionPagoLORLETIX takes importeCheque
                    ' first.
                    objRespuestaSolicitudLORLETIX = servicioLORLETIX.SolicitudPagoLORLETIX(wsPagoLORLETIX.Medio.Cajas, agencia, cod_recibo, num_recibo, importeEfectivo, chequesOBancos, importeCheque, monto_qn10, _
                                                  fecha_limite, firma, cajero, False, "")
                End If

                ' CodigoRespuesta is compared as a number, so '00' also counts as success, and a
                ' code that is not numeric throws into the Catch. On failure every output field is
                ' set to a dot, so identifiers sent in the request don't go back as if they were
                ' new.
                If CDbl(objRespuestaSolicitudLORLETIX.CodigoRespuesta) <> 0 Then
                    .Item("MARCA-CAJA").InnerXml = "."
                    .Item("FECHA").InnerXml = "."
                    .Item("NO-TRANSACCION").InnerXml = "."
                    .Item("NO-OPERACION").InnerXml = "."
                    .Item("NOMBRE-PATRONO").InnerXml = "."
                    ' The user-facing message from MensajeRespuestaUsuario is wrapped in CDATA, so
                    ' characters such as & or < in it stay literal text. The offline query sends
                    ' MensajeRespuesta without the wrapper.
                    jTellerCommon.addJTellerNodes(xmlInput, "1", "<![CDATA[ " & objRespuestaSolicitudLORLETIX.MensajeRespuestaUsuario & "]]>", "N", "0")
                Else
                    .Item("MARCA-CAJA").InnerXml = "."
                    .Item("FECHA").InnerXml = "."
                    .Item("NO-TRANSACCION").InnerXml = objRespuestaSolicitudLORLETIX.NoTransaccion
                    .Item("NO-OPERACION").InnerXml = objRespuestaSolicitudLORLETIX.NumeroOperacion
                    ' Assigning InnerXml parses markup, so the name is wrapped in CDATA to keep an
                    ' & or < in it from breaking the assignment. MARCA-CAJA and FECHA stay as dots
                    ' until the confirmation fills them.
                    .Item("NOMBRE-PATRONO").InnerXml = "<![CDATA[ " & objRespuestaSolicitudLORLETIX.NombrePatrono & "]]>"

                    Dim msglog As String = "Nombre Patrono: " & objRespuestaSolicitudLORLETIX.NombrePatrono
                    ' The success reply carries code 0 and flag S, and passes the employer name as
                    ' the last argument where the confirmation passes a fixed message.
                    jTellerCommon.addJTellerNodes(xmlInput, CStr(0), " ", "S", msglog)
                End If

            End With

        Catch ex As Exception
            ' Only this method appends the stack trace to the error text. The other methods report
            ' ex.Message alone.
            jTellerCommon.addJTellerNodes(xmlInput, "1", ex.Message & " -> " & ex.StackTrace, "N", "0")
        End Try

        ' Reached after either provider branch and after the Catch. The early validation exits
        ' return before any provider call.
        Return xmlInput.InnerXml

    End Function

    ''' <summary>
    ''' Confirms a payment already queried. NO-TRANSACCION and NO-OPERACION must be the values
    ''' ConsultaPagoLORLETIX returned. All query validations are repeated here because the confirmation
    ''' request can differ from the query.
    ''' </summary>
    Public Shared Function PagoLORLETIX(ByVal xml As String) As String

        Dim xmlInput As New XmlDocument()
        Dim agencia As String
        Dim cajero As String

        Dim importeEfectivo As Double
        Dim importeCheque As Double
        Dim chequesOBancos As Double

        Dim qn10_valor As Double
        Dim codigo_de_banco As Integer
        Dim codigo_recibo As String
        Dim numero_recibo As String
        Dim banco1 As String
        Dim fecha_limite As String
        Dim firma         As String

        Dim no_transac    As String
        Dim no_op         As String

        Dim servicioLORLETIX  As New wspagosenlinea.wsPagoLORLETIX.Service

        Dim objRespuestaPagoLORLETIX As wspagosenlinea.wsPagoLORLETIX.RespuestaPagoLORLETIX

        Try

            xmlInput.LoadXml(xml)

            agencia = xmlInput.ChildNodes(1).Attributes("agencia").InnerText
            cajero = Mid(xmlInput.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)

            With xmlInput.ChildNodes.Item(1)

                importeEfectivo = CDbl(Trim("0" & Trim(.Item("EFECTIVO").InnerXml)))
                importeCheque = CDbl(Trim("0" & Trim(.Item("CHEQUE-PROPIO").InnerXml)))
                chequesOBancos = CDbl(Trim("0" & .Item("CHEQUES-O-BANCOS").InnerXml))

                ' The confirmation sends QN10-VALOR as parsed here, while QN11-VALOR gets its raw
                ' text below, as in the query.
                qn10_valor = CDbl(Trim("0" & .Item("QN10-VALOR").InnerXml))
                codigo_recibo = Trim(.Item("COD-RECIBO").InnerXml)
                numero_recibo = Trim(.Item("NUM-RECIBO").InnerXml)
                fecha_limite = Trim(.Item("FECHA-VENCIMIENTO").InnerXml)
                firma = Trim(.Item("FIRMA-ELECTRONICA").InnerXml)

                ' The query's identifiers are read untrimmed and go to the provider as strings.
                ' Nothing here checks whether they are empty, so their validity is left to
                ' ConfirmacionPagoLORLETIX.
                no_transac = .Item("NO-TRANSACCION").InnerXml
                no_op = .Item("NO-OPERACION").InnerXml
                Dim ch_tipoCheque As String = .Item("TIPO-DE-CHEQUE").InnerXml
                banco1 = .Item("CODIGO-DE-BANCO").InnerXml
                If banco1 = "" Then
                    codigo_de_banco = 0
                Else
                    codigo_de_banco = CInt(.Item("CODIGO-DE-BANCO").InnerXml)
                End If
                Dim ch_numeroCheque As String = .Item("NUMERO-DE-CHEQUE").InnerXml

                .Item("QN11-VALOR").InnerXml = .Item("QN10-VALOR").InnerXml


                ' ----------------------------------------------------------------------
                ' valida que no vengan pagos mixtos 
                ' ----------------------------------------------------------------------
                If importeEfectivo <> 0 AndAlso (importeCheque + chequesOBancos) <> 0 Then
                    ' The same rule as in the query. Cash together with a nonzero cheque total is
                    ' refused before the provider is contacted.
                    jTellerCommon.addJTellerNodes(xmlInput, "1", "No se permiten pagos mixtos.", "N", "0")
                    Return xmlInput.InnerXml
                End If

                ' ----------------------------------------------------------------------
                ' valida cheques DRAMERIX 
                ' ----------------------------------------------------------------------
                If ch_tipoCheque = "" Then
                    .Item("TIPO-DE-CHEQUE").InnerXml = "."
                    jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe de ingresar un tipo de cheque válido. Para efectivo coloque EF", "N", "0")
                    Return xmlInput.InnerXml
                End If

                If importeCheque <> 0 OrElse chequesOBancos <> 0 Then
                    ' As in the query, this CDbl has no '0' prefix, so a cheque number that is not
                    ' a number reaches the Catch instead of this message.
                    If CDbl(ch_numeroCheque) = 0 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe de ingresar un numero de cheque.", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                    If codigo_de_banco = 0 OrElse codigo_de_banco = 999 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe de ingresar un codigo de banco valido.", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                End If

                If importeEfectivo <> 0 Then
                    If CDbl("0" & Trim(ch_numeroCheque)) <> 0 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe dejar vacío el numero de cheque.", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                    If codigo_de_banco <> 999 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "NO debe dejar vació el código de banco (colocar 999)", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                End If

                ' Bank 44 for an own cheque, and anything but 44 for other banks' cheques, is
                ' checked again because the confirmation request is parsed independently of the
                ' query.
                If importeCheque <> 0 And codigo_de_banco <> 44 Then
                    jTellerCommon.addJTellerNodes(xmlInput, 1, "Si es un cheque propio el código de banco debe ser Daldevio", "N", "0")
                    Return xmlInput.OuterXml
                End If

                If chequesOBancos <> 0 And codigo_de_banco = 44 Then
                    jTellerCommon.addJTellerNodes(xmlInput, 1, "Si se ingresa cheque de otro banco el código no puede ser daldevio", "N", "0")
                    Return xmlInput.OuterXml
                End If

                ' FIN VALIDACIONES

                If agencia = "777" Then
                    ' Besides the query's arguments, the confirmation sends the query identifiers,
                    ' a fixed 0, the bank code and the raw cheque number text. False and the empty
                    ' name select the online path, as in the query.
                    objRespuestaPagoLORLETIX = servicioLORLETIX.ConfirmacionPagoLORLETIX(wsPagoLORLETIX.Medio.DrameRix, no_transac, no_op, agencia, codigo_recibo, numero_recibo, qn10_valor, importeEfectivo, importeCheque, chequesOBancos, fecha_limite, firma, cajero, 0, _
                        codigo_de_banco, ch_numeroCheque, False, "")
                Else
                    objRespuestaPagoLORLETIX = servicioLORLETIX.ConfirmacionPagoLORLETIX(wsPagoLORLETIX.Medio.Cajas, no_transac, no_op, agencia, codigo_recibo, numero_recibo, qn10_valor, importeEfectivo, importeCheque, chequesOBancos, fecha_limite, firma, cajero, 0, _
                        codigo_de_banco, ch_numeroCheque, False, "")
                End If

                If CDbl(objRespuestaPagoLORLETIX.CodigoRespuesta) <> 0 Then
                    ' Unlike the query, a failure leaves the output fields as the request sent
                    ' them, and the message is added without CDATA.
                    jTellerCommon.addJTellerNodes(xmlInput, "1", objRespuestaPagoLORLETIX.MensajeRespuesta, "N", "0")
                Else
                    .Item("MARCA-CAJA").InnerXml = objRespuestaPagoLORLETIX.MarcaCaja 'esto es realmente un numero unico refernciado con la boleta
                    ' NO-OPERACION is overwritten, and SECUENCIA receives the same
                    ' NumeroOperacion. ReversaLORLETIX later reads MARCA-CAJA, NO-OPERACION and
                    ' FECHA from these elements, so the caller must keep this reply to reverse the
                    ' payment.
                    .Item("NO-OPERACION").InnerXml = objRespuestaPagoLORLETIX.NumeroOperacion
                    .Item("SECUENCIA").InnerXml = objRespuestaPagoLORLETIX.NumeroOperacion
                    .Item("FECHA").InnerXml = objRespuestaPagoLORLETIX.FechaTransaccion

                    ' A success is marked with code 0, flag S and a fixed message, matching the
                    ' pattern of the query's success call.
                    jTellerCommon.addJTellerNodes(xmlInput, "0", "", "S", "PAGO REALIZADO CON EXITO")
                End If

            End With

        Catch ex As Exception

            ' If LoadXml itself failed, xmlInput is still empty when it reaches this call.
            jTellerCommon.addJTellerNodes(xmlInput, "1", ex.Message, "N", "0")

        End Try

        ' Returned from both provider branches and from the Catch. The validation exits above
        ' return earlier with their own error nodes.
        Return xmlInput.InnerXml


    End Function

    ''' <summary>
    ''' Reverses a confirmed payment. It sends the query and confirmation identifiers and the
    ''' amounts to AnulacionPagoLORLETIX without checking any payment rule, and reports only the
    ''' provider's verdict.
    ''' </summary>
    Public Shared Function ReversaLORLETIX(ByVal xml As String) As String

        Dim xmlInput As New XmlDocument()
        Dim agencia As String
        Dim cajero As String
        Dim ImporteEfectivo As Double
        Dim importeCheque As Double
        Dim chequesOBancos As Double

        Dim qn10_valor   As Double
        Dim codigo_recibo As String
        Dim numero_recibo As String
        Dim fecha_limite  As String
        Dim firma         As String
        Dim no_transac    As String
        Dim marca_caja    As String
        Dim no_op         As String
        Dim fecha         As String

        Dim servicioLORLETIX  As New wspagosenlinea.wsPagoLORLETIX.Service

        Dim objRespuestaAnulacionPagoLORLETIX As wspagosenlinea.wsPagoLORLETIX.ReversaPagoLORLETIX

        Try

            xmlInput.LoadXml(xml)

            agencia = xmlInput.ChildNodes(1).Attributes("agencia").InnerText
            cajero = Mid(xmlInput.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)

            With xmlInput.ChildNodes.Item(1)

                ' Without the '0' prefix used in the other methods, each amount element must hold
                ' a number. An empty one makes CDbl throw, and the Catch returns the error.
                ImporteEfectivo = CDbl(Trim(.Item("EFECTIVO").InnerXml))  ' efectivo
                importeCheque = CDbl(Trim(.Item("CHEQUE-PROPIO").InnerXml)) ' cheques
                chequesOBancos = CDbl(Trim(.Item("CHEQUES-O-BANCOS").InnerXml))

                qn10_valor = CDbl(Trim(.Item("QN10-VALOR").InnerXml))
                codigo_recibo = Trim(.Item("COD-RECIBO").InnerXml)
                numero_recibo = Trim(.Item("NUM-RECIBO").InnerXml)
                fecha_limite = Trim(.Item("FECHA-VENCIMIENTO").InnerXml)
                firma = Trim(.Item("FIRMA-ELECTRONICA").InnerXml)

                ' These four values come from earlier replies: NO-TRANSACCION from the query, and
                ' MARCA-CAJA, NO-OPERACION and FECHA from the confirmation. Unlike in the
                ' confirmation, they are trimmed before use.
                no_transac = Trim(.Item("NO-TRANSACCION").InnerXml)
                marca_caja = Trim(.Item("MARCA-CAJA").InnerXml)
                no_op = Trim(.Item("NO-OPERACION").InnerXml)
                fecha = Trim(.Item("FECHA").InnerXml)

                If agencia = "777" Then
                    ' The fixed '***' and False are passed in the same positions in both branches.
                    ' Only the Medio value depends on agencia being '777'.
                    objRespuestaAnulacionPagoLORLETIX = servicioLORLETIX.AnulacionPagoLORLETIX(wsPagoLORLETIX.Medio.DrameRix, no_transac, agencia, no_op, marca_caja, fecha, cajero, "***", codigo_recibo, numero_recibo, qn10_valor, ImporteEfectivo, importeCheque, chequesOBancos, fecha_limite, firma, False)
                Else
                    objRespuestaAnulacionPagoLORLETIX = servicioLORLETIX.AnulacionPagoLORLETIX(wsPagoLORLETIX.Medio.Cajas, no_transac, agencia, no_op, marca_caja, fecha, cajero, "***", codigo_recibo, numero_recibo, qn10_valor, ImporteEfectivo, importeCheque, chequesOBancos, fecha_limite, firma, False)
                End If


                ' Success is a numeric code of 0. The method writes no element itself, so the
                ' reply differs from the request only by what addJTellerNodes adds.
                If CDbl(objRespuestaAnulacionPagoLORLETIX.CodigoRespuesta) <> 0 Then
                    jTellerCommon.addJTellerNodes(xmlInput, "1", objRespuestaAnulacionPagoLORLETIX.MensajeRespuesta, "N", "0")
                Else
                    jTellerCommon.addJTellerNodes(xmlInput, "0", "", "S", "REVERSA REALIZADA CON ÉXITO")
                End If

            End With

        Catch ex As Exception

            ' As in the other methods, any exception, including a failed parse or a missing
            ' element, ends here with code 1 and flag N.
            jTellerCommon.addJTellerNodes(xmlInput, "1", ex.Message, "N", "0")

        End Try

        Return xmlInput.InnerXml

    End Function


    ' OFFLINE

    Public Shared Function ConsultaPagoLORLETIX_Offline(ByVal xml As String) As String

        Dim xmlInput As New XmlDocument()
        Dim agencia As String
        Dim cajero As String

        Dim importeEfectivo As Double
        Dim importeCheque As Double
        Dim chequesOBancos As Double

        Dim codigo_de_banco As Integer
        Dim cod_recibo    As String
        Dim monto_qn10    As Double
        Dim fecha_limite  As String
        Dim firma         As String
        Dim num_recibo    As String

        Dim servicioLORLETIX  As New wspagosenlinea.wsPagoLORLETIX.Service
        Dim objRespuestaSolicitudLORLETIX As wspagosenlinea.wsPagoLORLETIX.RespuestaSolicitudLORLETIX

        Dim Nombre_patrono As String = ""
        Dim banco_str As String = ""

        Try

            xmlInput.LoadXml(xml)

            agencia = xmlInput.ChildNodes(1).Attributes("agencia").InnerText
            cajero = Mid(xmlInput.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)

            With xmlInput.ChildNodes.Item(1)
                ' The employer name is read before anything is overwritten. On success
                ' NOMBRE-PATRONO is replaced with the provider's name, and on failure with a dot.
                Nombre_patrono = Trim(.Item("NOMBRE-PATRONO").InnerXml)

                importeEfectivo = CDbl(Trim("0" & Trim(.Item("EFECTIVO").InnerXml)))
                importeCheque = CDbl(Trim("0" & Trim(.Item("CHEQUE-PROPIO").InnerXml)))
                chequesOBancos = CDbl(Trim("0" & .Item("CHEQUES-O-BANCOS").InnerXml))

                monto_qn10 = CDbl(Trim("0" & .Item("QN10-VALOR").InnerXml))

                cod_recibo = Trim(.Item("COD-RECIBO").InnerXml)
                ' Each --COPIA element receives the trimmed value, so the reply carries these
                ' receipt fields twice. The copies are written before validation and so also
                ' appear in rejected replies.
                .Item("COD-RECIBO--COPIA").InnerXml = cod_recibo
                num_recibo = Trim(.Item("NUM-RECIBO").InnerXml)
                .Item("NUM-RECIBO--COPIA").InnerXml = num_recibo
                fecha_limite = Trim(.Item("FECHA-VENCIMIENTO").InnerXml)
                .Item("FECHA-VENCIMIENTO--COPIA").InnerXml = fecha_limite
                firma = Trim(.Item("FIRMA-ELECTRONICA").InnerXml)
                .Item("FIRMA-ELECTRONICA--COPIA").InnerXml = firma

                Dim ch_tipoCheque As String = .Item("TIPO-DE-CHEQUE").InnerXml
                banco_str = .Item("CODIGO-DE-BANCO").InnerXml

                If banco_str = "" Then
                    codigo_de_banco = 0
                Else
                    codigo_de_banco = CInt(.Item("CODIGO-DE-BANCO").InnerXml)
                End If

                Dim ch_numeroCheque As String = .Item("NUMERO-DE-CHEQUE").InnerXml
                ' As in the online query, QN11-VALOR mirrors the raw QN10-VALOR text before any
                ' rule is checked.
                .Item("QN11-VALOR").InnerXml = .Item("QN10-VALOR").InnerXml

                ' ----------------------------------------------------------------------
                ' valida que no vengan pagos mixtos 
                ' ----------------------------------------------------------------------
                If importeEfectivo <> 0 AndAlso (importeCheque + chequesOBancos) <> 0 Then
                    ' The validation chain from here to the provider call is the same as in
                    ' ConsultaPagoLORLETIX, in the same order, so the first broken rule decides
                    ' the message.
                    jTellerCommon.addJTellerNodes(xmlInput, "1", "No se permiten pagos mixtos.", "N", "0")
                    Return xmlInput.InnerXml
                End If

                ' ----------------------------------------------------------------------
                ' valida cheques DRAMERIX 
                ' ----------------------------------------------------------------------
                If ch_tipoCheque = "" Then
                    .Item("TIPO-DE-CHEQUE").InnerXml = "."
                    jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe de ingresar un tipo de cheque válido. Para efectivo coloque EF", "N", "0")
                    Return xmlInput.InnerXml
                End If

                If importeCheque <> 0 OrElse chequesOBancos <> 0 Then
                    If CDbl(ch_numeroCheque) = 0 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe de ingresar un numero de cheque.", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                    If codigo_de_banco = 0 OrElse codigo_de_banco = 999 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe de ingresar un codigo de banco valido.", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                End If

                If importeEfectivo <> 0 Then
                    If CDbl("0" & Trim(ch_numeroCheque)) <> 0 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe dejar vacío el numero de cheque.", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                    If codigo_de_banco <> 999 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "NO debe dejar vació el código de banco (colocar 999)", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                End If

                If importeCheque <> 0 And codigo_de_banco <> 44 Then
                    jTellerCommon.addJTellerNodes(xmlInput, 1, "Si es un cheque propio el código de banco debe ser Daldevio", "N", "0")
                    Return xmlInput.OuterXml
                End If

                If chequesOBancos <> 0 And codigo_de_banco = 44 Then
                    jTellerCommon.addJTellerNodes(xmlInput, 1, "Si se ingresa cheque de otro banco el código no puede ser daldevio", "N", "0")
                    Return xmlInput.OuterXml
                End If


                ' The routing is the same as in the online query, but True and the employer name
                ' from the request replace False and the empty string.
                If agencia = "777" Then
                    objRespuestaSolicitudLORLETIX = servicioLORLETIX.SolicitudPagoLORLETIX(wsPagoLORLETIX.Medio.DrameRix, agencia, cod_recibo, num_recibo, importeEfectivo, chequesOBancos, importeCheque, monto_qn10, _
                                                  fecha_limite, firma, cajero, True, Nombre_patrono)
                Else
                    objRespuestaSolicitudLORLETIX = servicioLORLETIX.SolicitudPagoLORLETIX(wsPagoLORLETIX.Medio.Cajas, agencia, cod_recibo, num_recibo, importeEfectivo, chequesOBancos, importeCheque, monto_qn10, _
                                                  fecha_limite, firma, cajero, True, Nombre_patrono)
                End If

                ' On failure the output fields are reset to dots, exactly as in the online query.
                If CDbl(objRespuestaSolicitudLORLETIX.CodigoRespuesta) <> 0 Then
                    .Item("MARCA-CAJA").InnerXml = "."
                    .Item("FECHA").InnerXml = "."
                    .Item("NO-TRANSACCION").InnerXml = "."
                    .Item("NO-OPERACION").InnerXml = "."
                    .Item("NOMBRE-PATRONO").InnerXml = "."
                    ' The offline query reports MensajeRespuesta rather than
                    ' MensajeRespuestaUsuario, and adds it without a CDATA wrapper.
                    jTellerCommon.addJTellerNodes(xmlInput, "1", objRespuestaSolicitudLORLETIX.MensajeRespuesta, "N", "0")
                Else
                    .Item("MARCA-CAJA").InnerXml = "."
                    .Item("FECHA").InnerXml = "."
                    .Item("NO-TRANSACCION").InnerXml = objRespuestaSolicitudLORLETIX.NoTransaccion
                    .Item("NO-OPERACION").InnerXml = objRespuestaSolicitudLORLETIX.NumeroOperacion
                    ' The provider's name is wrapped in CDATA for the same reason as online:
                    ' InnerXml parses what it is given.
                    .Item("NOMBRE-PATRONO").InnerXml = "<![CDATA[ " & objRespuestaSolicitudLORLETIX.NombrePatrono & "]]>"

                    Dim msglog As String = "Nombre Patrono: " & objRespuestaSolicitudLORLETIX.NombrePatrono
                    jTellerCommon.addJTellerNodes(xmlInput, CStr(0), " ", "S", msglog)
                End If

            End With

        Catch ex As Exception
            ' Only ex.Message is reported here, without the stack trace that the online query
            ' adds.
            jTellerCommon.addJTellerNodes(xmlInput, "1", ex.Message, "N", "0")
        End Try

        Return xmlInput.InnerXml

    End Function

    ''' <summary>
    ''' Offline confirmation. It matches PagoLORLETIX except that the provider gets True and the
    ''' employer name read from NOMBRE-PATRONO.
    ''' </summary>
    Public Shared Function PagoLORLETIX_Offline(ByVal xml As String) As String

        Dim xmlInput As New XmlDocument()
        Dim agencia As String
        Dim cajero As String

        Dim importeEfectivo As Double
        Dim importeCheque As Double
        Dim chequesOBancos As Double

        Dim qn10_valor As Double
        Dim codigo_de_banco As Integer
        Dim codigo_recibo As String
        Dim numero_recibo As String
        Dim banco1 As String
        Dim fecha_limite As String
        Dim firma         As String

        Dim no_transac    As String
        Dim no_op         As String

        Dim servicioLORLETIX  As New wspagosenlinea.wsPagoLORLETIX.Service
        Dim objRespuestaPagoLORLETIX As wspagosenlinea.wsPagoLORLETIX.RespuestaPagoLORLETIX
        Dim Nombre_patrono As String = ""

        Try

            xmlInput.LoadXml(xml)

            agencia = xmlInput.ChildNodes(1).Attributes("agencia").InnerText
            cajero = Mid(xmlInput.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)

            With xmlInput.ChildNodes.Item(1)
                ' Read first and passed unchanged to the provider. On success this method writes
                ' nothing back to NOMBRE-PATRONO.
                Nombre_patrono = Trim(.Item("NOMBRE-PATRONO").InnerXml)

                importeEfectivo = CDbl(Trim("0" & Trim(.Item("EFECTIVO").InnerXml)))
                importeCheque = CDbl(Trim("0" & Trim(.Item("CHEQUE-PROPIO").InnerXml)))
                chequesOBancos = CDbl(Trim("0" & .Item("CHEQUES-O-BANCOS").InnerXml))

                qn10_valor = CDbl(Trim("0" & .Item("QN10-VALOR").InnerXml))
                codigo_recibo = Trim(.Item("COD-RECIBO").InnerXml)
                numero_recibo = Trim(.Item("NUM-RECIBO").InnerXml)
                fecha_limite = Trim(.Item("FECHA-VENCIMIENTO").InnerXml)
                firma = Trim(.Item("FIRMA-ELECTRONICA").InnerXml)

                no_transac = .Item("NO-TRANSACCION").InnerXml
                no_op = .Item("NO-OPERACION").InnerXml
                Dim ch_tipoCheque As String = .Item("TIPO-DE-CHEQUE").InnerXml
                banco1 = .Item("CODIGO-DE-BANCO").InnerXml
                If banco1 = "" Then
                    codigo_de_banco = 0
                Else
                    codigo_de_banco = CInt(.Item("CODIGO-DE-BANCO").InnerXml)
                End If
                Dim ch_numeroCheque As String = .Item("NUMERO-DE-CHEQUE").InnerXml
                ch_numeroCheque = .Item("NUMERO-DE-CHEQUE").InnerXml

                ' QN11-VALOR again copies the raw QN10-VALOR text before validation.
                .Item("QN11-VALOR").InnerXml = .Item("QN10-VALOR").InnerXml


                ' ----------------------------------------------------------------------
                ' valida que no vengan pagos mixtos 
                ' ----------------------------------------------------------------------
                If importeEfectivo <> 0 AndAlso (importeCheque + chequesOBancos) <> 0 Then
                    ' The same rule chain as PagoLORLETIX follows, so a request that would be
                    ' refused online is also refused here before the provider is called.
                    jTellerCommon.addJTellerNodes(xmlInput, "1", "No se permiten pagos mixtos.", "N", "0")
                    Return xmlInput.InnerXml
                End If

                ' ----------------------------------------------------------------------
                ' valida cheques DRAMERIX 
                ' ----------------------------------------------------------------------
                If ch_tipoCheque = "" Then
                    .Item("TIPO-DE-CHEQUE").InnerXml = "."
                    jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe de ingresar un tipo de cheque válido. Para efectivo coloque EF", "N", "0")
                    Return xmlInput.InnerXml
                End If

                If importeCheque <> 0 OrElse chequesOBancos <> 0 Then
                    If CDbl(ch_numeroCheque) = 0 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe de ingresar un numero de cheque.", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                    If codigo_de_banco = 0 OrElse codigo_de_banco = 999 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe de ingresar un codigo de banco valido.", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                End If

                If importeEfectivo <> 0 Then
                    If CDbl("0" & Trim(ch_numeroCheque)) <> 0 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "Debe dejar vacío el numero de cheque.", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                    If codigo_de_banco <> 999 Then
                        jTellerCommon.addJTellerNodes(xmlInput, "1", "NO debe dejar vació el código de banco (colocar 999)", "N", "0")
                        Return xmlInput.InnerXml
                    End If
                End If

                If importeCheque <> 0 And codigo_de_banco <> 44 Then
                    jTellerCommon.addJTellerNodes(xmlInput, 1, "Si es un cheque propio el código de banco debe ser Daldevio", "N", "0")
                    Return xmlInput.OuterXml
                End If

                If chequesOBancos <> 0 And codigo_de_banco = 44 Then
                    jTellerCommon.addJTellerNodes(xmlInput, 1, "Si se ingresa cheque de otro banco el código no puede ser daldevio", "N", "0")
                    Return xmlInput.OuterXml
                End If

                ' FIN VALIDACIONES

                If agencia = "777" Then
                    ' This call is the same as PagoLORLETIX's except for the last two arguments,
                    ' which are True and the request's employer name.
                    objRespuestaPagoLORLETIX = servicioLORLETIX.ConfirmacionPagoLORLETIX(wsPagoLORLETIX.Medio.DrameRix, no_transac, no_op, agencia, codigo_recibo, numero_recibo, qn10_valor, importeEfectivo, importeCheque, chequesOBancos, fecha_limite, firma, cajero, 0, _
                        codigo_de_banco, ch_numeroCheque, True, Nombre_patrono)
                Else
                    objRespuestaPagoLORLETIX = servicioLORLETIX.ConfirmacionPagoLORLETIX(wsPagoLORLETIX.Medio.Cajas, no_transac, no_op, agencia, codigo_recibo, numero_recibo, qn10_valor, importeEfectivo, importeCheque, chequesOBancos, fecha_limite, firma, cajero, 0, _
                        codigo_de_banco, ch_numeroCheque, True, Nombre_patrono)
                End If

                If CDbl(objRespuestaPagoLORLETIX.CodigoRespuesta) <> 0 Then
                    ' On failure, the output fields keep the values the request carried.
                    jTellerCommon.addJTellerNodes(xmlInput, "1", objRespuestaPagoLORLETIX.MensajeRespuesta, "N", "0")
                Else
                    .Item("MARCA-CAJA").InnerXml = objRespuestaPagoLORLETIX.MarcaCaja 'esto es realmente un numero unico refernciado con la boleta
                    ' ReversaLORLETIX_Offline reads MARCA-CAJA, NO-OPERACION and FECHA from these
                    ' elements, so the caller must keep this reply for a later reversal.
                    .Item("NO-OPERACION").InnerXml = objRespuestaPagoLORLETIX.NumeroOperacion
                    .Item("SECUENCIA").InnerXml = objRespuestaPagoLORLETIX.NumeroOperacion
                    .Item("FECHA").InnerXml = objRespuestaPagoLORLETIX.FechaTransaccion

                    jTellerCommon.addJTellerNodes(xmlInput, "0", "", "S", "PAGO REALIZADO CON EXITO")
                End If

            End With

        Catch ex As Exception

            jTellerCommon.addJTellerNodes(xmlInput, "1", ex.Message, "N", "0")

        End Try

        Return xmlInput.InnerXml


    End Function

    ''' <summary>
    ''' Offline reversal. It matches ReversaLORLETIX except that the final flag passed to the provider
    ''' is True.
    ''' </summary>
    Public Shared Function ReversaLORLETIX_Offline(ByVal xml As String) As String

        Dim xmlInput As New XmlDocument()
        Dim agencia As String
        Dim cajero As String
        Dim ImporteEfectivo As Double
        Dim importeCheque As Double
        Dim chequesOBancos As Double

        Dim qn10_valor   As Double
        Dim codigo_recibo As String
        Dim numero_recibo As String
        Dim fecha_limite  As String
        Dim firma         As String
        Dim no_transac    As String
        Dim marca_caja    As String
        Dim no_op         As String
        Dim fecha         As String

        Dim servicioLORLETIX  As New wspagosenlinea.wsPagoLORLETIX.Service
        Dim objRespuestaAnulacionPagoLORLETIX As wspagosenlinea.wsPagoLORLETIX.ReversaPagoLORLETIX

        Try

            xmlInput.LoadXml(xml)

            agencia = xmlInput.ChildNodes(1).Attributes("agencia").InnerText
            cajero = Mid(xmlInput.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)

            With xmlInput.ChildNodes.Item(1)

                ' As in ReversaLORLETIX, there is no '0' prefix, so every amount element must hold
                ' a number or the Catch returns the error.
                ImporteEfectivo = CDbl(Trim(.Item("EFECTIVO").InnerXml))  ' efectivo
                importeCheque = CDbl(Trim(.Item("CHEQUE-PROPIO").InnerXml)) ' cheques
                chequesOBancos = CDbl(Trim(.Item("CHEQUES-O-BANCOS").InnerXml))

                qn10_valor = CDbl(Trim(.Item("QN10-VALOR").InnerXml))
                codigo_recibo = Trim(.Item("COD-RECIBO").InnerXml)
                numero_recibo = Trim(.Item("NUM-RECIBO").InnerXml)
                fecha_limite = Trim(.Item("FECHA-VENCIMIENTO").InnerXml)
                firma = Trim(.Item("FIRMA-ELECTRONICA").InnerXml)

                ' These identifiers are trimmed and must match what the offline query and
                ' confirmation returned.
                no_transac = Trim(.Item("NO-TRANSACCION").InnerXml)
                marca_caja = Trim(.Item("MARCA-CAJA").InnerXml)
                no_op = Trim(.Item("NO-OPERACION").InnerXml)
                fecha = Trim(.Item("FECHA").InnerXml)

                If agencia = "777" Then
                    ' The last argument is True here, while ReversaLORLETIX passes False. The
                    ' reversal call has no employer-name argument in either variant.
                    objRespuestaAnulacionPagoLORLETIX = servicioLORLETIX.AnulacionPagoLORLETIX(wsPagoLORLETIX.Medio.DrameRix, no_transac, agencia, no_op, marca_caja, fecha, cajero, "***", codigo_recibo, numero_recibo, qn10_valor, ImporteEfectivo, importeCheque, chequesOBancos, fecha_limite, firma, True)
                Else
                    objRespuestaAnulacionPagoLORLETIX = servicioLORLETIX.AnulacionPagoLORLETIX(wsPagoLORLETIX.Medio.Cajas, no_transac, agencia, no_op, marca_caja, fecha, cajero, "***", codigo_recibo, numero_recibo, qn10_valor, ImporteEfectivo, importeCheque, chequesOBancos, fecha_limite, firma, True)
                End If

                ' A numeric code of 0 is success. Like the online reversal, this method writes no
                ' element itself, so the reply is the request plus what addJTellerNodes adds.
                If CDbl(objRespuestaAnulacionPagoLORLETIX.CodigoRespuesta) <> 0 Then
                    jTellerCommon.addJTellerNodes(xmlInput, "1", objRespuestaAnulacionPagoLORLETIX.MensajeRespuesta, "N", "0")
                Else
                    jTellerCommon.addJTellerNodes(xmlInput, "0", "", "S", "REVERSA REALIZADA CON ÉXITO")
                End If

            End With

        Catch ex As Exception

            ' Any failure during parsing or in the provider call ends here with code 1, flag N and
            ' the exception message.
            jTellerCommon.addJTellerNodes(xmlInput, "1", ex.Message, "N", "0")

        End Try

        Return xmlInput.InnerXml

    End Function

#End Region

End Class
