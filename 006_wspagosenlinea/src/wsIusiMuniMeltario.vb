' Turns a jTeller teller transaction for IUSI and meltario property tax into calls on the
' WSIUSIMIXCO web service and writes the results back into the same XmlDocument. Transaccion reads
' the agency and cashier attributes and the request fields, then routes by VALIDACION and
' SECUENCIA to Consulta, Pago or Reversion. Each of those first runs blnValidarDatos, which leaves
' its message in the shared strMensajeError field, then calls the service and reports through
' addJTellerNodes. A query copies the service's account, identifiers and sequential into the
' document, and a successful payment stores its sequence in SECUENCIA, which a later request uses
' to pick reversal.
Imports wspagosenlinea.wsIusiMeltario
Imports jTellerCommon
Imports System.Xml
Public Class wsIusiMuniMeltario
    ''' <summary>
    ''' One service proxy per instance, shared by every query, payment and reversal made through
    ''' this object.
    ''' </summary>
    Private wsMeltarioIusi As New WSIUSIMIXCO

    ''' <summary>
    ''' Both amount nodes receive the same total in Consulta.
    ''' </summary>
    Const strconsNodoMonto As String = "QN10-VALOR"
    Const strconsNodoMontoEscondido As String = "VALORQ"
    ''' <summary>
    ''' Written by every blnValidarDatos call and read by Consulta only after validation fails, so
    ''' it always reflects the most recent check.
    ''' </summary>
    Private strMensajeError As String

    Public Function Transaccion(ByVal xmldocTransaccion As XmlDocument) As String
        ' Consulta, Pago and Reversion address this same element by name as "transaction" inside
        ' the document.
        Dim xmlNodoTransaccion As XmlNode = xmldocTransaccion.ChildNodes.Item(1)

        'Declaracion de variables
        Dim strAgencia As String
        Dim strCajero As String

        Dim strTipoConsulta As String
        Dim strTipoPago As String
        Dim strCuenta As String
        Dim strFinca As String
        Dim strFolio As String
        Dim strLibro As String
        Dim strMultaOriginal As String
        Dim strTotalOriginal As String

        Dim strSecuencialPago As String
        Dim strValidacion As String
        Dim strSecuencia As String

        ' Every attribute and element read here must exist; these reads sit before the Try, so a
        ' missing one raises to the caller instead of producing an error node.
        strAgencia = xmlNodoTransaccion.Attributes("agencia").InnerText
        strCajero = xmlNodoTransaccion.Attributes("cajero").InnerText

        strTipoConsulta = xmlNodoTransaccion.Item("TIPO-CONSULTA--IUSI-MELTARIO-").InnerText.Trim
        strTipoPago = xmlNodoTransaccion.Item("TIPO-PAGO-IUSI").InnerText.Trim

        'Parametros de entrada
        strCuenta = xmlNodoTransaccion.Item("CUENTA").InnerText.Trim
        strFinca = xmlNodoTransaccion.Item("FINCA").InnerText.Trim
        strFolio = xmlNodoTransaccion.Item("FOLIO").InnerText.Trim
        strLibro = xmlNodoTransaccion.Item("LIBRO").InnerText.Trim
        strMultaOriginal = xmlNodoTransaccion.Item("VALOR-MULTA").InnerText.Trim
        strTotalOriginal = xmlNodoTransaccion.Item("TOTAL").InnerText.Trim

        strSecuencialPago = xmlNodoTransaccion.Item("SECUENCIAL").InnerText.Trim

        strValidacion = xmlNodoTransaccion.Item("VALIDACION").InnerText.Trim
        strSecuencia = xmlNodoTransaccion.Item("SECUENCIA").InnerText.Trim

        Try
            ' Empty VALIDACION means query; "S" means payment or reversal depending on SECUENCIA;
            ' anything else, such as "N", returns an error reply.
            Select Case strValidacion
                Case ""
                    ' CInt on an empty or non-numeric TIPO-CONSULTA throws and is answered by the
                    ' Catch below.
                    Return Consulta(CInt(strTipoConsulta), strTipoPago, strCuenta, strFinca, strFolio, strLibro, strMultaOriginal, strTotalOriginal, strAgencia, strCajero, strSecuencialPago, xmldocTransaccion)
                Case "S"
                    ' Worked routing: SECUENCIA "" or "0.00" leads to Pago, "125" leads to
                    ' Reversion, and a non-numeric value such as "A" makes CDbl throw into the
                    ' Catch.
                    If strSecuencia.Trim.Length = 0 Then 'secuencia vacia hace un Pago
                        Return Pago(CInt(strTipoConsulta), strTipoPago, strCuenta, strFinca, strFolio, strLibro, strMultaOriginal, strTotalOriginal, strAgencia, strCajero, strSecuencialPago, xmldocTransaccion)
                    ElseIf CDbl(strSecuencia) = 0 Then 'secuencia cero hace un Pago
                        Return Pago(CInt(strTipoConsulta), strTipoPago, strCuenta, strFinca, strFolio, strLibro, strMultaOriginal, strTotalOriginal, strAgencia, strCajero, strSecuencialPago, xmldocTransaccion)
                    Else
                        If strSecuencia <> "0" Then 'valida <> 0 hace reversion
                            Return Reversion(CInt(strTipoConsulta), strTipoPago, strCuenta, strFinca, strFolio, strLibro, strMultaOriginal, strTotalOriginal, strAgencia, strCajero, strSecuencialPago, xmldocTransaccion)
                        End If
                    End If
                Case Else
                    addJTellerNodes(xmldocTransaccion, "1", "Valor de validación no reconocido: " & strValidacion, "N", "0")
                    Return xmldocTransaccion.InnerXml
            End Select

        Catch ex As Exception
            addJTellerNodes(xmldocTransaccion, "1", "Error: " & ex.Message, "N", "0")
            Transaccion = xmldocTransaccion.InnerXml
        End Try

    End Function

    ''' <summary>
    ''' Queries the service by account or by finca, folio and libro, picks the record that matches
    ''' the requested payment type, and writes the identifiers, amounts and a readable summary into
    ''' the document.
    ''' </summary>
    Private Function Consulta(ByVal intTipoConsulta As Integer, ByVal strTipoPago As String, ByVal strCuenta As String, ByVal strFinca As String, _
    ByVal strFolio As String, ByVal strLibro As String, ByVal Multa As String, ByVal Total As String, _
    ByVal strAgencia As String, ByVal strCajero As String, ByVal intSecuencialPago As String, ByVal xmlTransaccionCaja As XmlDocument) As String


        Dim arrResultado, vResultado, arrDatos
        Dim strCantFilas As String = ""
        Dim strDatos As String = ""
        Dim strCodRetorno As String = ""
        Dim strMensaje As String = ""
        Dim strSecuencialCons As String = ""

        Try
            If blnValidarDatos(intTipoConsulta, strTipoPago, strCuenta, strFinca, strFolio, strLibro, Multa, Total) = True Then

                ' Type 1 queries by account and type 2 by finca, folio and libro; every other type
                ' falls back to the account query.
                Select Case intTipoConsulta
                    Case 1
                        vResultado = wsMeltarioIusi.ConsultaCuenta(CType(CInt(strCuenta), Integer), strAgencia, strCajero)
                    Case 2
                        vResultado = wsMeltarioIusi.ConsultaFincaFolioLibro(strFinca, strFolio, strLibro, strAgencia, strCajero)
                    Case Else
                        vResultado = wsMeltarioIusi.ConsultaCuenta(CType(CInt(strCuenta), Integer), strAgencia, strCajero)
                End Select


                ' vResultado is untyped, so these members resolve at run time on whatever object
                ' the service returns.
                strCodRetorno = vResultado.GCodigoRetorno
                strMensaje = vResultado.GMensaje
                strSecuencialCons = vResultado.GSecuencial

                ' "0000" is the only success code; any other code passes the service message back
                ' as the error text.
                If strCodRetorno = "0000" Then
                    'DatosIusi + "@" + DatosMeltario 

                    arrResultado = Split(strMensaje, "@")


                    ' Two or more "@" segments are treated as a combined reply. A single
                    ' segment is split as a single "|" record.
                    If UBound(arrResultado) > 0 Then
                        ' For "IU", the first segment is used when it begins with IU and the
                        ' second otherwise; for any other type, the second is used when it begins
                        ' with CN and the first otherwise. Example: "CN|...@IU|..." with type IU
                        ' yields the IU record from the second segment.
                        If strTipoPago = "IU" Then
                            arrDatos = Split(arrResultado(0), "|")
                            If arrDatos(0) <> "IU" Then
                                arrDatos = Split(arrResultado(1), "|")
                            End If
                        Else
                            arrDatos = Split(arrResultado(1), "|")
                            If arrDatos(0) <> "CN" Then
                                arrDatos = Split(arrResultado(0), "|")
                            End If
                        End If

                    Else
                        arrDatos = Split(strMensaje, "|")
                    End If

                    ' The record is read positionally: 1 account, 2 name, 3 address, 4 to 6 finca,
                    ' folio and libro, 8 quarterly fee, 9 and 10 last quarter and year, 11 overdue
                    ' quotas, 12 fine, 14 amount due; fewer than 15 fields raise an index error
                    ' caught below.
                    strCuenta = arrDatos(1)
                    strFinca = arrDatos(4)
                    strFolio = arrDatos(5)
                    strLibro = arrDatos(6)

                    strDatos = strDatos & "Nombre                 : " & arrDatos(2) & " " & vbNewLine
                    strDatos = strDatos & "Dirección              : " & arrDatos(3) & " " & vbNewLine
                    strDatos = strDatos & "Cuota Trimestral       : " & arrDatos(8) & " " & vbNewLine
                    strDatos = strDatos & "Ultimo Trimestre Pagado: " & arrDatos(9) & "/" & arrDatos(10) & " " & vbNewLine
                    strDatos = strDatos & "Cuotas Atrasadas       : " & arrDatos(11) & vbNewLine

                    ' The input identifiers are replaced with the ones the service returned, so a
                    ' query by finca still leaves the CUENTA that Pago and Reversion convert with
                    ' CLng.
                    xmlTransaccionCaja("transaction")("CUENTA").InnerXml = strCuenta
                    xmlTransaccionCaja("transaction")("FINCA").InnerXml = strFinca
                    xmlTransaccionCaja("transaction")("FOLIO").InnerXml = strFolio
                    xmlTransaccionCaja("transaction")("LIBRO").InnerXml = strLibro

                    ' Transaccion reads SECUENCIAL back on the next request and passes it to Pago
                    ' and Reversion as intSecuencialPago.
                    xmlTransaccionCaja("transaction")("SECUENCIAL").InnerXml = strSecuencialCons
                    xmlTransaccionCaja("transaction")("QN10-TOTAL-A-PAGAR").InnerXml = arrDatos(14)
                    ' TOTAL is reset to zero while the amount due goes to QN10-TOTAL-A-PAGAR and
                    ' both amount nodes.
                    xmlTransaccionCaja("transaction")("TOTAL").InnerXml = CStr(0)

                    xmlTransaccionCaja("transaction")("VALOR-MULTA").InnerXml = arrDatos(12)
                    xmlTransaccionCaja("transaction")(strconsNodoMonto).InnerXml = arrDatos(14)
                    xmlTransaccionCaja("transaction")(strconsNodoMontoEscondido).InnerXml = arrDatos(14)

                    xmlTransaccionCaja("transaction")("CEROS").InnerXml = "00"

                    ' Only agency 9999 receives the DRAMERIX detail nodes.
                    If strAgencia = "9999" Then
                        xmlTransaccionCaja("transaction")("DRAMERIX-NOMBRE").InnerText = arrDatos(2)
                        xmlTransaccionCaja("transaction")("DRAMERIX-DIRECCION").InnerText = arrDatos(3)
                        ' CDbl makes the fee numeric before formatting, so "150.5" becomes "Q
                        ' 150.50"; non-numeric text throws into the Catch.
                        xmlTransaccionCaja("transaction")("DRAMERIX-CUOTA-TRIM").InnerXml = String.Format("Q {0:n2}", CDbl(arrDatos(8)))
                        xmlTransaccionCaja("transaction")("DRAMERIX-ULTIMO-TRIM").InnerXml = arrDatos(9)
                        xmlTransaccionCaja("transaction")("DRAMERIX-ANIO-PAGADO").InnerXml = arrDatos(10)
                        xmlTransaccionCaja("transaction")("DRAMERIX-CUOTA-ATRASO").InnerXml = arrDatos(11)
                    End If

                    addJTellerNodes(xmlTransaccionCaja, "0", "", "S", strDatos)
                Else
                    addJTellerNodes(xmlTransaccionCaja, "1", strMensaje, "N", "0")
                End If
            Else
                ' strMensajeError holds the message set by the blnValidarDatos call above.
                addJTellerNodes(xmlTransaccionCaja, "1", strMensajeError, "N", "0")
            End If
            Consulta = xmlTransaccionCaja.InnerXml
        Catch ex As Exception
            addJTellerNodes(xmlTransaccionCaja, "1", "Error: " & ex.Message, "N", "0")
            Consulta = xmlTransaccionCaja.InnerXml
        End Try
    End Function

    ''' <summary>
    ''' Sends a payment to the service using the sequential from the earlier query; on success the
    ''' returned sequence goes into SECUENCIA.
    ''' </summary>
    Private Function Pago(ByVal intTipoConsulta As Integer, ByVal strTipoPago As String, ByVal strCuenta As String, ByVal strFinca As String, _
    ByVal strFolio As String, ByVal strLibro As String, ByVal Multa As String, ByVal Total As String, _
    ByVal strAgencia As String, ByVal strCajero As String, ByVal intSecuencialPago As String, ByVal xmlTransaccionCaja As XmlDocument) As String

        Dim strCantFilas As String = ""
        Dim strDatos As String = ""
        Dim strCodRetorno As String = ""
        Dim strMensaje As String = ""
        Dim strSecuencialPago As String = ""

        Dim vResultado
        Try
            If blnValidarDatos(intTipoConsulta, strTipoPago, strCuenta, strFinca, strFolio, strLibro, Multa, Total) = True Then
                ' The sequential is sent as both the first and last argument; the account is
                ' converted to Long and the fine and total to Decimal, and a non-numeric value
                ' throws into the Catch.
                vResultado = wsMeltarioIusi.Pago_Iusi(CInt(intSecuencialPago), CLng(strCuenta), CDec(Multa), CDec(Total), CInt(intSecuencialPago))

                strCodRetorno = vResultado.GCodigoRetorno
                strMensaje = vResultado.GMensaje
                strSecuencialPago = vResultado.GSecuencial

                If strCodRetorno = "0000" Then
                    addJTellerNodes(xmlTransaccionCaja, "0", strMensaje, "S", "0")
                    ' A nonzero SECUENCIA makes Transaccion route the next "S" request for this
                    ' document to Reversion.
                    xmlTransaccionCaja("transaction")("SECUENCIA").InnerXml = strSecuencialPago
                Else
                    addJTellerNodes(xmlTransaccionCaja, "1", strMensaje, "N", "0")
                    ' A blank SECUENCIA makes Transaccion treat a retry as a new payment.
                    xmlTransaccionCaja("transaction")("SECUENCIA").InnerXml = " "

                End If
            End If
            Pago = xmlTransaccionCaja.InnerXml
        Catch ex As Exception
            addJTellerNodes(xmlTransaccionCaja, "1", "Error: " & ex.Message, "N", "0")
            Pago = xmlTransaccionCaja.InnerXml
        End Try
    End Function

    ''' <summary>
    ''' Reverses a payment through the service after the same validation as Pago.
    ''' </summary>
    Private Function Reversion(ByVal intTipoConsulta As Integer, ByVal strTipoPago As String, ByVal strCuenta As String, ByVal strFinca As String, _
    ByVal strFolio As String, ByVal strLibro As String, ByVal Multa As String, ByVal Total As String, _
    ByVal strAgencia As String, ByVal strCajero As String, ByVal intSecuencialPago As String, ByVal xmlTransaccionCaja As XmlDocument) As String

        Dim strCantFilas As String = ""
        Dim strDatos As String = ""
        Dim strCodRetorno As String = ""
        Dim strMensaje As String = ""
        Dim strSecuencialPago As String = ""
        Dim vResultado

        Try
            If blnValidarDatos(intTipoConsulta, strTipoPago, strCuenta, strFinca, strFolio, strLibro, Multa, Total) = True Then
                ' The argument order differs from Pago_Iusi: account first, then the sequential,
                ' then Total before Multa.
                vResultado = wsMeltarioIusi.Reversion_Iusi(CLng(strCuenta), CInt(intSecuencialPago), CDec(Total), CDec(Multa), CInt(intSecuencialPago))

                strCodRetorno = vResultado.GCodigoRetorno
                strMensaje = vResultado.GMensaje
                strSecuencialPago = vResultado.GSecuencial

                If strCodRetorno = "0000" Then
                    ' As in Consulta, the success text goes in the last argument, whereas Pago
                    ' passes it as the second.
                    addJTellerNodes(xmlTransaccionCaja, "0", "", "S", strMensaje)
                Else
                    addJTellerNodes(xmlTransaccionCaja, "1", strMensaje, "N", "0")
                End If
            End If
            Reversion = xmlTransaccionCaja.InnerXml

        Catch ex As Exception
            addJTellerNodes(xmlTransaccionCaja, "1", "Error: " & ex.Message, "N", "0")
            Reversion = xmlTransaccionCaja.InnerXml
        End Try
    End Function
    ''' <summary>
    ''' Checks the fields in a fixed order and keeps only the first failure's message, returning
    ''' True when every check passes.
    ''' </summary>
    Private Function blnValidarDatos(ByVal intTipoConsulta As Integer, ByVal strTipoPago As String, ByVal strCuenta As String, ByVal strFinca As String, _
            ByVal strFolio As String, ByVal strLibro As String, ByVal Multa As String, ByVal Total As String) As Boolean

        Dim blnCampoCorrecto As Boolean
        Dim strMensaje As String
        blnCampoCorrecto = True
        strMensaje = ""

        ' Because the parameter is an Integer, the sign test is what decides this branch: 0 or -1
        ' fails, and a value above the Int16 range makes the conversion throw, which the caller's
        ' Catch reports.
        If intTipoConsulta.ToString.Length = 0 Or Not IsNumeric(intTipoConsulta) Or CType(intTipoConsulta, Int16) <= 0 Then
            strMensaje = "Seleccione un tipo de consulta"
            blnCampoCorrecto = False
        ElseIf strTipoPago.Trim.Length = 0 Then
            strMensaje = "Por favor, ingrese el tipo de cuenta a pagar."
            blnCampoCorrecto = False
        ElseIf intTipoConsulta = 1 Then
            If strCuenta.Trim.Length = 0 Then
                strMensaje = "Por favor, ingrese el número de cuenta."
                blnCampoCorrecto = False
            End If
        ElseIf intTipoConsulta = 2 Then
            If strFinca.Trim.Length = 0 Then
                strMensaje = "Por favor, ingrese el número de finca."
                blnCampoCorrecto = False
            ElseIf strFolio.Trim.Length = 0 Then
                strMensaje = "Por favor, ingrese el número de folio."
                blnCampoCorrecto = False
            ElseIf strLibro.Trim.Length = 0 Then
                strMensaje = "Por favor, ingrese el número de libro."
                blnCampoCorrecto = False
            End If
        End If

        ' Left empty on success, so the field is overwritten on every call.
        strMensajeError = strMensaje

        Return blnCampoCorrecto
    End Function
End Class
