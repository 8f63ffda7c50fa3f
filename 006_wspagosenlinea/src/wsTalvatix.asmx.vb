' Processes cashier payment transactions for remissions, carried as an XmlDocument, and returns
' the updated document's XML. strTransaccion reads the transaction node and, on the first pass
' (empty VALIDACION), hands off to strConsulta. strConsulta validates by payment type, looks up
' remission data through the web-service proxy wreConsultaTalvatix, and records each payment by
' running a stored-procedure batch on Sybase ASE through blInsertarEnSybase. It then writes ids
' and amounts back into the "transaction" element and appends result nodes with
' jTellerCommon.addJTellerNodes. The connection string, service credentials and proxy URL are
' instance state; blAsignarConfiguracion must be called before a transaction for its values to
' apply.
Imports System.Web.Services
Imports System.Xml
Imports wspagosenlinea.wrTalvatix

Public Class wsTalvatix

#Region "Variables de instancia"
    ''' <summary>
    ''' Values match the integer codes read from the TIPO-DE-PAGO node; etdpObtenerTipoDePago maps
    ''' any other integer to PagoIndefinido (0).
    ''' </summary>
    Public Enum enTiposDePago
        PagoLibre = 1
        PagoRemision = 2
        PagoRemisiones = 3
        PagoIndefinido = 0
    End Enum

    Public Enum enMediosDePago
        Caja = 0
        Vianet = 1
    End Enum

    ''' <summary>
    ''' One proxy per instance; its Url keeps whatever the generated proxy defaults to until
    ''' blAsignarConfiguracion replaces it.
    ''' </summary>
    Private wreConsultaTalvatix As New wrTalvatix.WSTalvatix()

    ''' <summary>
    ''' These names address child elements of the "transaction" element, which are filled after a
    ''' successful insert.
    ''' </summary>
    Const strconsNodoId As String = "ID-PAGO-REMISION"
    Const strconsNodoIdImpresion As String = "ID-PAGO-IMPRESION-TALVATIX"
    Const strconsNodoMonto As String = "QN10-VALOR"
    ''' <summary>
    ''' Always written with the same value as QN10-VALOR, so both nodes carry the amount.
    ''' </summary>
    Const strconsNodoMontoEscondido As String = "VALORQ"
    ''' <summary>
    ''' Shared node: it holds the remission number for PL and PR payments, and the count of
    ''' remissions written back for vehicle (PV) payments.
    ''' </summary>
    Const strconsNodoNumeroRemisionCantidadRemisiones As String = "NO-REMISION-CANT.-REMISIONES"

    Const strconsMensajeNoExisteRemision As String = "Esta remision no existe"
    Const strconsMensajeNoExistenRemisionesParaElVehiculo As String = "Este vehiculo no posee remisiones de Talvatix"

    ''' <summary>
    ''' Read from AppSettings when the instance is created; blAsignarConfiguracion can overwrite
    ''' these three values and the proxy URL afterwards.
    ''' </summary>
    Private wstrConnectionString As String = System.Configuration.ConfigurationSettings.AppSettings("SybaseTalvatix")
    Private wstrUsuarioWSTalvatix As String = System.Configuration.ConfigurationSettings.AppSettings("usrWsTalvatix")
    Private wstrPassWSTalvatix As String = System.Configuration.ConfigurationSettings.AppSettings("passWsTalvatix")
    ''' <summary>
    ''' Holds the "agencia" attribute of the transaction most recently handled by strTransaccion.
    ''' </summary>
    Private Agencia As String

#End Region

#Region "Sub new"
    ''' <summary>
    ''' Replaces the connection string, service user, password and proxy URL; returns True unless
    ''' one of the assignments throws, in which case earlier assignments remain applied.
    ''' </summary>
    Public Function blAsignarConfiguracion(ByVal istrConnectionString As String, ByVal istrUsuarioWSTalvatix As String, ByVal istrPassWsTalvatix As String, ByVal istrUrlTalvatix As String) As Boolean
        Try
            Me.wstrConnectionString = istrConnectionString
            Me.wstrUsuarioWSTalvatix = istrUsuarioWSTalvatix
            Me.wstrPassWSTalvatix = istrPassWsTalvatix
            Me.wreConsultaTalvatix.Url = istrUrlTalvatix
            Return True
        Catch exError As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Metodos publicos"

    ''' <summary>
    ''' Builds a timestamp id of 17 digits (yyyy, MM, dd, HH, mm, ss, fff), then the user padded on
    ''' the left with zeros to 13 characters, then the first letter of the medium. For example, user
    ''' "42" with Caja ends in "0000000000042C", giving 31 characters. A user longer than 13
    ''' characters is not truncated, so the id grows.
    ''' </summary>
    Public Function strObtenerIdTransaccionTimestamp(ByVal strUsuario As String, ByVal mdpMedio As enMediosDePago) As String
        Dim strRetorno As String
        ' Declared with upper bound 6, so it holds exactly the seven parts indexed 0 to 6.
        Dim str(6) As String
        Dim dtAhora As DateTime = Now
        str(0) = dtAhora.Year.ToString
        str(1) = dtAhora.Month.ToString.PadLeft(2, "0")
        str(2) = dtAhora.Day.ToString.PadLeft(2, "0")
        ' HH formats the hour in 24-hour form, keeping ids sortable within a day.
        str(3) = String.Format("{0:HH}", dtAhora).PadLeft(2, "0")
        str(4) = dtAhora.Minute.ToString.PadLeft(2, "0")
        str(5) = dtAhora.Second.ToString.PadLeft(2, "0")
        str(6) = dtAhora.Millisecond.ToString.PadLeft(3, "0")
        strRetorno = String.Concat(str)
        strRetorno &= strUsuario.PadLeft(13, "0") & Left(mdpMedio.ToString, 1)
        Return strRetorno
    End Function

    ''' <summary>
    ''' Accepts 1, 2 or 3; every other integer, including 0 and negatives, yields PagoIndefinido.
    ''' </summary>
    Private Shared Function etdpObtenerTipoDePago(ByVal iiTipo As Integer) As enTiposDePago
        Select Case iiTipo
            Case 1
                Return enTiposDePago.PagoLibre
            Case 2
                Return enTiposDePago.PagoRemision
            Case 3
                Return enTiposDePago.PagoRemisiones
            Case Else
                Return enTiposDePago.PagoIndefinido
        End Select
    End Function

    Private Shared Function etdpObtenerCodigoTipoDePago(ByRef etdpTipoPago As enTiposDePago) As String
        Select Case etdpTipoPago
            Case enTiposDePago.PagoLibre
                Return "PL"
            Case enTiposDePago.PagoRemision
                Return "PR"
            Case enTiposDePago.PagoRemisiones
                Return "PV"
        End Select
    End Function

    ''' <summary>
    ''' Entry point for a transaction document: the transaction element must be the document's
    ''' second child node (index 1). VALIDACION selects the phase: empty means query and insert, "S"
    ''' means confirmation. Any exception, such as a missing node or a non-numeric TIPO-DE-PAGO, is
    ''' reported through the result nodes rather than thrown.
    ''' </summary>
    Public Function strTransaccion(ByRef xmldocTransaccion As XmlDocument) As String
        Try
        Dim xmlN_tran As XmlNode = xmldocTransaccion.ChildNodes.Item(1)
        Dim strCajero As String = xmlN_tran.Attributes("cajero").InnerText
        Dim tdpTipoDePAgo As Integer = CType(xmlN_tran("TIPO-DE-PAGO").InnerXml.Trim, Integer)
        Dim strSerieRemision As String
        Dim strNumeroRemision As String
        ' Vehicle payments (type 3) look up remissions by plate, so serie and number are only
        ' demanded for the other types.
        If tdpTipoDePAgo <> enTiposDePago.PagoRemisiones Then
            ' Or evaluates both sides, so both nodes must exist even when the first is empty; a
            ' missing node throws and ends in the Catch below.
            If xmlN_tran("SERIE-REMISION").InnerXml.Trim.Length < 1 Or xmlN_tran(strconsNodoNumeroRemisionCantidadRemisiones).InnerXml.Trim.Length < 1 Then
                jTellerCommon.addJTellerNodes(xmldocTransaccion, "1", "Debe ingresar valores para la Serie y el Número de la remisión.", "S", "")
                Return xmldocTransaccion.InnerXml
            Else
                ' Only the first character of the serie is kept, so "AB" becomes "A".
                strSerieRemision = xmlN_tran("SERIE-REMISION").InnerXml.Trim.Substring(0, 1)
                strNumeroRemision = xmlN_tran(strconsNodoNumeroRemisionCantidadRemisiones).InnerXml.Trim
            End If
        End If
        Dim strMonto As String = xmlN_tran("TOTAL").InnerXml.Trim
        ' A trailing space is appended so Substring(0, 2) works for one-character codes: "P"
        ' becomes "P " and then "P" after Trim.
        Dim strTipoDePlaca As String = jTellerCommon.plateNameFromType((xmlN_tran("CODIGO-DE-PLACA").InnerXml.Trim & " ").Substring(0, 2).Trim)
        Dim strPlaca As String = xmlN_tran("NO.-DE-PLACA").InnerXml.Trim
        Dim strAgenciaPago As String = xmlN_tran.Attributes("agencia").InnerText
        Agencia = strAgenciaPago
        Dim etdp As enTiposDePago

            ' Any VALIDACION value other than "" or "S" matches no Case, and the function ends
            ' without returning a string.
            Select Case Trim(xmlN_tran("VALIDACION").InnerXml)
                Case ""
                    ' The integer is assigned to the enum unchecked; a value such as 7 reaches
                    ' strConsulta, whose Case Else reports an undefined payment type.
                    etdp = tdpTipoDePAgo
                    Dim strRetorno As String
                    strRetorno = Me.strConsulta(strSerieRemision, strNumeroRemision, strTipoDePlaca, strPlaca, strMonto, strAgenciaPago, strCajero, etdp, xmldocTransaccion)
                    tdpTipoDePAgo = etdp
                    Return strRetorno
                Case "S"
                    ' Confirmation copies into SECUENCIA the id that the first pass stored in
                    ' ID-PAGO-REMISION.
                    xmlN_tran("SECUENCIA").InnerXml = xmlN_tran(strconsNodoId).InnerXml
                    jTellerCommon.addJTellerNodes(xmldocTransaccion, "0", "", "S", "")
                    Return xmldocTransaccion.InnerXml
            End Select
        Catch exError As Exception
            ' Code "1" with "N" marks failure; the exception message is sent back to the cashier
            ' inside the document.
            jTellerCommon.addJTellerNodes(xmldocTransaccion, "1", "Error: " & exError.Message, "N", "0")
            Return xmldocTransaccion.InnerXml
        End Try

    End Function

    Public Function ConsultaMultas(ByVal jTellerXml As String) As String
        Dim xmlDocument As New XmlDocument
        xmlDocument.LoadXml(jTellerXml)

        Dim xmlTransaccion As XmlNode = xmlDocument.ChildNodes.Item(1)
        Dim Placa As String = jTellerCommon.plateNameFromType(Trim(xmlTransaccion("CODIGO-DE-PLACA").InnerXml))
        ' Plate numbers are left-padded with zeros to six characters, so "123" becomes "000123".
        Dim Numero As String = Trim(xmlTransaccion("NO.-DE-PLACA").InnerXml).PadLeft(6, "0")

    End Function

#End Region

#Region "Metodos Privados"

    ''' <summary>
    ''' Dispatches on payment type. Each branch validates input, calls the matching insert method,
    ''' writes the results into the "transaction" element, and appends "0"/"S" on success or "1"/"N"
    ''' with a message on failure. Validation and insert failures return the document XML rather
    ''' than throw; exceptions from the insert helpers propagate to strTransaccion.
    ''' </summary>
    Private Function strConsulta(ByRef strSerieRemision As String, ByRef strNumeroRemision As String, ByRef strTipoDePlaca As String, ByRef strPlaca As String, ByRef strMonto As String _
    , ByRef strAgenciaPago As String, ByRef strCajero As String, ByRef tdpTipoDePago As enTiposDePago, ByRef xmlTransaccionCaja As XmlDocument) As String
        Dim strMensaje As String = ""
        Dim strMensajeError As String
        Dim stroPlaca As String
        Dim stroTipoDePlaca As String
        Dim stroMonto As String
        Dim iRemisionesVehiculo As Integer
        Dim strIdTransaccion As String
        Dim strRemisionesDelVehiculo As String
        Dim dblTotalRemisiones As Double
        Dim strIdTransaccionUnicoPago As String
        Dim strDetalleRemisiones As String

        Select Case tdpTipoDePago
            Case enTiposDePago.PagoLibre
                If Not blValidarDatosDeEntradaPagoLibre(strSerieRemision, strNumeroRemision, strMonto, strTipoDePlaca, strPlaca, strMensaje) Then
                    jTellerCommon.addJTellerNodes(xmlTransaccionCaja, "1", strMensaje, "N", "0")
                    Return xmlTransaccionCaja.InnerXml
                End If

                ' strIdTransaccion receives the id from the stored procedure's @o_dId_consulta
                ' output.
                If Me.blInsertarPagoLibre(strSerieRemision, strNumeroRemision, strTipoDePlaca, strPlaca, strMonto, strAgenciaPago, strCajero, enMediosDePago.Caja, strIdTransaccion, strMensajeError) Then
                    CType(xmlTransaccionCaja("transaction"), XmlNode)(strconsNodoId).InnerXml = strIdTransaccion
                    ' Print ids use the prefix "R" for free and single-remission payments and "V"
                    ' for vehicle payments.
                    CType(xmlTransaccionCaja("transaction"), XmlNode)(strconsNodoIdImpresion).InnerXml = "R" & strIdTransaccion
                    CType(xmlTransaccionCaja("transaction"), XmlNode)(strconsNodoMonto).InnerXml = strMonto
                    CType(xmlTransaccionCaja("transaction"), XmlNode)(strconsNodoMontoEscondido).InnerXml = strMonto
                    jTellerCommon.addJTellerNodes(xmlTransaccionCaja, "0", "", "S", "0")
                    Return xmlTransaccionCaja.InnerXml
                Else
                    jTellerCommon.addJTellerNodes(xmlTransaccionCaja, "1", strMensajeError, "N", "0")
                    Return xmlTransaccionCaja.InnerXml
                End If
            Case enTiposDePago.PagoRemision
                If Not blValidarDatosRemision(strSerieRemision, strNumeroRemision, strMensaje) Then
                    jTellerCommon.addJTellerNodes(xmlTransaccionCaja, "1", strMensaje, "N", "0")
                    Return xmlTransaccionCaja.InnerXml
                End If

                ' The serie and number typed by the cashier select the remission; plate, plate
                ' type and amount come back from the service and overwrite the cashier's values
                ' below.
                If Me.blConsultarEInsertarRemision(strSerieRemision, strNumeroRemision, strAgenciaPago, strCajero, enMediosDePago.Caja, tdpTipoDePago, strIdTransaccion, stroPlaca, stroTipoDePlaca, stroMonto, strDetalleRemisiones, strMensajeError) Then
                    CType(xmlTransaccionCaja("transaction"), XmlNode)(strconsNodoId).InnerXml = strIdTransaccion
                    CType(xmlTransaccionCaja("transaction"), XmlNode)(strconsNodoIdImpresion).InnerXml = "R" & strIdTransaccion
                    CType(xmlTransaccionCaja("transaction"), XmlNode)("NO.-DE-PLACA").InnerXml = stroPlaca
                    CType(xmlTransaccionCaja("transaction"), XmlNode)(strconsNodoMonto).InnerXml = stroMonto
                    CType(xmlTransaccionCaja("transaction"), XmlNode)(strconsNodoMontoEscondido).InnerXml = stroMonto

                    ' Agency "9999" receives the detail in DETALLE-REMISIONES with CRLFs replaced
                    ' by spaces, and a single space when the detail is empty. Every other agency
                    ' instead gets the service's plate type converted back to a plate code.
                    If strAgenciaPago = "9999" Then
                        CType(xmlTransaccionCaja("transaction"), XmlNode)("DETALLE-REMISIONES").InnerXml = IIf(strDetalleRemisiones.Trim = "", " ", strDetalleRemisiones.Replace(vbCrLf, " "))
                    Else
                        CType(xmlTransaccionCaja("transaction"), XmlNode)("CODIGO-DE-PLACA").InnerXml = jTellerCommon.plateTypeFromName(stroTipoDePlaca)
                    End If

                    ' The fifth argument carries the remission detail text on success, where the
                    ' other branches pass "0".
                    jTellerCommon.addJTellerNodes(xmlTransaccionCaja, "0", "", "S", strDetalleRemisiones)
                    Return xmlTransaccionCaja.InnerXml
                Else
                    jTellerCommon.addJTellerNodes(xmlTransaccionCaja, "1", strMensajeError, "N", "0")
                    Return xmlTransaccionCaja.InnerXml
                End If
            Case enTiposDePago.PagoRemisiones
                If Not blValidarDatosConsultaRemisiones(strTipoDePlaca, strPlaca, strMensaje) Then
                    jTellerCommon.addJTellerNodes(xmlTransaccionCaja, "1", strMensaje, "N", "")
                    Return xmlTransaccionCaja.InnerXml
                End If

                ' One id is generated here and passed to every row inserted for the vehicle,
                ' grouping them as one payment.
                strIdTransaccion = strObtenerIdTransaccionTimestamp(strCajero, enMediosDePago.Caja)

                strIdTransaccionUnicoPago = ""
                If blConsultarEInsertarRemisiones(strIdTransaccion, strTipoDePlaca, strPlaca, strAgenciaPago, strCajero, _
                dblTotalRemisiones, iRemisionesVehiculo, enMediosDePago.Caja, strRemisionesDelVehiculo, strIdTransaccionUnicoPago, strMensajeError) Then

                    ' The Double is converted to a string implicitly, so the decimal separator
                    ' follows the current culture.
                    CType(xmlTransaccionCaja("transaction"), XmlNode)(strconsNodoMonto).InnerXml = dblTotalRemisiones
                    CType(xmlTransaccionCaja("transaction"), XmlNode)(strconsNodoMontoEscondido).InnerXml = dblTotalRemisiones
                    CType(xmlTransaccionCaja("transaction"), XmlNode)(strconsNodoNumeroRemisionCantidadRemisiones).InnerXml = iRemisionesVehiculo
                    CType(xmlTransaccionCaja("transaction"), XmlNode)("SERIE-REMISION").InnerXml = "M"
                    CType(xmlTransaccionCaja("transaction"), XmlNode)(strconsNodoId).InnerXml = strIdTransaccion
                    ' The print id uses the id returned for the last inserted row, not the
                    ' timestamp id stored in ID-PAGO-REMISION.
                    CType(xmlTransaccionCaja("transaction"), XmlNode)(strconsNodoIdImpresion).InnerXml = "V" & strIdTransaccionUnicoPago
                    If strAgenciaPago = "9999" Then
                        CType(xmlTransaccionCaja("transaction"), XmlNode)("DETALLE-REMISIONES").InnerXml = IIf(strRemisionesDelVehiculo = "", " ", strRemisionesDelVehiculo.Replace(vbCrLf, " "))
                    End If
                    ' Builds the summary shown to the cashier: a total of 150.5 over 2 remissions
                    ' reads "Q150.50" and "de 2 remisiones", and a single remission uses
                    ' "remision".
                    jTellerCommon.addJTellerNodes(xmlTransaccionCaja, "0", "", "S", "El vehiculo " & strTipoDePlaca & "-" & strPlaca & " tiene un total de Q" & _
                    FormatNumber(dblTotalRemisiones, 2, TriState.True, TriState.True, TriState.True) & vbCrLf & " de " & iRemisionesVehiculo & " " & IIf(iRemisionesVehiculo > 1, "remisiones", "remision") & _
                            " por concepto de remisiones de la Municipalidad de Meltario." & vbCrLf & "Detalle de las remisiones:" & vbCrLf & strRemisionesDelVehiculo)
                    Return xmlTransaccionCaja.InnerXml
                Else
                    jTellerCommon.addJTellerNodes(xmlTransaccionCaja, "1", strMensajeError, "N", "0")
                    Return xmlTransaccionCaja.InnerXml
                End If
            Case Else
                jTellerCommon.addJTellerNodes(xmlTransaccionCaja, "1", "Tipo de pago enviado no esta definido", "N", "0")
                Return xmlTransaccionCaja.InnerXml
        End Select
    End Function

    Private Shared Function blValidarDatosDeEntradaPagoLibre(ByRef strSerieRemision As String, ByRef strNumeroRemision As String, ByRef strMonto As String, _
    ByRef strTipoDePlaca As String, ByRef strPlaca As String, ByRef strMensajeError As String) As Boolean
        Dim blRetorno As Boolean = True

        If strSerieRemision.Length = 0 Then
            strMensajeError = "Por favor ingrese la serie de la remision"
            blRetorno = False
        End If
        If strNumeroRemision.Length = 0 Then
            strMensajeError = "Por favor ingrese el numero de la remision"
            blRetorno = False
        End If
        If strMonto.Length = 0 OrElse Not IsNumeric(strMonto) OrElse Not Convert.ToDouble(strMonto) > 0 Then
            strMensajeError = "Por favor ingrese el monto de la remision"
            blRetorno = False
        End If
        If strTipoDePlaca.Length = 0 Then
            strMensajeError = "Por favor ingrese el tipo de placa de la remision"
            blRetorno = False
        End If
        If strPlaca.Length < 6 Then
            strMensajeError = "Por favor ingrese la placa de la remision"
            blRetorno = False
        End If
        Return blRetorno
    End Function

    ''' <summary>
    ''' Checks only that serie and number are non-empty; if both are empty, the number message is
    ''' the one reported.
    ''' </summary>
    Private Shared Function blValidarDatosRemision(ByRef strSerieRemision As String, ByRef strNumeroRemision As String, ByRef strMensajeError As String) As Boolean
        Dim blRetorno As Boolean = True
        If strSerieRemision.Length = 0 Then
            strMensajeError = "Por favor ingrese la serie de la remision"
            blRetorno = False
        End If
        If strNumeroRemision.Length = 0 Then
            strMensajeError = "Por favor ingrese el numero de la remision"
            blRetorno = False
        End If
        Return blRetorno
    End Function

    ''' <summary>
    ''' Requires a non-empty plate type and plate; unlike the free-payment check, there is no
    ''' minimum plate length.
    ''' </summary>
    Private Shared Function blValidarDatosConsultaRemisiones(ByRef strTipoDePlaca As String, ByRef strPlaca As String, ByRef strMensajeError As String) As Boolean
        Dim blRetorno As Boolean = True
        If strTipoDePlaca.Length = 0 Then
            strMensajeError = "Por favor ingrese el tipo de placa de la remision"
            blRetorno = False
        End If
        If strPlaca.Length = 0 Then
            strMensajeError = "Por favor ingrese la placa de la remision"
            blRetorno = False
        End If
        Return blRetorno
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value stays inside its SQL string literal: it's becomes it''s.
    ''' </summary>
    Private Shared Function strValorSql(ByVal strValor As String) As String
        Return Replace(strValor, "'", "''")
    End Function

    ''' <summary>
    ''' Returns the text unchanged if IsNumeric accepts it; otherwise it throws, which aborts the
    ''' SQL batch before it runs, and strTransaccion reports the error.
    ''' </summary>
    Private Shared Function strNumeroSql(ByVal strValor As String) As String
        If Not IsNumeric(strValor) Then
            Throw New System.Exception("Valor numerico no valido: " & strValor)
        End If
        Return strValor
    End Function

#End Region

#Region "Consulta e inserción en Sybase"

    ''' <summary>
    ''' Fetches one remission by serie and number from the service. The response must have a root
    ''' "remisiones"; no children means the remission does not exist. The first child's PLACA,
    ''' TIPO_PLACA and TOTAL go into a T-SQL batch that runs spemx_insertaRemision and selects its
    ''' return value, id and message as one row. The outputs are set only when that return value is
    ''' "0".
    ''' </summary>
    Public Function blConsultarEInsertarRemision(ByRef strSerieRemision As String, ByRef strRemision As String, ByRef strAgenciaPago As String, ByRef strCajero As String _
    , ByVal emdpMedioDePago As enMediosDePago, ByRef etdpTipoDePago As enTiposDePago, ByRef stroIdConsulta As String, ByRef stroPlaca As String _
    , ByRef stroTipoDePlaca As String, ByRef stroMonto As String, ByRef stroDetalleRemision As String, ByRef strMensajeError As String) As Boolean
        Dim strRemisionCONSULTA As String = Me.wreConsultaTalvatix.consultaRemisionXNumeroxml(strSerieRemision, strRemision, wstrUsuarioWSTalvatix, wstrPassWSTalvatix)
        Dim xmlProcesarRemision As New XmlDocument
        xmlProcesarRemision.LoadXml(strRemisionCONSULTA)
        If CType(xmlProcesarRemision("remisiones"), XmlNode).ChildNodes.Count = 0 Then
            strMensajeError = strconsMensajeNoExisteRemision
            Return False
        Else
            ' ChildNodes.Item(0) is taken as the "remisiones" root, so the response must not start
            ' with an XML declaration or other node.
            Dim xmlRemision As XmlNode = xmlProcesarRemision.ChildNodes.Item(0).FirstChild
            Dim strSql As String
            strSql = "declare @w_iReturnSp int, @w_iIdRemision numeric(12,0), @w_vMensaje varchar(1024)" & vbCrLf
            strSql &= "exec @w_iReturnSp = spemx_insertaRemision" & vbCrLf
            strSql &= "@i_cSerieRemision='" & strValorSql(strSerieRemision) & "', @i_cTipoDePago='" & _
            etdpObtenerCodigoTipoDePago(etdpTipoDePago) & "', @i_vRemision='" & strValorSql(strRemision) & "', @i_cMediodePago='" & _
            Left(emdpMedioDePago.ToString, 1) & "', @i_cPlaca='" & strValorSql(xmlRemision("PLACA").InnerXml) & "', @i_vTipodePlaca='" & strValorSql(xmlRemision("TIPO_PLACA").InnerXml) & "', @i_mMonto=" & strNumeroSql(xmlRemision("TOTAL").InnerXml) & ", @i_agencia_pago=" & strNumeroSql(strAgenciaPago) & ", @i_vUsuario='" & strValorSql(strCajero) & "', "
            strSql &= "@o_dId_consulta=@w_iIdRemision output, @o_vMsg = @w_vMensaje output" & vbCrLf
            strSql &= "select @w_iReturnSp as valor_return, @w_iIdRemision as IdRemision, @w_vMensaje as MensajeError"
            Dim strRespuestaDespuesDeInsertar(2) As String
            strRespuestaDespuesDeInsertar(0) = "0"
            ' The returned array replaces the one declared above, so the preset "0" is never what
            ' gets tested.
            strRespuestaDespuesDeInsertar = blInsertarEnSybase(strSql)
            If strRespuestaDespuesDeInsertar(0) = "0" Then
                stroPlaca = xmlRemision("PLACA").InnerXml
                stroTipoDePlaca = xmlRemision("TIPO_PLACA").InnerXml
                stroMonto = xmlRemision("TOTAL").InnerXml
                stroIdConsulta = strRespuestaDespuesDeInsertar(1)
                ' Four lines separated by CRLF; the PR branch later flattens them to spaces for
                ' agency 9999.
                stroDetalleRemision = "Placa: " & xmlRemision("TIPO_PLACA").InnerXml & "-" & xmlRemision("PLACA").InnerXml & vbCrLf
                stroDetalleRemision &= "Infractor:" & xmlRemision("INFRACTOR").InnerXml & vbCrLf
                stroDetalleRemision &= "Fecha de la infraccion: " & xmlRemision("FECHA_INFRACCION").InnerXml & vbCrLf
                stroDetalleRemision &= "Total de la remision: " & xmlRemision("TOTAL").InnerXml
                xmlProcesarRemision = Nothing
                xmlRemision = Nothing
                Return True
            Else
                strMensajeError = strRespuestaDespuesDeInsertar(2)
                xmlProcesarRemision = Nothing
                xmlRemision = Nothing
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Inserts a free payment with the fixed type code 'PL', taking plate, type and amount from the
    ''' cashier's input instead of the service. Success means a return value of "0"; strIdConsulta
    ''' then gets the procedure's id. Exceptions are rethrown as new exceptions carrying only the
    ''' message.
    ''' </summary>
    Public Function blInsertarPagoLibre(ByRef strSerieRemision As String, ByRef strNumeroRemision As String, ByRef strTipoDePlaca As String, ByRef strPlaca As String _
    , ByRef strMonto As String, ByRef strAgenciaPago As String, ByRef strCajero As String, ByRef emdpMedioDePago As enMediosDePago, ByRef strIdConsulta As String, ByRef strMensajeError As String) As Boolean
        Dim strInsertarSql As String
        Dim strRespuestaDespuesDeInsertar(2) As String
        Dim ioExc As Exception
        Try
            strInsertarSql = "declare @w_iReturnSp int, @w_iIdRemision int, @w_vMensaje varchar(1024)" & vbCrLf
            strInsertarSql &= "exec @w_iReturnSp = spemx_insertaRemision" & vbCrLf
            strInsertarSql &= "@i_cSerieRemision='" & strValorSql(strSerieRemision) & "', @i_vRemision='" & strValorSql(strNumeroRemision) & "', @i_cTipoDePago='PL', @i_cMediodePago='" & _
            Left(emdpMedioDePago.ToString, 1) & "', @i_cPlaca='" & strValorSql(strPlaca) & "', @i_vTipodePlaca='" & strValorSql(strTipoDePlaca) & "', @i_mMonto=" & strNumeroSql(strMonto) & ", @i_agencia_pago=" & strNumeroSql(strAgenciaPago) & ", @i_vUsuario='" & strValorSql(strCajero) & "', "
            strInsertarSql &= "@o_dId_consulta=@w_iIdRemision output, @o_vMsg = @w_vMensaje output" & vbCrLf
            strInsertarSql &= "select @w_iReturnSp as valor_return, @w_iIdRemision as IdRemision, @w_vMensaje as MensajeError"
            strRespuestaDespuesDeInsertar = blInsertarEnSybase(strInsertarSql)
            If strRespuestaDespuesDeInsertar(0) = "0" Then
                strIdConsulta = strRespuestaDespuesDeInsertar(1)
                Return True
            Else
                strMensajeError = strRespuestaDespuesDeInsertar(2)
                Return False
            End If
        Catch ioExc
            Throw New System.Exception(ioExc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fetches all remissions for a plate as one string with records separated by "@" and fields by
    ''' "|". Each record is inserted through spemx_insertaRemisiones under the shared strIdConsulta.
    ''' Field indexes used are 2 serie, 3 number, 4 name, 5 date and 6 amount. A Nothing response
    ''' means the vehicle has none.
    ''' </summary>
    Public Function blConsultarEInsertarRemisiones(ByRef strIdConsulta As String, ByRef strTipoDePlaca As String, ByRef strPlaca As String, ByRef strAgenciaPago As String, ByRef strCajero As String _
    , ByRef dbloTotalRemisiones As Double, ByRef ioRemisionesVehiculo As Integer, ByRef emdpMedioDePago As enMediosDePago _
    , ByRef stroDetalleRemisiones As String, ByRef stroIdConsulta As String, ByRef strMensajeError As String) As Boolean
        Dim strRemisionesDelVehiculo As String = wreConsultaTalvatix.consultaRemision(strTipoDePlaca, strPlaca, wstrUsuarioWSTalvatix, wstrPassWSTalvatix)
        If strRemisionesDelVehiculo Is Nothing Then
            strMensajeError = strconsMensajeNoExistenRemisionesParaElVehiculo
            Return False
        End If
        Dim strRemisiones() As String
        stroDetalleRemisiones = ""
        strRemisiones = Split(strRemisionesDelVehiculo, "@")
        Dim strRemision() As String
        Dim strSql As String
        Dim dblTotalRemisiones As Double = 0
        Dim iContRemision As Integer = 0
        Dim strRespuestaDespuesDeInsertar(2) As String
        ' Runs over elements 0 to Length-2, leaving out the segment after the final "@": "a@b@"
        ' splits into three parts, and two records are processed.
        For iContRemision = 1 To strRemisiones.Length - 1
            strRemision = Split(strRemisiones.GetValue(iContRemision - 1), "|")
            strSql = "declare @w_iReturnSp int, @w_nIdRemision numeric(12,0), @w_vMensaje varchar(1024)" & vbCrLf
            strSql &= "exec @w_iReturnSp = spemx_insertaRemisiones " & vbCrLf
            strSql &= "@i_cId_consulta='" & strValorSql(strIdConsulta) & "',@i_cSerieRemision='" & _
                    strValorSql(CStr(strRemision.GetValue(2))) & "', @i_vRemision='" & strValorSql(CStr(strRemision.GetValue(3))) & _
                    "', @i_cMediodePago='" & Left(emdpMedioDePago.ToString, 1) & _
                    "', @i_cPlaca='" & strValorSql(strPlaca) & "', @i_vTipodePlaca='" & strValorSql(strTipoDePlaca) & _
                    "', @i_mMonto=" & strNumeroSql(CStr(strRemision.GetValue(6))) & _
                    ", @i_agencia_pago=" & strNumeroSql(strAgenciaPago) & ", @i_vUsuario='" & strValorSql(strCajero) & "', "
            strSql &= "@o_dId_consulta=@w_nIdRemision output, @o_vMsg = @w_vMensaje output" & vbCrLf
            strSql &= "select @w_iReturnSp as valor_return, @w_nIdRemision as IdRemision, @w_vMensaje as MensajeError"
            ' The amount is added before the insert. On a failed insert the method returns False,
            ' and rows inserted in earlier iterations, which ran as separate batches, remain
            ' inserted.
            dblTotalRemisiones += Convert.ToDouble(strRemision.GetValue(6))
            strRespuestaDespuesDeInsertar = blInsertarEnSybase(strSql)
            If strRespuestaDespuesDeInsertar(0) = "0" Then
                stroDetalleRemisiones &= "Remision: " & strRemision.GetValue(2) & "-" & strRemision.GetValue(3) & ", fecha: " & _
                        strRemision.GetValue(5) & ", nombre consignado: " & Convert.ToString(strRemision.GetValue(4)).Trim & _
                        ", monto: " & String.Format("Q {0:n2}", CType(strRemision.GetValue(6), Double)) & vbCrLf
            Else
                strMensajeError = strRespuestaDespuesDeInsertar(2)
                Return False
            End If
        Next
        ' Takes the id of the last inserted row; with no records the loop never runs and this
        ' element is still Nothing.
        stroIdConsulta = strRespuestaDespuesDeInsertar(1)
        ' The count is Length-1, matching the number of records the loop processed.
        ioRemisionesVehiculo = strRemisiones.Length - 1
        dbloTotalRemisiones = dblTotalRemisiones
        Return True
    End Function

    ''' <summary>
    ''' Opens a fresh connection per call, runs the batch, and returns the three columns of the
    ''' first result row as strings (return value, id, message); Convert.ToString turns DBNull into
    ''' an empty string. Errors are rethrown with message and stack trace joined, and Finally closes
    ''' the connection in every case.
    ''' </summary>
    Private Function blInsertarEnSybase(ByVal striSql As String) As String()
        Dim cmrComando As Sybase.Data.AseClient.AseCommand
        Dim cntConexion As Sybase.Data.AseClient.AseConnection
        Dim rdrLector As Sybase.Data.AseClient.AseDataReader
        Dim Arreglo(2) As String
        Try
            cmrComando = New Sybase.Data.AseClient.AseCommand()
            cntConexion = New Sybase.Data.AseClient.AseConnection(wstrConnectionString)
            cntConexion.Open()
            cmrComando = cntConexion.CreateCommand()
            cmrComando.CommandType = CommandType.Text
            cmrComando.CommandText = striSql
            rdrLector = cmrComando.ExecuteReader()
            rdrLector.Read()
            Arreglo(0) = Convert.ToString(rdrLector.Item(0))
            Arreglo(1) = Convert.ToString(rdrLector.Item(1))
            Arreglo(2) = Convert.ToString(rdrLector.Item(2))
            Return Arreglo

        Catch ioError As Exception
            Throw New System.Exception(ioError.Message & ioError.StackTrace)
        Finally
            If Not cntConexion Is Nothing Then cntConexion.Close()
            cntConexion = Nothing
            cmrComando.Dispose()
            cmrComando = Nothing
        End Try
    End Function

#End Region

End Class
