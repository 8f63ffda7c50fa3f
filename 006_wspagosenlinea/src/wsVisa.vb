Option Explicit On
Imports Sybase.Data.AseClient


Public Class wsVisa
    ''' <summary>
    ''' Parameter list for the stored-procedure call, built up by addPar as comma-separated
    ''' name=value pairs. It is instance state: insertSybaseRecord and existePago reset it to
    ''' Nothing in their Finally blocks, so each insert starts from an empty list.
    ''' </summary>
    Dim spPars As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Takes the jTeller request XML and returns the same document with result nodes added via
    ''' jTellerCommon.addJTellerNodes. If a matching payment already exists in Sybase it answers at
    ''' once. Otherwise it queries SAT, fills the amount nodes on success and records the payment
    ''' before answering.
    ''' </summary>
    Public Function consultaTarjeta(ByVal jTellerXml As String) As String


        Dim recibo As String
        Dim respSat As String
        Dim respSatDoc As Xml.XmlDocument
        Dim jTellerDoc As New Xml.XmlDocument
        Dim jTellerNode As Xml.XmlNode


        jTellerDoc.LoadXml(jTellerXml)
        ' Item(1) is the document's second top-level node, which is the first node after an XML
        ' declaration. This and the field reads below sit outside the Try, so a missing node
        ' throws straight to the caller instead of producing an error reply.
        jTellerNode = jTellerDoc.ChildNodes.Item(1)

        ' The values are taken as they stand: kioskoId comes from the NIT node and nit from
        ' CODIGO-DE-PLACA. nit is later used as the plate type.
        Dim kioskoId As String = Trim(jTellerNode("NIT").InnerXml)
        Dim nit As String = Trim(jTellerNode("CODIGO-DE-PLACA").InnerXml)
        Dim noPlaca As String = Trim(jTellerNode("NO.-DE-PLACA").InnerXml)
        Dim refNum As String

        Dim hoy As String
        Dim hoy2 As String
        Dim fh3 As String
        Dim anio As String = Date.Now.Year

        Dim xmlPost As String 'se mandara via POST

        ' hoy is yyyyMMdd and hoy2 is HHmmss, both zero-padded. For example, 5 March 2024 at
        ' 09:07:03 gives "20240305" and "090703".
        hoy = anio & Date.Now.Month.ToString.PadLeft(2, "0") & Date.Now.Day.ToString.PadLeft(2, "0")
        hoy2 = Date.Now.Hour.ToString.PadLeft(2, "0") & Date.Now.Minute.ToString.PadLeft(2, "0") & Date.Now.Second.ToString.PadLeft(2, "0")

        With Date.Now
            ' Hour, minute and second plus the first two digits of the padded millisecond. For
            ' example, 7 ms gives "07" and 345 ms gives "34", so 09:07:03.345 yields "09070334".
            fh3 = .Hour.ToString.PadLeft(2, "0") & .Minute.ToString.PadLeft(2, "0") & .Second.ToString.PadLeft(2, "0") & .Millisecond.ToString.PadLeft(2, "0").Substring(0, 2)
        End With

        ' This time-based value becomes the form number shown to jTeller and stored in Sybase.
        refNum = fh3


        ' The request reuses today's date for the payment date, both period bounds and the
        ' transaction date. Casilla 4 carries the plate-type code and casilla 5 the plate number,
        ' inserted without escaping.
        xmlPost = "<REQCARGOS><CODIGO_ENTE>044</CODIGO_ENTE><NIT>" & kioskoId & "</NIT>" & _
           "<FECHA_PAGO>" & hoy & "</FECHA_PAGO>" & _
           "<CODIGO_FORMULARIO>401</CODIGO_FORMULARIO>" & _
           "<NUMERO_VERSION>9</NUMERO_VERSION>" & _
           "<PERIODO_DESDE>" & hoy & "</PERIODO_DESDE>" & _
           "<PERIODO_HASTA>" & hoy & "</PERIODO_HASTA>" & _
           "<CASILLAS>" & _
               "<CASILLA ID=""4"">" & nit & "</CASILLA>" & _
               "<CASILLA ID=""5"">" & noPlaca & "</CASILLA>" & _
           "</CASILLAS>" & _
           "<FECHA_TRANSACCION>" & hoy & "</FECHA_TRANSACCION>" & _
           "<HORA_TRANSACCION>" & hoy2 & "</HORA_TRANSACCION>" & _
           "</REQCARGOS>"


        Try
            'valida que no hay decar previa
            Dim existeDeclar As String = existePago(kioskoId, nit, noPlaca)
            ' A non-empty result means a prior payment exists. The reply gets status "1" with that
            ' message and flag "N", and the SAT call is skipped.
            If existeDeclar <> "" Then
                jTellerCommon.addJTellerNodes(jTellerDoc, "1", existeDeclar, "N", existeDeclar)
                recibo = jTellerDoc.OuterXml
                ' Exit Try still runs the Finally block, and recibo has already been set.
                Exit Try
            End If

            'manda a sat para recuperar data
            respSatDoc = New Xml.XmlDocument
            ' Network or HTTP failures raised inside sendToSat land in the Catch below, while
            ' respSat is still unset.
            respSat = sendToSat(xmlPost)
            common.writeToLog(respSat)
            ' ACK001/ACK002 markers are stripped, and every "&" becomes "Ñ" before parsing. A bare
            ' "&" would make LoadXml reject the response.
            respSatDoc.LoadXml(respSat.Replace("ACK001", "").Replace("ACK002", "").Replace("&", "Ñ"))

            'envia resp a jTeller, con nodo ok/error
            If respSatDoc.ChildNodes(1).ChildNodes(2).InnerText = "0" Then
                'si respuesta fue exitosa
                'agrega record de sybase
                Dim impuesto As String = respSatDoc.ChildNodes(1).ChildNodes(1).ChildNodes(3).InnerText
                ' The SAT reply is read by position, not by tag name. Under the second top-level
                ' node, child 2 is the status ("0" means success) and child 3 the message. Child 1
                ' holds the data fields: 1 name, 2 period, 3 tax, 4 interest, 5 fines, 6 total.
                Dim intereses As String = respSatDoc.ChildNodes(1).ChildNodes(1).ChildNodes(4).InnerText
                Dim multas As String = respSatDoc.ChildNodes(1).ChildNodes(1).ChildNodes(5).InnerText
                Dim nombreC As String = respSatDoc.ChildNodes(1).ChildNodes(1).ChildNodes(1).InnerText
                Dim periodo As String = respSatDoc.ChildNodes(1).ChildNodes(1).ChildNodes(2).InnerText
                Dim total As String = respSatDoc.ChildNodes(1).ChildNodes(1).ChildNodes(6).InnerText

                'que va en el recibo de jTeller
                jTellerNode("IMPUESTO").InnerXml = impuesto
                jTellerNode("INTERESES").InnerXml = intereses
                jTellerNode("MORA").InnerXml = multas
                jTellerNode("TOTAL-IMPUESTO").InnerXml = total
                jTellerNode("NOMBRE").InnerXml = nombreC
                jTellerNode("NO.-FORMULARIO").InnerXml = refNum
                jTellerNode("PERIODO").InnerXml = periodo

                'texto para los pritn-screen en la trans essporest
                Dim txt As String = "Nombre: " & nombreC & vbCrLf
                ' The text shown to jTeller labels the NIT line with kioskoId and turns the
                ' plate-type code into a name through jTellerCommon.plateNameFromType.
                txt &= "Nit: " & kioskoId & vbCrLf
                txt &= "Placa: " & jTellerCommon.plateNameFromType(nit) & " - " & noPlaca & vbCrLf
                ' FormatNumber converts the SAT strings to numbers, so a non-numeric amount throws
                ' and ends up in the Catch.
                txt &= "Impuesto: " & FormatNumber(impuesto) & vbCrLf
                txt &= "Intereses: " & FormatNumber(intereses) & vbCrLf
                txt &= "Mora: " & FormatNumber(multas) & vbCrLf
                txt &= "Total: " & FormatNumber(total) & vbCrLf
                txt &= "Periodo: " & periodo & vbCrLf

                'anote el pago de declar
                Dim errInsert As String = insertSybaseRecord(noPlaca, kioskoId, impuesto, intereses, multas, total, periodo, nit, nombreC, refNum)
                ' insertSybaseRecord returns Nothing on success, and VB treats Nothing as equal to
                ' "". Only a real error message triggers this throw. The amount nodes set above
                ' then stay in the reply next to the error status.
                If errInsert <> "" Then Throw New Exception(errInsert)

                'manda resp a jTller
                jTellerCommon.addJTellerNodes(jTellerDoc, respSatDoc.ChildNodes(1).ChildNodes(2).InnerText, respSatDoc.ChildNodes(1).ChildNodes(3).InnerText, "S", txt)
            Else
                'resp de SAT no es ok
                jTellerCommon.addJTellerNodes(jTellerDoc, respSatDoc.ChildNodes(1).ChildNodes(2).InnerText, respSatDoc.ChildNodes(1).ChildNodes(3).InnerText, "N", "0")
            End If

            ' This is reached after both the success and the SAT-rejection branches.
            recibo = jTellerDoc.OuterXml


        Catch ex As Exception
            ' The error reply carries status "1" and flag "N". The message, Err.Number and the raw
            ' SAT response are wrapped in CDATA so markup inside them does not break the document.
            ' respSat is Nothing when the failure happened before SAT answered.
            jTellerCommon.addJTellerNodes(jTellerDoc, "1", "<![CDATA[" & ex.Message & " * numero: [" & Err.Number & "]  *  " & respSat & "]]>", "N", "0")
            recibo = jTellerDoc.OuterXml
        Finally
            respSatDoc = Nothing
            jTellerDoc = Nothing
            jTellerNode = Nothing
        End Try

        ' recibo is set on every path that does not throw before the Try.
        Return recibo
    End Function

    ''' <summary>
    ''' Returns Nothing on success or the exception message on failure. The caller passes kioskoId
    ''' as nit and the plate-type code as tipoPlaca.
    ''' </summary>
    Private Function insertSybaseRecord(ByVal noPlaca As String, ByVal nit As String, ByVal impuesto As String, ByVal intereses As String, ByVal mora As String, ByVal total As String, ByVal periodo As String, ByVal tipoPlaca As String, ByVal nombreContribuyente As String, ByVal noFormulario As String) As String
        Dim cmd As AseCommand
        Dim cn As AseConnection
        Dim recibo As String

        Try
            cmd = New AseCommand
            cn = New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("sybaseBancaSAT"))
            cn.Open()

            cmd = cn.CreateCommand
            cmd.CommandType = CommandType.Text

            ' Every addPar call must come before CommandText is built, because each one appends to
            ' spPars in order. Contract, NIT and form-type values are fixed literals.
            addPar("@noContrato", "203103", AseDbType.Char)
            addPar("@nitContrato", "25173146", AseDbType.Char)
            addPar("@noFormulario", noFormulario, AseDbType.Char)
            addPar("@noPlaca", noPlaca, AseDbType.Char)
            addPar("@nitDecla", nit, AseDbType.Char)
            addPar("@xmlrespuesta", "", AseDbType.Char)
            addPar("@impuesto", impuesto, AseDbType.Money)
            addPar("@intereses", intereses, AseDbType.Money)
            addPar("@mora", mora, AseDbType.Money)
            addPar("@total", total, AseDbType.Money)
            addPar("@tipoFormulario", "4019", AseDbType.Char)
            addPar("@periodo", periodo, AseDbType.VarChar)
            addPar("@tipoPlaca", tipoPlaca, AseDbType.Char)
            addPar("@xmlMessage", "", AseDbType.Char)
            addPar("@archivoAsiste", "", AseDbType.Char)
            ' Empty DateTime values are emitted as '' literals, since addPar quotes every
            ' non-numeric type.
            addPar("@fHEnvio", "", AseDbType.DateTime)
            addPar("@fHRespuesta", "", AseDbType.DateTime)
            addPar("@ofEntrega", "0", AseDbType.TinyInt)
            addPar("@usrVianet", "JTeller", AseDbType.Char)
            addPar("@rmIp", "0", AseDbType.Char)
            ' The integer 0 is implicitly converted to the string "0" that addPar expects.
            addPar("@tipo8209", 0, AseDbType.TinyInt)

            addPar("@nomCont", nombreContribuyente, AseDbType.VarChar)

            ' The call is sent as plain text of the form "insertaPagoSat
            ' @noContrato='203103',@impuesto=150.00,...". Named arguments come from spPars, not
            ' from AseParameter objects.
            cmd.CommandText = "insertaPagoSat " & spPars
            cmd.ExecuteNonQuery()


        Catch ex As Exception
            ' A failed Decimal.Parse in addPar, for example an empty amount, is caught here and
            ' returned as the message.
            recibo = ex.Message
        Finally
            cn.Close()
            cn = Nothing
            cmd.Dispose()
            cmd = Nothing
            spPars = Nothing
        End Try

        Return recibo
    End Function

    Private Function existePago(ByVal nit As String, ByVal tipoPlaca As String, ByVal noPlaca As String) As String
        Dim cmd As AseCommand
        Dim cn As AseConnection
        Dim noCalcomania As String

        Try

            cn = New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("sybaseBancaSAT"))
            cn.Open()

            ' Rows whose Estado is 'N' do not count as an existing payment. The three values are
            ' bound as real parameters rather than concatenated.
            cmd = New AseCommand("select calcomania from sat_pagos where TipoPlaca = @tipoPlaca and Placa = @noPlaca and NITDeclaracion = @nit and Estado != 'N'", cn)
            cmd.Parameters.Add(New AseParameter("@tipoPlaca", tipoPlaca))
            cmd.Parameters.Add(New AseParameter("@noPlaca", noPlaca))
            cmd.Parameters.Add(New AseParameter("@nit", nit))
            noCalcomania = cmd.CommandText
            ' ExecuteScalar returns the first column of the first row, or Nothing when no row
            ' matches.
            noCalcomania = cmd.ExecuteScalar


            ' Convert.ToString(Nothing) is "", so no match yields an empty result.
            If Convert.ToString(noCalcomania) = "" Then
                Return ""
            Else
                Return "Ya existe pago, con calcomania: " & noCalcomania
            End If


        Catch ex As Exception
            ' Rethrown with the same message so consultaTarjeta's Catch reports it as an error
            ' reply.
            Throw New Exception(ex.Message)
        Finally
            cn.Close()
            cn = Nothing
            If Not cmd Is Nothing Then cmd.Dispose()
            cmd = Nothing
            spPars = Nothing
        End Try
    End Function

    Private Function sendToSat(ByVal xmlPost As String) As String
        Dim req As System.Net.HttpWebRequest
        Dim rsp As System.Net.HttpWebResponse
        Dim enc As System.Text.Encoding
        Dim PostData As Byte()
        Dim sPostdata As String
        Dim lenPostData As String
        Dim sGetRequestStream As System.IO.Stream
        Dim sr As System.IO.StreamReader
        Dim sResultado As String


        ' Every "!" in the configured URL is turned into "&" before use. For example, "a?x=1!y=2"
        ' becomes "a?x=1&y=2".
        Dim urlSat As String = Replace(System.Configuration.ConfigurationSettings.AppSettings("urlBancaSAT"), "!", "&")

        req = Net.WebRequest.Create(urlSat)
        lenPostData = xmlPost
        sPostdata = xmlPost
        req.ContentType = "application/x-www-form-urlencoded"
        req.ContentLength = Len(sPostdata)
        req.Method = "POST"
        ' The body is encoded with code page 1252. The ContentLength set just after, the byte
        ' count, replaces the earlier character count.
        PostData = System.Text.Encoding.GetEncoding(1252).GetBytes(sPostdata)
        req.ContentLength = PostData.Length
        sGetRequestStream = req.GetRequestStream
        sGetRequestStream.Write(PostData, 0, PostData.Length)
        sGetRequestStream.Close()

        ' GetResponse throws on HTTP error statuses, and that exception propagates to the caller.
        rsp = req.GetResponse
        enc = System.Text.Encoding.GetEncoding(1252)
        Try
            ' The response is decoded with the same code page 1252 used for the request.
            sr = New System.IO.StreamReader(rsp.GetResponseStream, enc)
            sResultado = sr.ReadToEnd
        Finally
            rsp.Close()
            If Not sr Is Nothing Then sr.Close()
        End Try

        Return sResultado

    End Function


    ''' <summary>
    ''' Numeric types (Money, TinyInt) are parsed with the invariant culture and written unquoted,
    ''' so "1,234.50" becomes 1234.50. All other types are quoted, with single quotes doubled:
    ''' O'Brien becomes 'O''Brien'.
    ''' </summary>
    Public Sub addPar(ByVal name As String, ByVal value As String, ByVal typ As AseDbType)
        ' A comma goes in only after the first pair, while spPars is non-empty.
        If spPars <> "" Then
            spPars &= ","
        End If

        If typ = AseDbType.Money Or typ = AseDbType.TinyInt Then
            spPars &= name & "=" & Decimal.Parse(value, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Else
            spPars &= name & "='" & Replace(value, "'", "''") & "'"
        End If
    End Sub


End Class
