' Handles teller card requests that arrive as XML. The public entry point parses the message and
' reads its VALIDACION and SECUENCIA fields to decide whether to verify a card, post a payment or
' reverse one. It writes the outcome back into the same XmlDocument and returns that document as a
' string. Card checks and payments go through the BrinoTia.Service_Transaction web service. A
' payment or reversal that reaches the service is first inserted as a row in the SQL Server table
' bv_pagosBrinoTia, and that row is then updated with the response. Every method is Shared, so no
' state survives between calls except what the XML carries.
Imports System
Imports System.Data.SqlClient
Imports System.Data
Imports System.Configuration
Imports System.Xml
Imports Sybase.Data.AseClient
Public Class wsBrinoTia
    ''' <summary>
    ''' The numeric value is sent as DATA.TRANSACCION and stored as pbu_tipoOperacion. ValidaReverso
    ''' searches for the literal 70 in its SQL, so Reversion must keep that value for the duplicate
    ''' check to match.
    ''' </summary>
    Private Enum tipoPago As Short
        Pago = 20
        Reversion = 70
    End Enum

    ''' <summary>
    ''' Each part is read from Now and padded to two digits, giving MM/DD/YYYY. For example, month 3
    ''' and day 7 become 03/07 followed by the four-digit year.
    ''' </summary>
    Private Shared Function getDate() As String
        Dim j25date As String
        j25date = Now.Month.ToString().PadLeft(2, "0") + "/" + Now.Day.ToString().PadLeft(2, "0") + "/" + Now.Year.ToString()
        Return j25date
    End Function
    ''' <summary>
    ''' Returns 24-hour HH:MM:SS. It is used both in request headers and as the literal written to
    ''' pbu_tiempoRespuestaUno by updateUnoTran.
    ''' </summary>
    Private Shared Function getTime() As String
        Dim j25Time As String
        j25Time = Now.Hour.ToString.PadLeft(2, "0") + ":" + Now.Minute.ToString.PadLeft(2, "0") + ":" + Now.Second.ToString.PadLeft(2, "0")
        Return j25Time
    End Function
    ''' <summary>
    ''' Verifies a card through TC_VerifyCard and records the result on the message element.
    ''' Exceptions are logged and turned into error nodes, so the caller never sees them. The
    ''' service proxy is disposed on every path.
    ''' </summary>
    Private Shared Sub consultaTarjetaUno(ByRef jXml As XmlDocument, ByVal numeroTarjeta As String)
        Dim jService As New BrinoTia.Service_Transaction
        Try
            Dim j25DATE As String = getDate()
            Dim j25Time As String = getTime()
            Dim reqD As New BrinoTia.ReqData
            reqD.DATA = New BrinoTia.DATA_CON
            reqD.HEADER = New BrinoTia.HEADER_RQ
            reqD.HEADER.DESTIN = New BrinoTia.LOCATION
            reqD.HEADER.SOURCE = New BrinoTia.LOCATION
            ' The value set here is replaced two lines below by the current time.
            reqD.HEADER.TIME = 0
            reqD.HEADER.MESSAGE_ORIG = ""
            reqD.HEADER.TIME = j25Time
            ' The verify header carries date and time joined by a space, whereas the payment
            ' header sends them in separate fields.
            reqD.HEADER.DATE = j25DATE + " " + j25Time
            reqD.HEADER.TRANS_CODE = "VERIFY_TC"
            reqD.HEADER.TYPE = "REQUEST"
            ' Source and destination share the same country value and differ only in institution.
            reqD.HEADER.DESTIN.COUNTRY = "320"
            reqD.HEADER.DESTIN.INSTITUTION = 51
            reqD.HEADER.SOURCE.COUNTRY = "320"
            reqD.HEADER.SOURCE.INSTITUTION = 61
            reqD.DATA.CARD_NUMBER = numeroTarjeta
            reqD.DATA.FECHA = j25DATE
            reqD.DATA.NUM_AUTOR = "000000"
            reqD.DATA.RETURN_MESSAGE = ""
            reqD.DATA.RSP_CODE = "00"

            Dim respData As BrinoTia.RetData = jService.TC_VerifyCard(reqD)
            ' ChildNodes(1) is the second top-level node, so the input is expected to start with
            ' one other node, such as an XML declaration, before the message element. Every method
            ' in the class indexes it the same way.
            Dim header As Xml.XmlNode = jXml.ChildNodes(1)
            ' NOMBRE is blanked first, so a failed verification returns a single space instead of
            ' whatever name the input held.
            header("NOMBRE").InnerXml = " "
            If respData.DATA.RSP_CODE = "00" Then
                header("NOMBRE").InnerXml = respData.DATA.RETURN_MESSAGE
                ' Throughout the class, status 0 with flag S marks success, and status 1 with flag
                ' N marks failure.
                jTellerCommon.addJTellerNodes(jXml, 0, "", "S", respData.DATA.RETURN_MESSAGE)
            Else
                common.writeToLog("BrinoTia error: " + respData.DATA.RETURN_MESSAGE + " " + respData.DATA.RSP_CODE)
                jTellerCommon.addJTellerNodes(jXml, 1, "Tarjeta no existe" + vbCrLf + respData.DATA.RETURN_MESSAGE, "N", "")
            End If
        Catch ex As Exception
            common.writeToBULog("Error en BrinoTia: " + ex.StackTrace + vbCrLf + ex.Message)
            ' InStr returns a position, and any non-zero position counts as True. A closed
            ' connection is reported to the teller as a lack of communication with BrinoTia.
            If InStr(ex.Message, "The underlying connection was closed") Then
                jTellerCommon.addJTellerNodes(jXml, "1", "No hay comunicacion con BrinoTia" + vbCrLf + " " + ex.Message, "N", "0")
            Else
                jTellerCommon.addJTellerNodes(jXml, "1", "Error, threw: " + vbCrLf + " " + ex.Message, "N", "0")
            End If
        Finally
            jService.Dispose()
            jService = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Sends a payment or reversal through TC_Transaction. For a reversal, it first asks
    ''' ValidaReverso whether an approved reversal already exists, and if so it reports success
    ''' without inserting a row or calling the service. Otherwise it inserts a pending row, calls
    ''' the service, and writes the response into that row. Code 00, or an "already reversed"
    ''' message on a reversal, is reported to the teller as success.
    ''' </summary>
    Private Shared Sub pagoTarjetaUno(ByRef jXml As XmlDocument, _
                                      ByVal numeroTarjeta As String, _
                                      ByVal moneda As String, _
                                      ByVal tipoPagoTran As tipoPago, _
                                      ByVal monto As String, _
                                      ByVal efectivoOCheque As String, _
                                      ByVal agencia As String, _
                                      ByVal cajero As String, _
                                      ByVal numCheque As String, _
                                      ByVal numCuentaCheque As String, _
                                      ByVal secuencia As String, _
                                      ByVal codigoBancoChequeAjeno As String)
        Dim jService As New BrinoTia.Service_Transaction
        Dim transacReg As String
        Dim respData As BrinoTia.TCResponse
        Dim reqMessage As New BrinoTia.TCMessage
        Dim j25DATE As String = getDate()
        Dim j25Time As String = getTime()

        Try
            reqMessage.HEADER = New BrinoTia.HEADER_RQ
            reqMessage.DATA = New BrinoTia.DATA_RQ
            reqMessage.HEADER = New BrinoTia.HEADER_RQ
            reqMessage.HEADER.DESTIN = New BrinoTia.LOCATION
            reqMessage.HEADER.SOURCE = New BrinoTia.LOCATION
            reqMessage.HEADER.TRANS_CODE = "PAGO_TC"
            reqMessage.HEADER.DATE = j25DATE
            reqMessage.HEADER.TIME = j25Time
            reqMessage.HEADER.MESSAGE_ORIG = "TALLETRA"
            reqMessage.HEADER.SOURCE.COUNTRY = "502"
            reqMessage.HEADER.SOURCE.INSTITUTION = "61"
            reqMessage.HEADER.DESTIN.COUNTRY = "502"
            reqMessage.HEADER.DESTIN.INSTITUTION = "51"
            reqMessage.HEADER.TYPE = "REQUEST"

            Dim header As Xml.XmlNode = jXml.ChildNodes(1)
            ' The returned SECUENCIA becomes cashier plus sequence; for example, cajero 12 and
            ' secuencia 345 give 12345.
            header("SECUENCIA").InnerXml = cajero + secuencia
            ' DateDiff counts day boundaries since January 1 of the current year, so January 1
            ' gives 0 and February 1 gives 31. The result is not padded, so the reference length
            ' varies through the year.
            Dim numDia As String = DateDiff(DateInterval.Day, Convert.ToDateTime("1/1/" + Now.Year.ToString), Now)

            ' A reversal reuses the REFERENCIA carried in the incoming message, which must hold
            ' the reference of the payment being reversed. A payment builds a new reference
            ' instead.
            If (tipoPagoTran = tipoPago.Reversion) Then
                reqMessage.DATA.REFERENCE = header("REFERENCIA").InnerXml
            ElseIf (tipoPagoTran = tipoPago.Pago) Then 'secuencia de la terminal
                ' This builds cashier + sequence + day number + two-digit year. For example,
                ' cajero 12, secuencia 345, day 40 and a year ending in 24 give 123454024.
                reqMessage.DATA.REFERENCE = cajero + secuencia + numDia + Now.Year.ToString.Substring(2, 2)
            End If
            ' REFERENCIA is overwritten in both cases. After a reversal, the returned document
            ' therefore carries the newly built reference, while the request keeps the original
            ' one.
            header("REFERENCIA").InnerXml = cajero + secuencia + numDia + Now.Year.ToString.Substring(2, 2)

            If tipoPagoTran = tipoPago.Reversion Then
                ' ValidaReverso returns an Integer, and VB treats its 1 as True. The reference is
                ' passed as its secuencia argument because insertUnoTran stores the reference in
                ' pbu_secuencia.
                If ValidaReverso(reqMessage.DATA.REFERENCE, numeroTarjeta) Then
                    jTellerCommon.addJTellerNodes(jXml, 0, "", "S", "0")
                    Exit Sub
                End If
            End If


            ' This receives the enum value, 20 or 70.
            reqMessage.DATA.TRANSACCION = tipoPagoTran
            reqMessage.DATA.PLASTICO = numeroTarjeta
            ' moneda is the 1 or 2 that tranTarjetaUno derives from the message code attribute.
            ' Origin and destination use the same currency and amount, so no conversion is
            ' requested.
            reqMessage.DATA.MONEDA_ORIGEN = moneda
            reqMessage.DATA.MONEDA_DESTINO = moneda
            reqMessage.DATA.MONTO_ORIGEN = monto
            reqMessage.DATA.MONTO_DESTINO = monto
            reqMessage.DATA.TIPO_TRANSACCION = efectivoOCheque
            reqMessage.DATA.SUCURSAL = agencia
            reqMessage.DATA.USUARIO = cajero
            reqMessage.DATA.NUM_CHEQUE = numCheque
            ' The office lookup runs before the row is inserted. If it throws, control goes to the
            ' Catch without any service call.
            reqMessage.DATA.DOCUMENTO = "TALLETRA " + getOficina(agencia)
            ' The bank code is trimmed and padded to three digits, so 7 becomes 007. A code that
            ' the caller turned into a space trims to empty and pads to 000.
            reqMessage.DATA.NUM_BANCO = codigoBancoChequeAjeno.Trim.PadLeft(3, "0")
            reqMessage.DATA.NUM_CUENTA = numCuentaCheque
            reqMessage.DATA.CHQ_ORIGEN = "1"
            reqMessage.DATA.NUM_AUTOR = "000000"
            reqMessage.DATA.FECHA = j25DATE + " " + j25Time

            Dim antes As Date = Now
            ' The row is written before the service call, so a record exists even if the call
            ' throws; the Catch below then marks it with 01. The returned identity ties the later
            ' updates to this row. The header NOMBRE is stored as the card name.
            transacReg = insertUnoTran(reqMessage.DATA.TRANSACCION, reqMessage.DATA.REFERENCE, reqMessage.DATA.PLASTICO, moneda, monto, efectivoOCheque, agencia, cajero, numCheque, reqMessage.DATA.DOCUMENTO, reqMessage.DATA.NUM_BANCO, numCuentaCheque, reqMessage.DATA.FECHA, j25Time, header("NOMBRE").InnerXml)
            Dim sqlInsert As Date = Now
            Dim llamada As Date = Now
            respData = jService.TC_Transaction(reqMessage)
            Dim llamadaPost As Date = Now
            Dim sqlPre As Date = Now
            ' NUM_AUTOR stored here is the request value 000000, not a value taken from the
            ' response.
            updateUnoTran(transacReg, respData.DATA.RSP_CODE, respData.DATA.RETURN_MESSAGE, secuencia, reqMessage.DATA.NUM_AUTOR)
            Dim sqlPost As Date = Now
            If respData.DATA.RSP_CODE = "00" Then
                jTellerCommon.addJTellerNodes(jXml, 0, "", "S", "0")
            ElseIf InStr(respData.DATA.RETURN_MESSAGE, "Transaccion ya fue reversada anteriomente") And tipoPagoTran = tipoPago.Reversion Then
                updateUnoTran(transacReg, "00", "Ok", secuencia, reqMessage.DATA.NUM_AUTOR)
                common.writeToBULog("BrinoTia Reverso Administrativo: " + respData.DATA.RETURN_MESSAGE + " " + respData.DATA.RSP_CODE)
                jTellerCommon.addJTellerNodes(jXml, 0, "", "S", "0")
            Else
                common.writeToBULog("BrinoTia error: " + respData.DATA.RETURN_MESSAGE + " " + respData.DATA.RSP_CODE)
                jTellerCommon.addJTellerNodes(jXml, 1, "BrinoTia error: " + respData.DATA.RETURN_MESSAGE + " " + respData.DATA.RSP_CODE, "N", "")
            End If
        Catch ex As Exception
            common.writeToBULog("BrinoTia error: " + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + "Para:" + numeroTarjeta + " " _
                + monto + " " + agencia + " " + cajero)
            If InStr(ex.Message, "The underlying connection was closed") Then
                jTellerCommon.addJTellerNodes(jXml, "1", "No hay comunicacion con BrinoTia" + vbCrLf + " " + ex.Message, "N", "0")
            Else
                jTellerCommon.addJTellerNodes(jXml, "1", "Error, threw: " + vbCrLf + " " + ex.Message, "N", "0")
            End If
            ' The exception message is cut to 500 characters before being stored with code 01.
            updateUnoTran(transacReg, "01", Left(ex.Message, 500), secuencia, "")
        Finally
            jService.Dispose()
            jService = Nothing
        End Try
    End Sub
    Private Shared Sub addPar(ByVal name As String, _
                              ByVal value As String, _
                              ByVal typ As System.Data.SqlDbType, _
                              ByRef fields As String, _
                              ByRef vals As String, _
                              ByVal jComm As SqlClient.SqlCommand)

        If fields <> "" Then fields &= ","
        If vals <> "" Then vals &= ","
        fields &= name
        vals &= "@" + name
        If value Is Nothing Then value = ""

        ' The string value is converted to the parameter type when the command runs, so a
        ' non-numeric amount makes the insert fail.
        If typ = SqlDbType.Money Or typ = SqlDbType.TinyInt Or typ = SqlDbType.SmallInt Then
            jComm.Parameters.Add("@" + name, typ).Value = value
        Else
            jComm.Parameters.Add("@" + name, SqlDbType.VarChar).Value = value
        End If
    End Sub
    ''' <summary>
    ''' Looks for rows of type 70 with the same card and reference, and returns 1 if any has
    ''' response 00 with message Ok. It returns 0 when no such row exists or when the query throws,
    ''' so in either case the reversal goes on to the service.
    ''' </summary>
    Private Shared Function ValidaReverso(ByVal secuencia As String, ByVal plastico As String) As Integer
        Dim da As SqlClient.SqlDataReader
        Dim jConn As New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("sqlBrinoTia"))
        Dim jComm As SqlClient.SqlCommand
        Dim sqlText As String = ""
        Dim Aprobado As Boolean = False
        sqlText = "Select idTranUno, pbu_respuestaUno, pbu_mensajeRespuestaUno From bv_pagosBrinoTia" & vbCrLf & _
        "Where pbu_plastico = @plastico" & vbCrLf & _
        "  And pbu_secuencia = @secuencia" & vbCrLf & _
        "  And pbu_tipoOperacion = 70"

        Try
            jConn.Open()
            jComm = New SqlClient.SqlCommand(sqlText, jConn)
            jComm.Parameters.Add("@plastico", SqlDbType.VarChar).Value = plastico
            jComm.Parameters.Add("@secuencia", SqlDbType.VarChar).Value = secuencia
            da = jComm.ExecuteReader
            If da.HasRows Then
                While da.Read
                    ' Columns 1 and 2 are pbu_respuestaUno and pbu_mensajeRespuestaUno, the values
                    ' written by updateUnoTran.
                    If da(1) = "00" And da(2) = "Ok" Then
                        Aprobado = True
                        Exit While
                    End If
                End While
            End If
            If Aprobado Then
                ValidaReverso = 1
                Exit Function
            Else
                ValidaReverso = 0
                Exit Function
            End If
        Catch ex As Exception
            ValidaReverso = 0
            Exit Function
        Finally
            If jConn.State = ConnectionState.Open Then
                jConn.Close()
            End If
            jComm.Dispose()
            jComm = Nothing
            jConn.Dispose()
            jConn = Nothing
        End Try
    End Function
    Private Shared Function insertUnoTran(ByVal tipoOperacion As String, ByVal secuencia As String, ByVal plastico As String, ByVal moneda As Integer, ByVal monto As String, ByVal efectivoOCheque As String, ByVal sucursal As String, ByVal cajero As String, ByVal numCheque As String, ByVal nombreSucursal As String, ByVal codigoBancoChequeAjeno As String, ByVal cuentaCheque As String, ByVal tranDate As String, ByVal tranTime As String, ByVal nombrePlastico As String) As String
        Dim jConn As New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("sqlBrinoTia"))
        Dim jComm As New SqlClient.SqlCommand
        Dim fields As String = ""
        Dim vals As String = ""
        Try

            addPar("pbu_tipoOperacion", tipoOperacion, SqlDbType.Char, fields, vals, jComm)
            ' The secuencia argument receives the request reference, which is the value
            ' ValidaReverso later matches against.
            addPar("pbu_secuencia", secuencia, SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_nombrePlastico", nombrePlastico.Trim(), SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_plastico", plastico, SqlDbType.Char, fields, vals, jComm)
            ' moneda arrives as an Integer, so a non-numeric value throws on the call, and leading
            ' zeros are dropped before it is stored.
            addPar("pbu_moneda", moneda, SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_monto", monto, SqlDbType.Money, fields, vals, jComm)
            addPar("pbu_efectivoOCheque", efectivoOCheque, SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_sucursal", sucursal, SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_cajero", cajero, SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_numCheque", numCheque, SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_nombreSucursal", nombreSucursal, SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_codigoBancoChequeAjeno", codigoBancoChequeAjeno, SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_cuentaCheque", cuentaCheque, SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_tranDate", tranDate, SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_tranTime", tranTime, SqlDbType.Char, fields, vals, jComm)

            jComm.CommandText = "insert into bv_pagosBrinoTia(" + fields + ") values(" + vals + ")" & vbCrLf & _
               "select @@identity"
            jComm.Connection = jConn
            jConn.Open()
            insertUnoTran = jComm.ExecuteScalar
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            jConn.Close()
            jComm.Dispose()
            jConn = Nothing
            jComm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Records the service outcome on the row given by id, together with the current time. Single
    ''' quotes in the message are replaced by SQ. Failures are logged with the command text and
    ''' swallowed, so the teller result does not depend on this update.
    ''' </summary>
    Private Shared Sub updateUnoTran(ByVal id As String, ByVal respuestaUno As String, ByVal mensajeRespuestaUno As String, ByVal refTalletra As String, ByVal numAutorizacion As String)
        Dim jConn As New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("sqlBrinoTia"))
        Dim jComm As New SqlClient.SqlCommand
        Dim fields As String = ""
        Dim vals As String = ""
        Try
            addPar("pbu_respuestaUno", respuestaUno, SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_mensajeRespuestaUno", mensajeRespuestaUno.Replace("'", "SQ"), SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_refCajeroTalletra", refTalletra, SqlDbType.Char, fields, vals, jComm)
            addPar("pbu_numAutorizacion", numAutorizacion, SqlDbType.Char, fields, vals, jComm)
            ' Only the parameter names matter here; the update text below names each parameter
            ' directly.
            jComm.Parameters.Add("@idTranUno", SqlDbType.VarChar).Value = id

            ' The time is joined into the SQL as a literal. Its HH:MM:SS format contains no quote
            ' characters.
            jComm.CommandText = "update bv_pagosBrinoTia set pbu_tiempoRespuestaUno='" + getTime() _
                                             + "', pbu_respuestaUno=@pbu_respuestaUno" _
                                             + ", pbu_mensajeRespuestaUno=@pbu_mensajeRespuestaUno" _
                                             + ", pbu_refCajeroTalletra=@pbu_refCajeroTalletra" _
                                             + ",pbu_numAutorizacion=@pbu_numAutorizacion" _
                                             + " where idTranUno=@idTranUno"
            jComm.Connection = jConn
            jConn.Open()
            jComm.ExecuteNonQuery()
        Catch ex As Exception
            common.writeToBULog("Error al actualizar el sql server, correr: " + jComm.CommandText + " . Detalles :" + vbCrLf + ex.StackTrace + " " + ex.Message)
        Finally
            jConn.Close()
            jComm.Dispose()
            jConn = Nothing
            jComm = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first 30 characters of the office name from the Sybase table cl_oficina. It
    ''' reads only the first row of the result. Errors are rethrown with the stack trace and message
    ''' combined into the new message.
    ''' </summary>
    Private Shared Function getOficina(ByVal codigoOficina As String) As String
        ' Se agrega la funcion para consultar el nombre de la oficina ya que tenemos problemas con tandem
        Dim nombreOficina As String = " "
        Dim objCnnOficina As AseConnection
        Dim objCmdOficina As AseCommand
        Dim resultado As AseDataReader
        Try
            objCnnOficina = New AseConnection(ConfigurationSettings.AppSettings("sybaseBrinoTiaInformacionOficina"))
            Dim fechaActual As String = Now.Month.ToString + "/" + Now.Day.ToString + "/" + Now.Year.ToString
            ' The office code passes through CInt before being joined into the SQL, so only an
            ' integer reaches the query. For example, 0012 becomes 12, and non-numeric input
            ' throws.
            Dim sql As String = "select substring(of_nombre,1,30) from cl_oficina where of_oficina=" + CInt(codigoOficina).ToString
            objCmdOficina = New AseCommand(sql, objCnnOficina)
            objCmdOficina.CommandType = CommandType.Text
            objCnnOficina.Open()
            resultado = objCmdOficina.ExecuteReader
            resultado.Read()
            nombreOficina = Convert.ToString(resultado.Item(0))
            resultado.Close()

            ' Office 207 always gets this fixed name, replacing whatever the lookup returned.
            If CInt(codigoOficina) = 207 Then nombreOficina = "BELRITEC" 'Se agrega Belritec, ya que en esa agencia el codigo esta en duro en LANTANO.

            getOficina = nombreOficina
        Catch ex As Exception
            Throw New Exception(ex.StackTrace + vbCrLf + " " + ex.Message)
        Finally
            resultado = Nothing
            objCmdOficina.Dispose()
            objCmdOficina = Nothing
            objCnnOficina.Dispose()
            objCnnOficina.Close()
            objCnnOficina = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Comparisons such as efectivo &gt; 0 make VB convert the string to a number, so a non-numeric
    ''' field throws. Positive cash and own-check amounts are summed into monto with type E; for
    ''' example, 100 and 50 give 150. A positive other-bank check on its own sets type C. Returns
    ''' "Invalid" only when that check is combined with either other amount; on other paths the
    ''' result is Nothing.
    ''' </summary>
    Private Shared Function determinarTipoPago(ByRef tipPago As String, _
                                ByRef efectivo As String, ByRef chequePropio As String, _
                                ByRef chequeOtrosBancos As String, ByRef monto As Double) As String
        Dim cases As Integer
        Select Case True

            Case efectivo > 0
                tipPago = "E"
                monto += CDbl(efectivo)
                cases += 1
        End Select
        Select Case True
            Case chequePropio > 0
                monto += CDbl(chequePropio)
                tipPago = "E"
                cases += 1
        End Select
        Select Case True
            Case chequeOtrosBancos > 0
                If tipPago = "E" Then
                    determinarTipoPago = "Invalid"
                    Exit Function
                End If
                ' Assignment gives the same result as adding here, because reaching this line
                ' means neither earlier case set type E. For example, 200 gives monto 200 and type
                ' C.
                monto = CDbl(chequeOtrosBancos)
                tipPago = "C"
                ' efectivo is passed ByRef, so the caller's cash value becomes a space.
                efectivo = " "
                cases += 1
        End Select
    End Function
    ''' <summary>
    ''' Public entry point. A blank VALIDACION verifies the card named in the receipt field.
    ''' VALIDACION S with SECUENCIA 0 posts a payment, and S with any other SECUENCIA posts a
    ''' reversal. Any other VALIDACION returns the document unchanged. Exceptions become an error
    ''' node, and the resulting XML is returned in every case.
    ''' </summary>
    Public Shared Function tranTarjetaUno(ByVal jTellerXml As String) As String
        Dim jXml As New Xml.XmlDocument

        Try
            jXml.LoadXml(jTellerXml)
            Dim header As Xml.XmlNode = jXml.ChildNodes(1)
            Dim numeroDeRecibo As String = header("QN16-NO.-DE-RECIBO-TARJETA").InnerXml
            Dim ppTarjeta As String
            If Trim(header("VALIDACION").InnerXml) = "" Then
                consultaTarjetaUno(jXml, numeroDeRecibo)
            ElseIf header("SECUENCIA").InnerXml = "0" And Trim(header("VALIDACION").InnerXml) = "S" Then
                ' Message code 803 maps to currency 1 and 1803 to currency 2. Any other code
                ' leaves ppTarjeta unset.
                If jXml.ChildNodes.Item(1).Attributes("code").InnerText = "803" Then
                    ppTarjeta = "1"
                ElseIf jXml.ChildNodes.Item(1).Attributes("code").InnerText = "1803" Then
                    ppTarjeta = "2"
                End If
                Dim monto As Double = 0
                Dim tipoPaga, efectivo, chequePr, chequeOBanco, codigoBanco As String
                efectivo = header("EFECTIVO").InnerXml
                chequePr = header("CHEQUE-PROPIO").InnerXml
                chequeOBanco = header("CHEQUES-O-BANCOS").InnerXml
                ' Replace acts on every occurrence, so a code of 999 becomes a single space.
                codigoBanco = header("CODIGO-DE-BANCO").InnerXml.Replace("999", " ")
                If determinarTipoPago(tipoPaga, efectivo, chequePr, chequeOBanco, monto) = "Invalid" Then
                    jTellerCommon.addJTellerNodes(jXml, "1", "Error, para pago de tarjeta BrinoTia," + vbCrLf + _
                         "solamente es posible realizar la combinación efectivo y cheque propio en la misma transaccion, o cheque ajeno." + vbCrLf + _
                         "Realice una transacción para efectivo y/o cheque propio, y otra para cheque ajeno.", "N", "0")
                    tranTarjetaUno = jXml.InnerXml
                    Exit Function
                End If
                ' For check payments, a check number or account number of 0 is refused before
                ' anything is stored or sent.
                If tipoPaga = "C" And _
                    (header("NUMERO-DE-CHEQUE").InnerXml = "0" Or _
                     header("NO.-DE-CUENTA").InnerXml = "0") Then
                    jTellerCommon.addJTellerNodes(jXml, "1", "¡Error!, debe ingresar el numero de cheque y el numero de cuenta para tipo de pago: cheque.", "N", "0")
                    tranTarjetaUno = jXml.InnerXml
                Else
                    pagoTarjetaUno(jXml, _
                                   numeroDeRecibo, _
                                   ppTarjeta, _
                                   tipoPago.Pago, _
                                   CStr(monto), _
                                   tipoPaga, _
                                   jXml.ChildNodes(1).Attributes("agencia").InnerText.Trim.PadLeft(4, "0"), _
                                   jXml.ChildNodes(1).Attributes("cajero").InnerText, _
                                   header("NUMERO-DE-CHEQUE").InnerXml, _
                                   header("NO.-DE-CUENTA").InnerXml, _
                                   jXml.ChildNodes(1).Attributes("secuencia").InnerText, _
                                   codigoBanco)
                End If
            ElseIf Not header("SECUENCIA").InnerXml = "0" And header("VALIDACION").InnerXml = "S" Then
                '    ------- Reversion 
                Dim monto As Double = 0
                Dim efectivo, chequePr, chequeOBanco, tipPago, codigoBanco As String
                efectivo = header("EFECTIVO").InnerXml
                chequePr = header("CHEQUE-PROPIO").InnerXml
                chequeOBanco = header("CHEQUES-O-BANCOS").InnerXml
                ' The reversal recomputes type and amount from the same three fields the payment
                ' used.
                determinarTipoPago(tipPago, efectivo, chequePr, chequeOBanco, monto)
                codigoBanco = header("CODIGO-DE-BANCO").InnerXml.Replace("999", " ")
                If jXml.ChildNodes.Item(1).Attributes("code").InnerText = "803" Then
                    ppTarjeta = "1"
                ElseIf jXml.ChildNodes.Item(1).Attributes("code").InnerText = "1803" Then
                    ppTarjeta = "2"
                End If
                pagoTarjetaUno(jXml, numeroDeRecibo, _
                               ppTarjeta, _
                               tipoPago.Reversion, _
                               CStr(monto), _
                               tipPago, _
                               jXml.ChildNodes(1).Attributes("agencia").InnerText.Trim.PadLeft(4, "0"), _
                               jXml.ChildNodes(1).Attributes("cajero").InnerText, _
                               0, _
                               0, _
                               jXml.ChildNodes(1).Attributes("secuencia").InnerText, _
                               codigoBanco)
            End If
            tranTarjetaUno = jXml.InnerXml
            Exit Function
        Catch ex As Exception
            ' Unexpected errors, such as a missing element that yields Nothing, are reported as an
            ' error node carrying the stack trace.
            jTellerCommon.addJTellerNodes(jXml, "1", "Error, threw: " + ex.StackTrace + vbCrLf + " " + ex.Message, "N", "0")
            tranTarjetaUno = jXml.InnerXml
        Finally
            Try
            Catch ex As Exception

            End Try
        End Try
    End Function
End Class
