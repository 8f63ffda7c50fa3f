' Handles insurer requests that arrive as JTeller XML. AseguradoraPrincipal reads the request's
' code attribute (984 or 985) and its VALIDACION field to choose between a lookup and a
' submission. It calls the remote service through ConsultaCel, ConsultaReclamo or Actualizacion,
' writes the answer back into the same XML document and returns that document as text. Each
' service helper posts URL-encoded form fields to the address configured under
' HttpWebRequestASEReclamo, reads the reply as Windows-1252 text, passes the raw reply back
' through a ByRef string and decides success from the reply's CError element. The caller reloads
' that raw reply to read data or the MensajeError text, so the reply string is handed back even
' when the helper returns False. A claim submission is followed by a second call that settles the
' claim number the first call returned.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Data.SqlClient
Imports ClienteTrj
Imports wspagosenlinea.ModCreditosG
Imports System.Text


Public Class wsAseguradora

    ''' <summary>
    ''' Returns the request XML with its fields filled in and the result nodes added by
    ''' jTellerCommon.addJTellerNodes. The first argument is "0" on success paths and 1 on failure
    ''' paths. Any exception inside the Try is turned into a failure result, so the caller always
    ''' gets XML back and never an exception from this method.
    ''' </summary>
    Shared Function AseguradoraPrincipal(ByRef jTellerXml As String) As String
        Dim bAgencia As Integer
        Dim strDia, strMes, strAno As String
        Dim iCajero As Integer
        Dim strFechaNacimiento, strResultado As String
        Dim oDOMs As New XmlDocument
        Dim strTipoMsj As String
        Dim strXML As String = ""

        ' Today's date is built as DDMMYYYY and used as the placeholder birth date on a successful
        ' phone lookup. Day 5 and month 3 give "0503" followed by the four-digit year.
        strDia = Now.Day
        strMes = Now.Month
        strAno = Now.Year
        strFechaNacimiento = strDia.PadLeft(2, "0") & strMes.PadLeft(2, "0") & strAno.PadLeft(4, "0")

        Try
            ' ChildNodes.Item(1) is the second top-level node, which is taken to be the request
            ' element after the XML declaration. With Option Strict Off, the attribute text is
            ' converted implicitly to Integer, so a non-numeric agencia or cajero raises an error
            ' that the outer Catch reports.
            oDOMs.LoadXml(jTellerXml)

            With oDOMs.ChildNodes.Item(1)
                bAgencia = oDOMs.ChildNodes.Item(1).Attributes.GetNamedItem("agencia").InnerText
                iCajero = oDOMs.ChildNodes.Item(1).Attributes.GetNamedItem("cajero").InnerText
                strTipoMsj = oDOMs.ChildNodes.Item(1).Attributes.GetNamedItem("code").InnerText
                ' Code 984 works on a phone registration and code 985 on a claim. Any other code
                ' leaves the document unchanged apart from serialization.
                If strTipoMsj = "984" Then
                    ' An empty VALIDACION means the first pass, which looks up data to show.
                    ' VALIDACION "S" with SECUENCIA "0" means the teller confirmed the data and it
                    ' is sent as an update.
                    If .Item("VALIDACION").InnerXml.Trim.Length = 0 Then
                        Dim bRespuesta As Boolean
                        Dim oDOMXML As XmlDocument

                        ' strXML receives the service reply. If no reply was read, strXML stays
                        ' empty and the LoadXml below raises, which ends in the outer Catch.
                        bRespuesta = ConsultaCel(.Item("NO-CELULAR").InnerXml.Trim, strXML)
                        oDOMXML = New XmlDocument
                        oDOMXML.LoadXml(strXML)
                        ' On success, each field takes the trimmed reply value, or a single space
                        ' when that value is blank, so no element is left empty. Blank dates
                        ' become "01011900" instead.
                        If bRespuesta Then
                            'Construye el XML con la información necesaria para JTeller
                            .Item("NOMBRES").InnerText = IIf(oDOMXML.SelectSingleNode("//transaction/Nombre").InnerText.Trim.Length = 0, " ", oDOMXML.SelectSingleNode("//transaction/Nombre").InnerText.Trim)
                            .Item("APELLIDOS").InnerText = IIf(oDOMXML.SelectSingleNode("//transaction/Apellido").InnerText.Trim.Length = 0, " ", oDOMXML.SelectSingleNode("//transaction/Apellido").InnerText.Trim)
                            ' The service marks a missing id type with "." and it is replaced here
                            ' by "A01". Unlike the other fields, this value is not trimmed.
                            .Item("NO-DE-ORDEN").InnerText = IIf(oDOMXML.SelectSingleNode("//transaction/TipoId").InnerText = ".", "A01", oDOMXML.SelectSingleNode("//transaction/TipoId").InnerText)
                            .Item("NO.-DE-CEDULA").InnerText = IIf(oDOMXML.SelectSingleNode("//transaction/NumId").InnerText.Trim.Length = 0, " ", oDOMXML.SelectSingleNode("//transaction/NumId").InnerText.Trim)
                            .Item("DESCRIPCION").InnerText = IIf(oDOMXML.SelectSingleNode("//transaction/Descripcion").InnerText.Trim.Length = 0, " ", oDOMXML.SelectSingleNode("//transaction/Descripcion").InnerText.Trim)
                            .Item("FECHA-TRANSACCION").InnerText = IIf(oDOMXML.SelectSingleNode("//transaction/FechTran").InnerText.Trim.Length = 0, "01011900", oDOMXML.SelectSingleNode("//transaction/FechTran").InnerText.Trim)
                            .Item("FECHA-CONSTITUCION").InnerText = IIf(oDOMXML.SelectSingleNode("//transaction/FechCons").InnerText.Trim.Length = 0, "01011900", oDOMXML.SelectSingleNode("//transaction/FechCons").InnerText.Trim)
                            .Item("ESTADO").InnerText = IIf(oDOMXML.SelectSingleNode("//transaction/Cell").InnerText.Trim.Length = 0, " ", oDOMXML.SelectSingleNode("//transaction/Cell").InnerText.Trim)
                            ' Fields the lookup does not return get fixed defaults. The birth date
                            ' is today's date, and SECUENCIA is set to 0 so that the confirmation
                            ' pass can match SECUENCIA "0".
                            .Item("FECHA-DE-NACIMIENTO").InnerXml = strFechaNacimiento
                            .Item("SEXO").InnerXml = "M"
                            .Item("DIRECCION").InnerXml = "."
                            .Item("CONSTITUCION").InnerXml = "N"
                            .Item("SECUENCIA").InnerXml = 0
                            jTellerCommon.addJTellerNodes(oDOMs, "0", "", "S", "0")
                        Else
                            'Construye el XML con la información necesaria para JTeller
                            .Item("NOMBRES").InnerXml = "."
                            ' On a failed lookup every field is set to "." and the error text from
                            ' the reply's MensajeError is shown. That element must be present in
                            ' the reply, or SelectSingleNode yields Nothing and the outer Catch
                            ' takes over.
                            .Item("APELLIDOS").InnerXml = "."
                            .Item("NO-DE-ORDEN").InnerXml = "."
                            .Item("NO.-DE-CEDULA").InnerXml = "."
                            .Item("FECHA-DE-NACIMIENTO").InnerXml = "."
                            .Item("SEXO").InnerXml = "."
                            .Item("DIRECCION").InnerXml = "."
                            .Item("DESCRIPCION").InnerXml = "."
                            .Item("FECHA-TRANSACCION").InnerXml = "."
                            .Item("FECHA-CONSTITUCION").InnerXml = "."
                            .Item("CONSTITUCION").InnerXml = "."
                            .Item("ESTADO").InnerXml = "."
                            .Item("SECUENCIA").InnerXml = 0

                            jTellerCommon.addJTellerNodes(oDOMs, 1, "CONSULTA NO ACEPTADA. " & oDOMXML.SelectSingleNode("//transaction/MensajeError").InnerText, "N", "0")
                        End If
                    ' VB's And evaluates both sides, so a request without a SECUENCIA element
                    ' fails here even when VALIDACION is not "S".
                    ElseIf .Item("VALIDACION").InnerXml.Trim = "S" And .Item("SECUENCIA").InnerXml.Trim = "0" Then
                        Dim strParametros, strFechaDeNacimiento As String
                        Dim bRespuesta As Boolean
                        Dim oDOMXML As XmlDocument

                        strFechaDeNacimiento = .Item("FECHA-DE-NACIMIENTO").InnerXml.Trim
                        ' Only one leading zero is added. A seven-character value, such as one
                        ' whose day lost its zero, becomes eight characters so that the Mid slices
                        ' below give DD/MM/YYYY. Shorter values stay misaligned.
                        If strFechaDeNacimiento.Length < 8 Then
                            strFechaDeNacimiento = "0" & strFechaDeNacimiento
                        End If

                        'Construye las parámetros
                        strParametros = "celular=" & CodificaValor(.Item("NO-CELULAR").InnerText.Trim)
                        ' Every free-text value goes through CodificaValor so that spaces,
                        ' ampersands and accented letters cannot break the form body. Agencia and
                        ' cajero are numbers and are appended as they are.
                        strParametros = strParametros & "&Accion=ActualizacionCel"
                        strParametros = strParametros & "&tipo_id=" & CodificaValor(.Item("NO-DE-ORDEN").InnerText.Trim)
                        strParametros = strParametros & "&nombre=" & CodificaValor(.Item("NOMBRES").InnerText.Trim)
                        strParametros = strParametros & "&apellido=" & CodificaValor(.Item("APELLIDOS").InnerText.Trim)
                        strParametros = strParametros & "&num_id=" & CodificaValor(.Item("NO.-DE-CEDULA").InnerText.Trim)
                        ' Converts DDMMYYYY into the slash form DD/MM/YYYY that the service
                        ' expects.
                        strParametros = strParametros & "&fecha_nac=" & CodificaValor(Mid(strFechaDeNacimiento, 1, 2) & "/" & Mid(strFechaDeNacimiento.Trim, 3, 2) & "/" & Mid(strFechaDeNacimiento, 5, 4))
                        strParametros = strParametros & "&sexo=" & CodificaValor(.Item("SEXO").InnerText.Trim)
                        strParametros = strParametros & "&direccion=" & CodificaValor(.Item("DIRECCION").InnerText.Trim)
                        strParametros = strParametros & "&cons=" & CodificaValor(.Item("CONSTITUCION").InnerText.Trim)
                        strParametros = strParametros & "&agencia=" & bAgencia
                        strParametros = strParametros & "&cajero=" & iCajero

                        ' ActualizacionCel goes through Actualizacion, which also accepts an empty
                        ' CError as success. The reply is reloaded only to read MensajeError on
                        ' failure.
                        bRespuesta = Actualizacion(strParametros, strXML)
                        oDOMXML = New XmlDocument
                        oDOMXML.LoadXml(strXML)
                        If bRespuesta Then
                            jTellerCommon.addJTellerNodes(oDOMs, "0", "", "S", "0")
                        Else
                            jTellerCommon.addJTellerNodes(oDOMs, 1, "ACTUALIZACION NO ACEPTADA. " & oDOMXML.SelectSingleNode("//transaction/MensajeError").InnerText, "N", "0")
                        End If
                    End If
                ElseIf strTipoMsj = "985" Then
                    ' The claim lookup first normalizes FECHA-OCURRENCIA to eight characters. It
                    ' is sent without slashes, unlike the claim submission, which formats the same
                    ' date with slashes.
                    If .Item("VALIDACION").InnerXml.Trim.Length = 0 Then
                        Dim bRespuesta As Boolean
                        Dim oDOMXML As XmlDocument
                        Dim strFecha, strOficio, strDiag As String
                        Dim strMensajeError, strCError, strFechaNacReclamo As String

                        strFecha = .Item("FECHA-OCURRENCIA").InnerXml.Trim
                        If strFecha.Length < 8 Then
                            strFecha = "0" & strFecha
                        End If

                        ' ConsultaReclamo accepts only CError "0". Any other code leaves
                        ' bRespuesta False, but strXML still holds the reply used for the error
                        ' message.
                        bRespuesta = ConsultaReclamo(.Item("NO-CELULAR").InnerXml.Trim, strFecha, strXML)
                        oDOMXML = New XmlDocument
                        oDOMXML.LoadXml(strXML)
                        If bRespuesta Then
                            strFechaNacReclamo = ""

                            strDiag = oDOMXML.SelectSingleNode("//transaction/estado").InnerText
                            strOficio = oDOMXML.SelectSingleNode("//transaction/consentimiento").InnerText
                            ' The reply's birth date is taken as DD/MM/YYYY, and characters 1–2,
                            ' 4–5 and 7–10 are joined into DDMMYYYY. A blank value becomes
                            ' "01011900".
                            strFechaNacReclamo = IIf(oDOMXML.SelectSingleNode("//transaction/fecha_nac").InnerText.Trim.Length = 0, "01011900", Mid(oDOMXML.SelectSingleNode("//transaction/fecha_nac").InnerText, 1, 2) & Mid(oDOMXML.SelectSingleNode("//transaction/fecha_nac").InnerText, 4, 2) & Mid(oDOMXML.SelectSingleNode("//transaction/fecha_nac").InnerText, 7, 4))

                            .Item("NOMBRES").InnerText = IIf(oDOMXML.SelectSingleNode("//transaction/nombre").InnerText.Trim.Length = 0, " ", oDOMXML.SelectSingleNode("//transaction/nombre").InnerText.Trim)
                            .Item("APELLIDOS").InnerText = IIf(oDOMXML.SelectSingleNode("//transaction/apellido").InnerText.Trim.Length = 0, " ", oDOMXML.SelectSingleNode("//transaction/apellido").InnerText.Trim)
                            .Item("FECHA-DE-NACIMIENTO").InnerXml = strFechaNacReclamo
                            .Item("SEXO").InnerText = IIf(oDOMXML.SelectSingleNode("//transaction/sexo").InnerText.Trim.Length = 0, " ", oDOMXML.SelectSingleNode("//transaction/sexo").InnerText.Trim)
                            .Item("VALOR-RECLAMABLE").InnerText = IIf(oDOMXML.SelectSingleNode("//transaction/disponible").InnerText.Trim.Length = 0, " ", oDOMXML.SelectSingleNode("//transaction/disponible").InnerText.Trim)
                            'Inicializa estos campos nulos en el host
                            .Item("DIAGNOSTICO").InnerXml = " "
                            ' These entry fields are reset to a space, or to "0" for amounts, so
                            ' that the confirmation pass starts from known values rather than
                            ' leftovers from an earlier request.
                            .Item("QA10-NIT").InnerXml = " "
                            .Item("IVA--F4-AYUDA-").InnerXml = " "
                            .Item("SERIE-DE-FACTURA").InnerXml = " "
                            .Item("NO.-FACTURA").InnerXml = " "
                            .Item("VALOR-NETO").InnerXml = "0"
                            .Item("IVA-NO-CUBIERTO").InnerXml = "0"
                            .Item("IVA-CUBIERTO").InnerXml = "0"
                            jTellerCommon.addJTellerNodes(oDOMs, "0", "", "S", "0")
                        Else
                            'Construye el XML con la información necesaria para JTeller
                            strMensajeError = oDOMXML.SelectSingleNode("//transaction/MensajeError").InnerText
                            ' Only MensajeError goes into the failure text. CError is read from
                            ' the reply, but the text shown does not include it.
                            strCError = oDOMXML.SelectSingleNode("//transaction/CError").InnerText

                            jTellerCommon.addJTellerNodes(oDOMs, 1, "CONSULTA NO ACEPTADA. " & strMensajeError, "N", "0")
                        End If
                    ' The confirmation pass submits the claim and then settles it. Both calls must
                    ' succeed before the amounts and receipt text are returned.
                    ElseIf .Item("VALIDACION").InnerXml.Trim = "S" And .Item("SECUENCIA").InnerXml.Trim = "0" Then
                        Dim strFecha, strParametros As String
                        Dim bRespuesta As Boolean
                        Dim oDOMXML As XmlDocument
                        Dim strNit, strNitPrefi, strNitLetra As String
                        Dim vNit

                        strFecha = .Item("FECHA-OCURRENCIA").InnerXml.Trim
                        strNit = .Item("QA10-NIT").InnerText.Trim
                        strNitPrefi = ""
                        strNitLetra = ""

                        If strFecha.Length < 8 Then
                            strFecha = "0" & strFecha
                        End If

                        ' The NIT splits into a number and a check character. "1234567-8" splits
                        ' at the dash into "1234567" and "8", and "12345678" also gives "1234567"
                        ' and "8" by taking the last character. Only the first two dash-separated
                        ' parts are used. An empty NIT gives Mid a negative length, which raises
                        ' an error that the outer Catch reports.
                        If InStr(strNit, "-") <> 0 Then
                            vNit = Split(strNit, "-")
                            strNitPrefi = vNit(0)
                            strNitLetra = vNit(1)
                        Else
                            strNitPrefi = Mid(strNit.Trim, 1, strNit.Trim.Length - 1)
                            strNitLetra = Right(strNit.Trim, 1)
                        End If

                        'Construye las parámetros
                        strParametros = "Accion=CreaReclamo"
                        ' The invoice date sent as FechaFactura is the occurrence date, since the
                        ' request has no separate invoice-date field.
                        strParametros = strParametros & "&celular=" & CodificaValor(.Item("NO-CELULAR").InnerText.Trim)
                        strParametros = strParametros & "&diagnostico=" & CodificaValor(.Item("DIAGNOSTICO").InnerText.Trim)
                        strParametros = strParametros & "&ocurrencia=" & CodificaValor(Mid(strFecha, 1, 2) & "/" & Mid(strFecha.Trim, 3, 2) & "/" & Mid(strFecha, 5, 4))
                        strParametros = strParametros & "&reclamo=" & CodificaValor(.Item("VALOR-RECLAMABLE").InnerText)
                        strParametros = strParametros & "&agencia=" & bAgencia
                        strParametros = strParametros & "&cajero=" & iCajero
                        strParametros = strParametros & "&cTipoId=NIT"
                        strParametros = strParametros & "&nit=" & CodificaValor(strNitPrefi)
                        strParametros = strParametros & "&dVerificador=" & CodificaValor(strNitLetra)
                        strParametros = strParametros & "&serieFact=" & CodificaValor(.Item("SERIE-DE-FACTURA").InnerText.Trim)
                        strParametros = strParametros & "&nFactura=" & CodificaValor(.Item("NO.-FACTURA").InnerText.Trim)
                        strParametros = strParametros & "&FechaFactura=" & CodificaValor(Mid(strFecha, 1, 2) & "/" & Mid(strFecha.Trim, 3, 2) & "/" & Mid(strFecha, 5, 4))
                        strParametros = strParametros & "&MontoFact=" & CodificaValor(.Item("VALOR-FACTURA").InnerText.Trim)
                        strParametros = strParametros & "&IndicIva=" & CodificaValor(.Item("IVA--F4-AYUDA-").InnerText.Trim)

                        ' The claim is created through Actualizacion, so an empty CError in the
                        ' reply also counts as accepted.
                        bRespuesta = Actualizacion(strParametros, strXML)
                        oDOMXML = New XmlDocument
                        oDOMXML.LoadXml(strXML)
                        If bRespuesta Then
                            Dim strReclamo As String

                            ' The new claim number (siniestro) and the claim amount are copied
                            ' into the request. They also go into a two-line receipt text that is
                            ' passed on only if the settlement below succeeds.
                            .Item("RECLAMO").InnerXml = oDOMXML.SelectSingleNode("//transaction/siniestro").InnerText.Trim
                            .Item("TOTAL").InnerXml = oDOMXML.SelectSingleNode("//transaction/reclamo").InnerText.Trim
                            strReclamo = "RECLAMO NO ... : " & oDOMXML.SelectSingleNode("//transaction/siniestro").InnerText.Trim & vbCrLf
                            strReclamo = strReclamo & "TOTAL A PAGAR  : Q. " & oDOMXML.SelectSingleNode("//transaction/reclamo").InnerText.Trim

                            strParametros = "Accion=FiniquitoReclamo"
                            ' The settlement call needs the siniestro number from the creation
                            ' reply, which is why the two calls must run in this order.
                            strParametros = strParametros & "&siniestro=" & CodificaValor(oDOMXML.SelectSingleNode("//transaction/siniestro").InnerText.Trim)

                            bRespuesta = Actualizacion(strParametros, strXML)
                            ' oDOMXML is reused and now holds the settlement reply. The creation
                            ' reply's values are no longer available after this line.
                            oDOMXML.LoadXml(strXML)
                            If bRespuesta Then
                                ' CDbl parses with the current culture, and Format renders each
                                ' amount as, for example, 1234.5 becoming "Q 1,234.50" with that
                                ' culture's separators. A blank or non-numeric amount raises, and
                                ' the outer Catch handles it.
                                .Item("VALOR-NETO").InnerXml = Format(CDbl(oDOMXML.SelectSingleNode("//transaction/MontoSinIva").InnerText.Trim), "Q #,##0.00")
                                .Item("IVA-NO-CUBIERTO").InnerXml = Format(CDbl(oDOMXML.SelectSingleNode("//transaction/IvaNoCubierto").InnerText.Trim), "Q #,##0.00")
                                .Item("IVA-CUBIERTO").InnerXml = Format(CDbl(oDOMXML.SelectSingleNode("//transaction/IvaCubierto").InnerText.Trim), "Q #,##0.00")
                                ' This is the only path that passes the receipt text to
                                ' addJTellerNodes instead of "0".
                                jTellerCommon.addJTellerNodes(oDOMs, "0", "", "S", strReclamo)
                            Else
                                jTellerCommon.addJTellerNodes(oDOMs, 1, "Problemas al generar Finiquito. " & oDOMXML.SelectSingleNode("//transaction/MensajeError").InnerText, "N", "0")
                            End If

                        Else
                            ' Failure to create the claim skips the settlement call entirely.
                            jTellerCommon.addJTellerNodes(oDOMs, 1, "RECLAMO NO ACEPTADA. " & oDOMXML.SelectSingleNode("//transaction/MensajeError").InnerText, "N", "0")
                        End If
                    End If
                End If
            End With
            strResultado = oDOMs.OuterXml
        Catch ex As Exception
            ' An exception after some fields were already changed still returns those changes
            ' along with the failure nodes. If LoadXml of the request itself failed, oDOMs is
            ' still empty when the failure nodes are added.
            jTellerCommon.addJTellerNodes(oDOMs, 1, "PROBLEMAS AL REALIZAR LA TRANSACCION. " & ex.Message, "N", "0")
            strResultado = oDOMs.OuterXml
        End Try
        Return strResultado
    End Function

    ''' <summary>
    ''' Sends Accion=ConsultaCel for one phone number and returns True only when the reply's CError
    ''' is exactly "0". The raw reply goes back through wstrXmlRespuesta whenever it was read, even
    ''' if the result is False. Every error is logged and turned into False instead of being
    ''' rethrown.
    ''' </summary>
    Public Shared Function ConsultaCel(ByVal strNoCelular As String, ByRef wstrXmlRespuesta As String) As Boolean
        Dim myencoder As New System.Text.ASCIIEncoding()
        Dim strParametros As String
        Dim domRespuesta As New XmlDocument
        strParametros = ""

        Try
            strParametros = "celular=" & CodificaValor(strNoCelular)
            strParametros = strParametros & "&Accion=ConsultaCel"

            ' Envia parámetros al servlet
            Dim data As Byte()
            ' ASCII is enough for the body because CodificaValor has already percent-encoded every
            ' non-ASCII character.
            data = myencoder.GetBytes(strParametros)

            Dim req As System.Net.HttpWebRequest
            Dim Respond As System.Net.HttpWebResponse
            Dim encode As System.Text.Encoding
            Dim readStream As System.IO.StreamReader
            Dim dataStream As System.IO.Stream

            ' The endpoint comes from the appSettings key HttpWebRequestASEReclamo, and every
            ' helper in this class posts to that same address. The Accion field in the body
            ' selects the operation.
            req = System.Net.HttpWebRequest.Create(System.Configuration.ConfigurationSettings.AppSettings.Get("HttpWebRequestASEReclamo"))
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            req.ContentLength = data.Length()
            dataStream = req.GetRequestStream()
            dataStream.Write(data, 0, data.Length())
            dataStream.Close()
            Respond = req.GetResponse()
            Try
                ' The reply is decoded as Windows-1252, the same code page CodificaValor uses for
                ' the request, so accented letters round-trip.
                encode = System.Text.Encoding.GetEncoding(1252)

                readStream = New System.IO.StreamReader(Respond.GetResponseStream(), encode)

                wstrXmlRespuesta = readStream.ReadToEnd()
            Finally
                ' The response is closed in Finally even if reading fails. The reader is closed
                ' only after a successful read.
                Respond.Close()
            End Try
            readStream.Close()
            domRespuesta.LoadXml(wstrXmlRespuesta)

            Dim strResError As String
            ' The reply must contain a transaction element with a CError child. Otherwise
            ' SelectSingleNode returns Nothing, the access raises, and the Catch logs it and
            ' returns False.
            strResError = domRespuesta.SelectSingleNode("//transaction/CError").InnerText


            If strResError = "0" Then
                ConsultaCel = True
            Else
                common.writeToBULog("Error de Oracle, datos envio de pago ASEP Jsp[] ." & vbCrLf & " Datos recibidos:[" & wstrXmlRespuesta & "]" & strParametros)
                ConsultaCel = False
            End If
        Catch exc As Exception
            ' An exception raised before the reply was read leaves wstrXmlRespuesta with whatever
            ' the caller passed in, and that value is what gets logged.
            common.writeToBULog("Error de catch, datos envio de pago ASEP Jsp[" & strParametros & "]." & vbCrLf & " Datos recibidos:[" & wstrXmlRespuesta & "]:" & exc.Message & " " & exc.StackTrace)
            ConsultaCel = False
        Finally
            domRespuesta = Nothing
            myencoder = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Posts a form body that the caller has already built and encoded. The Accion field inside it
    ''' chooses the operation, which is why this one method serves the phone update, the claim
    ''' creation and the settlement.
    ''' </summary>
    Public Shared Function Actualizacion(ByVal strParametros As String, ByRef wstrXmlRespuesta As String) As Boolean
        Dim myencoder As New System.Text.ASCIIEncoding()
        Dim strJsp As String
        Dim domRespuesta As New XmlDocument
        strJsp = ""

        Try
            strJsp = strParametros
            ' Envia parámetros al servlet
            Dim data As Byte()
            data = myencoder.GetBytes(strJsp)

            Dim req As System.Net.HttpWebRequest
            Dim Respond As System.Net.HttpWebResponse
            Dim encode As System.Text.Encoding
            Dim readStream As System.IO.StreamReader
            Dim dataStream As System.IO.Stream

            req = System.Net.HttpWebRequest.Create(System.Configuration.ConfigurationSettings.AppSettings.Get("HttpWebRequestASEReclamo"))
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            req.ContentLength = data.Length()
            dataStream = req.GetRequestStream()
            dataStream.Write(data, 0, data.Length())
            dataStream.Close()
            Respond = req.GetResponse()
            Try
                encode = System.Text.Encoding.GetEncoding(1252)

                readStream = New System.IO.StreamReader(Respond.GetResponseStream(), encode)

                wstrXmlRespuesta = readStream.ReadToEnd()
            Finally
                Respond.Close()
            End Try
            readStream.Close()
            domRespuesta.LoadXml(wstrXmlRespuesta)

            Dim strResError As String
            strResError = domRespuesta.SelectSingleNode("//transaction/CError").InnerText

            ' Unlike the two lookups, an empty or whitespace CError also counts as success here.
            If strResError = "0" Or strResError.Trim.Length = 0 Then
                Actualizacion = True
            Else
                common.writeToBULog("Error de Oracle, datos envio de pago ASEP Jsp[] ." & vbCrLf & " Datos recibidos:[" & wstrXmlRespuesta & "]" & strJsp)
                Actualizacion = False
            End If
        Catch exc As Exception
            common.writeToBULog("Error de catch, datos envio de pago ASEP Jsp[" & strJsp & "]." & vbCrLf & " Datos recibidos:[" & wstrXmlRespuesta & "]:" & exc.Message & " " & exc.StackTrace)
            Actualizacion = False
        Finally
            domRespuesta = Nothing
            myencoder = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a claim by phone number and occurrence date, with the same transport, logging and
    ''' CError "0" rule as ConsultaCel.
    ''' </summary>
    Shared Function ConsultaReclamo(ByVal strNoCelular As String, ByVal strFecha As String, ByRef wstrXmlRespuesta As String) As Boolean
        Dim myencoder As New System.Text.ASCIIEncoding()
        Dim strParametros As String
        Dim domRespuesta As New XmlDocument
        strParametros = ""

        Try
            strParametros = "celular=" & CodificaValor(strNoCelular)
            strParametros = strParametros & "&Accion=ConsultaReclamo"
            ' The date is sent exactly as received from the caller, as eight digits without
            ' separators.
            strParametros = strParametros & "&ocurrencia=" & CodificaValor(strFecha)

            ' Envia parámetros al servlet
            Dim data As Byte()
            Dim req As System.Net.HttpWebRequest
            Dim Respond As System.Net.HttpWebResponse
            Dim encode As System.Text.Encoding
            Dim readStream As System.IO.StreamReader
            Dim dataStream As System.IO.Stream

            data = myencoder.GetBytes(strParametros)

            req = System.Net.HttpWebRequest.Create(System.Configuration.ConfigurationSettings.AppSettings.Get("HttpWebRequestASEReclamo"))
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            req.ContentLength = data.Length()
            dataStream = req.GetRequestStream()
            dataStream.Write(data, 0, data.Length())
            dataStream.Close()
            Respond = req.GetResponse()
            Try
                encode = System.Text.Encoding.GetEncoding(1252)

                readStream = New System.IO.StreamReader(Respond.GetResponseStream(), encode)

                wstrXmlRespuesta = readStream.ReadToEnd()
            Finally
                Respond.Close()
            End Try
            readStream.Close()
            domRespuesta.LoadXml(wstrXmlRespuesta)

            Dim strResError As String
            strResError = domRespuesta.SelectSingleNode("//transaction/CError").InnerText


            If strResError = "0" Then
                ConsultaReclamo = True
            Else
                common.writeToBULog("Error de Oracle, datos envio de pago ASEP Jsp[] ." & vbCrLf & " Datos recibidos:[" & wstrXmlRespuesta & "]" & strParametros)
                ConsultaReclamo = False
            End If
        Catch exc As Exception
            common.writeToBULog("Error de catch, datos envio de pago ASEP Jsp[" & strParametros & "]." & vbCrLf & " Datos recibidos:[" & wstrXmlRespuesta & "]:" & exc.Message & " " & exc.StackTrace)
            ConsultaReclamo = False
        Finally
            domRespuesta = Nothing
            myencoder = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Posts a prebuilt form body and succeeds only on CError "0".
    ''' </summary>
    Public Shared Function CreacionReclamo(ByVal strParametros As String, ByRef wstrXmlRespuesta As String) As Boolean
        Dim myencoder As New System.Text.ASCIIEncoding()
        Dim strJsp As String
        Dim domRespuesta As New XmlDocument
        strJsp = ""

        Try
            strJsp = strParametros
            ' Envia parámetros al servlet
            Dim data As Byte()
            data = myencoder.GetBytes(strJsp)

            Dim req As System.Net.HttpWebRequest
            Dim Respond As System.Net.HttpWebResponse
            Dim encode As System.Text.Encoding
            Dim readStream As System.IO.StreamReader
            Dim dataStream As System.IO.Stream

            req = System.Net.HttpWebRequest.Create(System.Configuration.ConfigurationSettings.AppSettings.Get("HttpWebRequestASEReclamo"))
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            req.ContentLength = data.Length()
            dataStream = req.GetRequestStream()
            dataStream.Write(data, 0, data.Length())
            dataStream.Close()
            Respond = req.GetResponse()
            ' Here the response and reader are closed only after a successful read, with no inner
            ' Finally. A read failure falls straight to the Catch and leaves them open.
            encode = System.Text.Encoding.GetEncoding(1252)

            readStream = New System.IO.StreamReader(Respond.GetResponseStream(), encode)

            wstrXmlRespuesta = readStream.ReadToEnd()

            Respond.Close()
            readStream.Close()
            domRespuesta.LoadXml(wstrXmlRespuesta)

            Dim strResError As String
            strResError = domRespuesta.SelectSingleNode("//transaction/CError").InnerText

            If strResError = "0" Then
                CreacionReclamo = True
            Else
                common.writeToBULog("Error de Oracle, datos envio de pago ASEP Jsp[] ." & vbCrLf & " Datos recibidos:[" & wstrXmlRespuesta & "]" & strJsp)
                CreacionReclamo = False
            End If
        Catch exc As Exception
            common.writeToBULog("Error de catch, datos envio de pago ASEP Jsp[" & strJsp & "]." & vbCrLf & " Datos recibidos:[" & wstrXmlRespuesta & "]:" & exc.Message & " " & exc.StackTrace)
            CreacionReclamo = False
        Finally
            domRespuesta = Nothing
            myencoder = Nothing
        End Try
    End Function

    ''' <summary>
    ''' URL-encodes a value byte by byte in Windows-1252, so a space becomes "+" and a character
    ''' like ñ becomes the single escape "%f1" instead of a two-byte UTF-8 escape.
    ''' </summary>
    Private Shared Function CodificaValor(ByVal strValor As String) As String
        Return System.Web.HttpUtility.UrlEncode(strValor, System.Text.Encoding.GetEncoding(1252))
    End Function

End Class
