' Handles teller requests for vehicle charges. Each public method reads a request XML and queries
' the external service through wsCalcomanias.ConsultaCalcomanias. It then writes the amounts and a
' ticket text back into the same request node, and returns the XML with result nodes added by
' jTellerCommon.addJTellerNodes. The sticker flow (4019) first asks the database whether the plate
' is already paid. The 8209 flow prices the chosen casilla locally before calling the service. The
' 4015 flow sends vehicle identifiers and credentials. Accepted results go through
' insertSybaseRecord to a stored procedure, whose parameters addParam types, and failures are
' logged through common.writeToBULog.
Imports System.DateTime
Imports System.Math
Imports Sybase.Data.AseClient
Imports System.IO
Imports System.Web.Mail
Imports System.Xml
Imports System.Net
Imports System.Configuration
Imports wspagosenlinea.wsSATUtil

Public Class wsSat
    ''' <summary>
    ''' Shared by the instance's methods. addPar builds a comma-separated name=value list in it, and
    ''' insertSybaseRecord and existePago reset it to Nothing in their Finally blocks.
    ''' </summary>
    Dim spPars As String

#Region "Calcomanias"
    ''' <summary>
    ''' Expects a request whose second top-level node has NIT, CODIGO-DE-PLACA and NO.-DE-PLACA
    ''' children, a cajero attribute and the output children filled below. If an input child is
    ''' missing, node(...) returns Nothing and reading InnerXml throws before the Try, so the caller
    ''' gets the exception rather than result nodes.
    ''' </summary>
    Public Function consultaCalcomanias(ByVal jTellerXml As String) As String
        Dim xmlIn As New XmlDocument
        xmlIn.LoadXml(jTellerXml)
        Dim xmlOut, xmlPost, fechaHoraTransaccion, fechaTransaccion, horaTransaccion As String
        Dim nit, codigoPlaca, numeroPlaca, salida As String
        Dim node As XmlNode
        Dim xmlOutput As XmlDocument

        ' Index 1 takes the second top-level node. This relies on exactly one node, such as an XML
        ' declaration, coming before the request element.
        node = xmlIn.ChildNodes.Item(1)


        ' The date, the time and the form number come from one reading of the clock.
        Dim f As Date = Date.Now
        ' Year converts to four digits, and month and day are zero-padded. So month 3 and day 9
        ' give "0309" after the year, which reads as yyyymmdd.
        Dim anio As String = f.Year()
        Dim mes As String = f.Month.ToString.PadLeft(2, "0")
        Dim dia As String = f.Day.ToString.PadLeft(2, "0")

        fechaTransaccion = anio & mes & dia


        Dim horas As String = f.Hour.ToString.PadLeft(2, "0")
        Dim minuto As String = f.Minute.ToString.PadLeft(2, "0")
        Dim segundo As String = f.Second.ToString.PadLeft(2, "0")

        ' The time is in 24-hour form as hhmmss, e.g. 14:03:09 gives "140309".
        horaTransaccion = horas & minuto & segundo


        Dim horaNumeroFormulario = f.Hour.ToString.PadLeft(2, "0")
        minuto = f.Minute.ToString.PadLeft(2, "0")
        segundo = f.Second.ToString.PadLeft(2, "0")
        ' Only the first two characters of the millisecond text are kept: 456 ms gives "45", and 7
        ' ms is padded to "07". With the time above, the form number becomes "14030945".
        Dim milisegundo As String = f.Millisecond.ToString.PadLeft(2, "0").Substring(0, 2)
        Dim intCasilla As String
        fechaHoraTransaccion = horaNumeroFormulario & minuto & segundo & milisegundo

        nit = Trim(node("NIT").InnerXml)
        codigoPlaca = Trim(node("CODIGO-DE-PLACA").InnerXml)
        numeroPlaca = Trim(node("NO.-DE-PLACA").InnerXml)


        ' The request uses the same date as payment date and as both period bounds. It is written
        ' to the log only on failure; the service call below passes the three plate values
        ' directly.
        xmlPost = "<REQCARGOS>" &
            "<CODIGO_ENTE>044</CODIGO_ENTE>" &
            "<NIT>" & nit & "</NIT>" &
            "<FECHA_PAGO>" & fechaTransaccion & "</FECHA_PAGO>" &
            "<CODIGO_FORMULARIO>401</CODIGO_FORMULARIO>" &
            "<NUMERO_VERSION>9</NUMERO_VERSION>" &
            "<PERIODO_DESDE>" & fechaTransaccion & "</PERIODO_DESDE>" &
            "<PERIODO_HASTA>" & fechaTransaccion & "</PERIODO_HASTA>"

        xmlPost = xmlPost & "<CASILLAS><CASILLA ID=""4"">" & codigoPlaca & "</CASILLA>"
        xmlPost = xmlPost & "<CASILLA ID=""5"">" & numeroPlaca & "</CASILLA>"
        xmlPost = xmlPost & "<CASILLA ID=""11"">" & intCasilla & "</CASILLA></CASILLAS>"

        xmlPost = xmlPost & "<FECHA_TRANSACCION>" & fechaTransaccion & "</FECHA_TRANSACCION>"
        xmlPost = xmlPost & "<HORA_TRANSACCION>" & horaTransaccion & "</HORA_TRANSACCION></REQCARGOS>"
        Try


            'Verifica que no existe un pago
            Dim existePagoMsg = existePago(nit, codigoPlaca, numeroPlaca)
            If existePagoMsg <> "" Then
                jTellerCommon.addJTellerNodes(xmlIn, "1", existePagoMsg, "N", existePagoMsg)
                Return xmlIn.OuterXml()
            End If

            xmlOutput = New XmlDocument
            Dim objWSConsultaCalcormania As New wsCalcomanias.ConsultaCalcomanias
            xmlOut = objWSConsultaCalcormania.NewSendToSAT(nit, codigoPlaca, numeroPlaca, "")

            ' Acknowledgement codes are removed and every "&" becomes "Ñ" before loading, so a
            ' bare ampersand in a name doesn't make LoadXml fail. Names shown later carry the
            ' replaced character.
            xmlOutput.LoadXml(xmlOut.Replace("ACK001", "").Replace("ACK002", "").Replace("&", "Ñ"))
            Dim casillaAlza As String = ""
            ' The response is read by position. Under the second top-level node, the third child
            ' is the result code ("0" means success), the fourth is the message, and the second
            ' holds the data, whose children 1 to 6 are name, period, tax, interest, late fee and
            ' total. Any reordering of the response shifts every field.
            If xmlOutput.ChildNodes(1).ChildNodes(2).InnerText = "0" Then
                Dim NombreContribuyente = xmlOutput.ChildNodes(1).ChildNodes(1).ChildNodes(1).InnerText
                Dim casilla12, casilla13, casilla14, impuesto, intereses, Mora, PeriodoAlzar, TotalImpuesto, Multa As String
                PeriodoAlzar = xmlOutput.ChildNodes(1).ChildNodes(1).ChildNodes(2).InnerText
                impuesto = xmlOutput.ChildNodes(1).ChildNodes(1).ChildNodes(3).InnerText
                intereses = xmlOutput.ChildNodes(1).ChildNodes(1).ChildNodes(4).InnerText
                Mora = xmlOutput.ChildNodes(1).ChildNodes(1).ChildNodes(5).InnerText
                TotalImpuesto = xmlOutput.ChildNodes(1).ChildNodes(1).ChildNodes(6).InnerText
                ' Casillas 12 to 14 are looked up by ID rather than by position. A missing one
                ' makes InnerText throw, which lands in the outer catch.
                casilla12 = xmlOutput.ChildNodes(1).ChildNodes(1).SelectSingleNode("CASILLA[@ID=12]").InnerText
                casilla13 = xmlOutput.ChildNodes(1).ChildNodes(1).SelectSingleNode("CASILLA[@ID=13]").InnerText
                casilla14 = xmlOutput.ChildNodes(1).ChildNodes(1).SelectSingleNode("CASILLA[@ID=14]").InnerText

                ' Joined with hyphens for COD.VEHICULO, e.g. "2020", "123" and "7" give
                ' "2020-123-7".
                casillaAlza = casilla12 & "-" & casilla13 & "-" & casilla14
                Dim periodo As String
                periodo = PeriodoAlzar


                Try
                    ' Casilla 15 is optional in effect: a missing node or non-numeric text sets
                    ' the fine to 0. Otherwise it gets two decimals and no grouping, e.g. 12.5
                    ' gives "12.50" and 1500 gives "1500.00".
                    Multa = String.Format("{0:##########0.00}", CDbl(xmlOutput.ChildNodes(1).ChildNodes(1).SelectSingleNode("CASILLA[@ID=15]").InnerText))
                Catch ex As Exception
                    Multa = 0
                End Try

                ' The cashier attribute is read only on the success path and is stored as the user
                ' in the insert.
                Dim cajero As String = node.Attributes("cajero").InnerXml

                Dim partes() As String
                Dim Perdesde, PerHasta As String

                ' Splits the period at commas into a first part for PERIODO, up to three items,
                ' and a second part for PERIODO1. "A,B" gives "A,B" and a blank. "A,B,C,D,E" gives
                ' "A,B,C" and "D,E". With six or more items the fourth and the last are joined, so
                ' "A,B,C,D,E,F" gives "A,B,C" and "D,F".
                partes = periodo.Split(",")
                Select Case partes.Length
                    Case 0, 1
                        Perdesde = periodo
                        PerHasta = " "
                    Case 2
                        Perdesde = partes(0).ToString + "," + partes(1).ToString
                        PerHasta = " "
                    Case 3
                        Perdesde = partes(0).ToString + "," + partes(1).ToString + "," + partes(2).ToString
                        PerHasta = " "
                    Case 4
                        Perdesde = partes(0).ToString + "," + partes(1).ToString + "," + partes(2).ToString
                        PerHasta = partes(3).ToString
                    Case 5
                        Perdesde = partes(0).ToString + "," + partes(1).ToString + "," + partes(2).ToString
                        PerHasta = partes(3).ToString + "," + partes(4).ToString
                    Case Else
                        Perdesde = partes(0).ToString + "," + partes(1).ToString + "," + partes(2).ToString
                        PerHasta = partes(3).ToString + "," + partes(partes.Length - 1).ToString
                End Select


                ' Writes the service values into the request node's own children. Each child must
                ' already exist in the incoming XML, or the assignment throws and the outer catch
                ' reports the error.
                node("IMPUESTO").InnerXml = impuesto
                node("INTERESES").InnerXml = intereses
                node("MORA").InnerXml = Mora
                node("TOTAL-IMPUESTO").InnerXml = TotalImpuesto
                node("NOMBRE").InnerXml = NombreContribuyente
                node("NO.-FORMULARIO").InnerXml = fechaHoraTransaccion
                node("PERIODO").InnerXml = Perdesde
                node("MULTA").InnerXml = Multa

                node("COD.VEHICULO").InnerXml = casillaAlza
                ' CEROS gets the current year, a hyphen and the plate name that plateNameFromType
                ' returns for the plate code.
                node("CEROS").InnerXml = Date.Now.ToString("yyyy") & "-" & jTellerCommon.plateNameFromType(codigoPlaca)
                'Cortar el periodo en dos partes para mayor soporte (Campo OR11)
                Try
                    ' When the request has no PERIODO1 child, this assignment throws. The method
                    ' then answers with the message asking for the 9024 packages and returns
                    ' before a cash mark is taken or a record is inserted.
                    node("PERIODO1").InnerXml = PerHasta
                Catch ex As Exception
                    jTellerCommon.addJTellerNodes(xmlIn, "1", "Formato de XML invalido, favor aplique paquetes, transaccion 9024.", "N", "0")
                    Return xmlIn.OuterXml()
                End Try
                Dim marcaCaja As String = ""
                Dim objUtil As New wsSATUtil.Tools
                ' The next number is requested only after the PERIODO1 check passes. The same
                ' value goes to MARCA-DE-CAJA, the ticket and NoTransaccion in the insert.
                marcaCaja = objUtil.siguienteNumero
                node("MARCA-DE-CAJA").InnerXml = marcaCaja


                ' The three casillas from the response are also stored separately, so ALZA,
                ' IDENTIFICADOR and VERIFICADOR match the hyphenated COD.VEHICULO value.
                node("ALZA").InnerXml = casilla12
                node("IDENTIFICADOR").InnerXml = casilla13
                node("VERIFICADOR").InnerXml = casilla14
                Dim Ticket As String
                ' Ticket lines end with CR LF. FormatNumber uses the regional settings, so "1500"
                ' may show as "1,500.00". The full, uncut period string is printed, not the split
                ' parts.
                Ticket = "Nombre: " & NombreContribuyente & vbCrLf
                Ticket = Ticket & "Nit: " & nit & vbCrLf
                Ticket = Ticket & "Placa: " & jTellerCommon.plateNameFromType(codigoPlaca) & " - " & numeroPlaca & vbCrLf
                Ticket = Ticket & "Impuesto: " & FormatNumber(impuesto) & vbCrLf
                Ticket = Ticket & "Intereses: " & FormatNumber(intereses) & vbCrLf
                Ticket = Ticket & "Mora: " & FormatNumber(Mora) & vbCrLf
                Ticket = Ticket & "Multa: " & FormatNumber(Multa) & vbCrLf
                Ticket = Ticket & "Total: " & FormatNumber(TotalImpuesto) & vbCrLf
                Ticket = Ticket & "Periodo: " & periodo & vbCrLf

                Ticket = Ticket & "Marca de caja: " & marcaCaja

                ' Result nodes are added before the insert, carrying the service's code and
                ' message with "S" and the ticket. The insert records form type "4019". If the
                ' insert throws, the outer catch adds its own error nodes.
                jTellerCommon.addJTellerNodes(xmlIn, xmlOutput.ChildNodes(1).ChildNodes(2).InnerText, xmlOutput.ChildNodes(1).ChildNodes(3).InnerText, "S", Ticket)
                insertSybaseRecord(numeroPlaca, nit, impuesto, intereses, Mora, Multa, TotalImpuesto, periodo, codigoPlaca, NombreContribuyente, fechaHoraTransaccion, cajero, casilla12, casilla13, casilla14,
                                   PeriodoDesde:="", PeriodoHasta:="", noTransaccion:=marcaCaja, tipoFormulario:="4019", XMLCasilla:="", xmlRespuesta:="")
            Else
                ' A non-zero code from the service is passed through with its message and "N", and
                ' nothing is written to the database.
                jTellerCommon.addJTellerNodes(xmlIn, xmlOutput.ChildNodes(1).ChildNodes(2).InnerText, xmlOutput.ChildNodes(1).ChildNodes(3).InnerText, "N", "0")
            End If

            salida = xmlIn.OuterXml

        Catch ex1 As Exception
            ' Failures log the error and stack, the built request, the raw response and the
            ' original request. The method then returns the request with code "1" and a CDATA
            ' message holding the error, Err.Number and the response text.
            common.writeToBULog("Error 4019: " & ex1.Message & vbNewLine & ex1.StackTrace)
            common.writeToBULog("XMLin: " & xmlPost)
            common.writeToBULog("XMLout: " & xmlOut)
            common.writeToBULog("XMLout: " & jTellerXml)
            jTellerCommon.addJTellerNodes(xmlIn, "1", "<![CDATA[" & ex1.Message & " * numero: [" & Err.Number & "]  *  " & xmlOut & "]]>", "N", "0")
            Return xmlIn.OuterXml
        Finally
            ' Clearing references here doesn't affect the returns above, since their strings were
            ' built before the Finally block runs.
            xmlOutput = Nothing
            xmlIn = Nothing
            node = Nothing
        End Try

        ' salida is assigned only on the two normal paths inside the Try.
        Return salida
    End Function

    ''' <summary>
    ''' Saves one result row through the insertaPagoSat stored procedure, using the connection
    ''' string named sybaseBancaSAT in app settings. Each value goes through addParam, so an amount
    ''' that is not numeric is sent as VarChar text. Any error is rethrown as a new Exception whose
    ''' message joins the original message and stack trace.
    ''' </summary>
    Private Function insertSybaseRecord(ByVal noPlaca As String, ByVal nit As String, ByVal impuesto As String, ByVal intereses As String, ByVal mora As String, ByVal multa As String, ByVal total As String,
                                   ByVal periodo As String, ByVal tipoPlaca As String, ByVal nombreContribuyente As String,
                                   ByVal noFormulario As String, ByVal noCajero As String, ByVal annoAlza As String, ByVal strId As String,
                                   ByVal strDigitoVer As String, ByVal PeriodoDesde As String, ByVal PeriodoHasta As String,
                                   ByVal TipoFormulario As String, ByVal XMLCasilla As String, ByVal xmlRespuesta As String,
                                   Optional ByVal NoTransaccion As String = "") As String
        Dim myConnection As AseConnection
        Dim myCommand As AseCommand
        Dim retorno As String
        Try
            myCommand = New AseCommand
            myConnection = New AseConnection(ConfigurationSettings.AppSettings.Item("sybaseBancaSAT"))

            myConnection.Open()

            myCommand = myConnection.CreateCommand()
            myCommand.CommandType = CommandType.StoredProcedure
            addParam(myCommand, "@noContrato", "CONTRACT_NO_PLACEHOLDER", AseDbType.Char)
            addParam(myCommand, "@nitContrato", "CONTRACT_NIT_PLACEHOLDER", AseDbType.Char)

            addParam(myCommand, "@noFormulario", noFormulario, AseDbType.Char)
            addParam(myCommand, "@noPlaca", noPlaca, AseDbType.Char)
            addParam(myCommand, "@nitDecla", nit, AseDbType.Char)
            ' Both XML values are cut to their first 255 characters with Mid before being bound as
            ' Char.
            addParam(myCommand, "@xmlrespuesta", Mid(xmlRespuesta, 1, 255), AseDbType.Char)
            addParam(myCommand, "@impuesto", impuesto, AseDbType.Money)
            addParam(myCommand, "@intereses", intereses, AseDbType.Money)
            addParam(myCommand, "@mora", mora, AseDbType.Money)
            addParam(myCommand, "@multa", multa, AseDbType.Money)
            addParam(myCommand, "@total", total, AseDbType.Money)
            addParam(myCommand, "@tipoFormulario", TipoFormulario, AseDbType.Char)
            addParam(myCommand, "@periodo", periodo, AseDbType.VarChar)
            addParam(myCommand, "@tipoPlaca", tipoPlaca, AseDbType.Char)
            addParam(myCommand, "@xmlMessage", Mid(XMLCasilla, 1, 255), AseDbType.Char)
            addParam(myCommand, "@archivoAsiste", "", AseDbType.Char)
            ' The two DateTime parameters get empty strings. addParam sends these as VarChar,
            ' because its DateTime case falls to the last branch.
            addParam(myCommand, "@fHEnvio", "", AseDbType.DateTime)
            addParam(myCommand, "@fHRespuesta", "", AseDbType.DateTime)
            ' ofEntrega is 1 only for form type "8209" and 0 for every other form type.
            If TipoFormulario = "8209" Then
                addParam(myCommand, "@ofEntrega", "1", AseDbType.TinyInt)
            Else
                addParam(myCommand, "@ofEntrega", "0", AseDbType.TinyInt)
            End If
            addParam(myCommand, "@usrVianet", noCajero, AseDbType.Char)
            addParam(myCommand, "@rmIp", "0", AseDbType.Char)
            ' The Integer 0 is converted to "0" for the String parameter, then bound as a TinyInt
            ' with value 0.
            addParam(myCommand, "@Tipo8209", 0, AseDbType.TinyInt)
            addParam(myCommand, "@AnhoAlzaAuto", annoAlza, AseDbType.VarChar)
            addParam(myCommand, "@IdentificadorAuto", strId, AseDbType.VarChar)
            addParam(myCommand, "@DigitoVerificadorAuto", strDigitoVer, AseDbType.VarChar)
            addParam(myCommand, "@i_PeriodoDesde", PeriodoDesde, AseDbType.VarChar)
            addParam(myCommand, "@i_PeriodoHasta", PeriodoHasta, AseDbType.VarChar)
            ' Single quotes in the taxpayer name become hyphens, e.g. "LA 'X'" is stored as "LA
            ' -X-".
            addParam(myCommand, "@nomCont", nombreContribuyente.Replace("'", "-"), AseDbType.VarChar)
            addParam(myCommand, "@NoTransaccion", NoTransaccion, AseDbType.VarChar)
            myCommand.CommandText = "insertaPagoSat"
            myCommand.ExecuteNonQuery()

        Catch ex2 As Exception
            Throw New Exception(ex2.Message & ex2.StackTrace)
        Finally
            ' Closing, disposing and resetting spPars happen whether the procedure call succeeded
            ' or threw.
            myConnection.Close()
            myConnection = Nothing
            If Not myCommand Is Nothing Then myCommand.Dispose()
            myCommand = Nothing
            spPars = Nothing
        End Try
        Return retorno
    End Function

    ''' <summary>
    ''' Returns "" when no earlier sticker payment matches, and a fixed message otherwise;
    ''' consultaCalcomanias blocks on any non-empty result. The query looks for form 4019 rows with
    ''' this plate type, plate and NIT, Estado other than 'N', inserted on or after a fixed cutoff.
    ''' </summary>
    Private Function existePago(ByVal nit As String, ByVal tipoPlaca As String, ByVal noPlaca As String) As String
        Dim myConnection As AseConnection
        Dim myCommand As AseCommand
        Try
            Dim vlrText As String
            Dim myExcepcion As AseException
            Try
                myConnection = New AseConnection(ConfigurationSettings.AppSettings.Item("sybaseBancaSAT"))

                myConnection.Open()

                myCommand = New AseCommand("select calcomania from sat_pagos where TipoPlaca = @tipoPlaca and Placa = @noPlaca and NITDeclaracion = @nit and Estado != 'N' and TipoFormulario = '4019' and FechaHoraInsercionRegistro >= '2014-01-01' ", myConnection)
                Dim parTipoPlaca As New AseParameter("@tipoPlaca", AseDbType.VarChar)
                parTipoPlaca.Value = tipoPlaca
                myCommand.Parameters.Add(parTipoPlaca)
                Dim parNoPlaca As New AseParameter("@noPlaca", AseDbType.VarChar)
                parNoPlaca.Value = noPlaca
                myCommand.Parameters.Add(parNoPlaca)
                Dim parNit As New AseParameter("@nit", AseDbType.VarChar)
                parNit.Value = nit
                myCommand.Parameters.Add(parNit)


                vlrText = myCommand.CommandText

                ' Allows the lookup up to 300 seconds.
                myCommand.CommandTimeout = 300
                ' ExecuteScalar returns the first column of the first row. No row, or a null
                ' calcomania, converts to "". So a matching row whose calcomania is empty or null
                ' also counts as no payment.
                vlrText = Convert.ToString(myCommand.ExecuteScalar)
                If vlrText = "" Then
                    Return ""
                Else
                    Return "Ya existe pago con la informacion ingresada. Favor verificar."
                End If

            Catch ex As AseException
                ' Database errors are rethrown as "Error: " followed by the first error's message
                ' number, ">>", the message and ">>". Other errors keep only their message.
                myExcepcion = CType(ex, AseException)
                Throw New Exception("Error: " & myExcepcion.Errors(0).MessageNumber & ">>" & myExcepcion.Message & ">>")
            Catch ex1 As Exception
                Throw New Exception(ex1.Message)

            End Try

        Finally
            myConnection.Close()
            myConnection = Nothing
            If Not myCommand Is Nothing Then myCommand.Dispose()
            myCommand = Nothing
            spPars = Nothing
        End Try
    End Function
#End Region

#Region "CIV"

    ''' <summary>
    ''' Gives the amount for a casilla code and a use code. Casillas 7, 8, 9, 10 and 18 always give
    ''' 60. Casillas 11 to 14 give 120 for use codes 1, 2, 5, 9 and 14, and 60 for any other use.
    ''' Every other casilla gives 0, which consulta8209 rejects. For example, ("12", 5) gives 120,
    ''' ("12", 3) gives 60 and ("20", 1) gives 0.
    ''' </summary>
    Private Function ObtenerValorCasilla(ByVal Casilla As String, ByVal Uso As Integer) As Double
        Select Case Casilla
            Case "7"
                Return 60
            Case "8"
                Return 60
            Case "9"
                Return 60
            Case "10"
                Return 60
            Case "18"
                Return 60
            Case "11"
                Select Case Uso
                    Case 1 'Automóviles particulares
                        Return 120
                    Case 2 'Motocicletas particulares
                        Return 120
                    Case 5 'Microbuses de servicio público.
                        Return 120
                    Case 9 'Vehículos automotores con registro PT, PM, RE o PC.
                        Return 120
                    Case 14 'Motonetas
                        Return 120
                    Case Else
                        Return 60
                End Select
            Case "12"
                Select Case Uso
                    Case 1 'Automóviles particulares
                        Return 120
                    Case 2 'Motocicletas particulares
                        Return 120
                    Case 5 'Microbuses de servicio público.
                        Return 120
                    Case 9 'Vehículos automotores con registro PT, PM, RE o PC.
                        Return 120
                    Case 14 'Motonetas
                        Return 120
                    Case Else
                        Return 60
                End Select
            Case "13"
                Select Case Uso
                    Case 1 'Automóviles particulares
                        Return 120
                    Case 2 'Motocicletas particulares
                        Return 120
                    Case 5 'Microbuses de servicio público.
                        Return 120
                    Case 9 'Vehículos automotores con registro PT, PM, RE o PC.
                        Return 120
                    Case 14 'Motonetas
                        Return 120
                    Case Else
                        Return 60
                End Select
            Case "14"
                Select Case Uso
                    Case 1 'Automóviles particulares
                        Return 120
                    Case 2 'Motocicletas particulares
                        Return 120
                    Case 5 'Microbuses de servicio público.
                        Return 120
                    Case 9 'Vehículos automotores con registro PT, PM, RE o PC.
                        Return 120
                    Case 14 'Motonetas
                        Return 120
                    Case Else
                        Return 60
                End Select
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Prices one chosen casilla locally and validates the request. It then sends a REQPLACA
    ''' request to the service's 8209 call. On code "0" it fills the node with the amount, total,
    ''' name and form number, builds a ticket and records the result as form type "8209". Besides
    ''' the plate fields it needs a CODIGO-CASILLA child.
    ''' </summary>
    Public Function consulta8209(ByVal jTellerXml As String) As String
        Dim xmlIn As New XmlDocument
        xmlIn.LoadXml(jTellerXml)
        Dim xmlOut, xmlPost As String
        Dim fechaHoraTransaccion, fechaTransaccion, horaTransaccion As String
        Dim nit, codigoPlaca, numeroPlaca, codigoCasilla, valorCasilla, salida As String
        Dim node As XmlNode
        Dim xmlOutput As XmlDocument

        node = xmlIn.ChildNodes.Item(1)


        Dim f As Date = Date.Now
        Dim anio As String = f.Year()
        Dim mes As String = f.Month.ToString.PadLeft(2, "0")
        Dim dia As String = f.Day.ToString.PadLeft(2, "0")

        fechaTransaccion = anio & mes & dia


        Dim horas As String = f.Hour.ToString.PadLeft(2, "0")
        Dim minuto As String = f.Minute.ToString.PadLeft(2, "0")
        Dim segundo As String = f.Second.ToString.PadLeft(2, "0")

        horaTransaccion = horas & minuto & segundo


        Dim horaNumeroFormulario = f.Hour.ToString.PadLeft(2, "0")
        minuto = f.Minute.ToString.PadLeft(2, "0")
        segundo = f.Second.ToString.PadLeft(2, "0")
        Dim milisegundo As String = f.Millisecond.ToString.PadLeft(2, "0").Substring(0, 2)

        fechaHoraTransaccion = horaNumeroFormulario & minuto & segundo & milisegundo

        nit = Trim(node("NIT").InnerXml)
        codigoPlaca = Trim(node("CODIGO-DE-PLACA").InnerXml)
        numeroPlaca = Trim(node("NO.-DE-PLACA").InnerXml)
        codigoCasilla = Trim(node("CODIGO-CASILLA").InnerXml)
        ' The plate code string is converted implicitly to the Integer use code. Text that isn't
        ' numeric throws here, before the Try, so the caller gets the exception rather than result
        ' nodes.
        valorCasilla = CStr(ObtenerValorCasilla(codigoCasilla, codigoPlaca))

        ' The checks run in this order, and each returns the request with code "1" and its own
        ' message: empty plate number, casilla "0", then a casilla priced at 0.
        If numeroPlaca = "" Then
            jTellerCommon.addJTellerNodes(xmlIn, "1", "Ingrese el numero de placa para realizar la consulta.", "N", "0")
            Return xmlIn.OuterXml
        End If
        If codigoCasilla = "0" Then
            jTellerCommon.addJTellerNodes(xmlIn, "1", "Ingrese la opcion detalle de pago.", "N", "0")
            Return xmlIn.OuterXml
        End If
        If CDbl(valorCasilla) = 0.0 Then
            jTellerCommon.addJTellerNodes(xmlIn, "1", "Opcion de Pago no disponible en este momento.", "N", "0")
            Return xmlIn.OuterXml
        End If

        ' CODIGO_ENTE comes from the SATCodigoEnte app setting here, unlike the fixed value in the
        ' sticker flow. The single CASILLA element carries the chosen code as its ID and the local
        ' amount as its text.
        xmlPost = "<REQPLACA>" & vbNewLine _
                & "    <CODIGO_ENTE>" & ConfigurationSettings.AppSettings.Item("SATCodigoEnte") & "</CODIGO_ENTE>" & vbNewLine _
                & "        <NIT>" & nit & "</NIT>" & vbNewLine _
                & "        <TIPO>" & codigoPlaca & "</TIPO>" & vbNewLine _
                & "        <NOPLACA>" & numeroPlaca & "</NOPLACA>" & vbNewLine _
                & "        <CASILLAS>" & vbNewLine _
                & "            <CASILLA ID=" & """" & codigoCasilla & """" & ">" & String.Format("{0:n2}", valorCasilla) & "</CASILLA>" & vbNewLine _
                & "    </CASILLAS> " & vbNewLine _
                & "</REQPLACA>"
        Try


            xmlOutput = New XmlDocument
            Dim objWSConsulta As New wsCalcomanias.ConsultaCalcomanias
            ' Any failure of the service call or of loading its answer returns a generic load
            ' error with code "1". This path doesn't log.
            Try
                xmlOut = objWSConsulta.NewSendToSAT8209(xmlPost)
                xmlOutput.LoadXml(xmlOut.Replace("ACK001", "").Replace("ACK002", "").Replace("&", "Ñ"))
            Catch ex1 As Exception
                jTellerCommon.addJTellerNodes(xmlIn, "1", "Error al cargar XML desde SAT", "N", "0")
                Return xmlIn.OuterXml
            End Try

            ' Here the result is read by element name. On success the total is casilla 15 under
            ' the fifth child of the response element.
            If xmlOutput.ChildNodes(1)("COD_RESPUESTA").InnerText = "0" Then
                Dim NombreContribuyente = xmlOutput.ChildNodes(1)("NOMBRECONTRIB").InnerText
                Dim TotalImpuesto As String
                Dim periodo As String

                TotalImpuesto = xmlOutput.ChildNodes(1).ChildNodes(4).SelectSingleNode("CASILLA[@ID=15]").InnerText
                Dim cajero As String = node.Attributes("cajero").InnerXml
                node("MONTO-CASILLA").InnerXml = valorCasilla
                node("TOTAL-IMPUESTO").InnerXml = TotalImpuesto
                ' NOMBRE keeps at most 40 characters, while the ticket shows the full name.
                node("NOMBRE").InnerXml = Mid(NombreContribuyente, 1, 40)
                node("NO.-FORMULARIO").InnerXml = fechaHoraTransaccion
                node("VCODIGO-CASILLA").InnerXml = codigoCasilla.ToString
                Dim Ticket As String
                Ticket = "Nombre: " & NombreContribuyente & vbCrLf
                Ticket = Ticket & "Nit: " & nit & vbCrLf
                Ticket = Ticket & "Placa: " & jTellerCommon.plateNameFromType(codigoPlaca) & " - " & numeroPlaca & vbCrLf
                Ticket = Ticket & "Total Impuesto: " & FormatNumber(TotalImpuesto) & vbCrLf
                Ticket = Ticket & "Formulario: " & fechaHoraTransaccion & vbCrLf
                ' Casilla 10 adds a three-line confirmation banner to the ticket asking the
                ' cashier to confirm that payment.
                If (codigoCasilla = "10") Then
                    Ticket = Ticket & "*****************************************************************************" & vbCrLf
                    Ticket = Ticket & "*Esta seguro que desea pagar la casilla Reposicion de Tarjeta de Circulacion*" & vbCrLf
                    Ticket = Ticket & "*****************************************************************************" & vbCrLf
                End If
                jTellerCommon.addJTellerNodes(xmlIn, xmlOutput.ChildNodes(1)("COD_RESPUESTA").InnerText, xmlOutput.ChildNodes(1)("MENSAJE_RESPUESTA").InnerText, "S", Ticket)
                ' The local amount is stored as the tax, and interest, late fee and fine as 0,
                ' which addParam binds as Money. The response's CASILLAS inner XML and the
                ' RESREQPLACA inner XML are stored too, each cut to 255 characters.
                insertSybaseRecord(numeroPlaca, nit, valorCasilla, 0, 0, 0, TotalImpuesto, periodo, codigoPlaca, NombreContribuyente, fechaHoraTransaccion, cajero, "", "", "",
                                    PeriodoDesde:="", PeriodoHasta:="", noTransaccion:="", tipoFormulario:="8209", XMLCasilla:=xmlOutput.ChildNodes(1)("CASILLAS").InnerXml, xmlRespuesta:=xmlOutput("RESREQPLACA").InnerXml)
            Else
                ' On a non-zero code, the code and message are taken by position from the sixth
                ' and seventh children, not by name as on success.
                jTellerCommon.addJTellerNodes(xmlIn, xmlOutput.ChildNodes(1).ChildNodes(5).InnerText, xmlOutput.ChildNodes(1).ChildNodes(6).InnerXml, "N", "0")
            End If
            salida = xmlIn.OuterXml
        Catch ex2 As Exception
            common.writeToBULog("Error 8209: " & ex2.Message & vbNewLine & ex2.StackTrace)
            common.writeToBULog("XMLin: " & xmlPost)
            common.writeToBULog("XMLout: " & xmlOut)
            common.writeToBULog("XMLout: " & jTellerXml)
            jTellerCommon.addJTellerNodes(xmlIn, "1", "<![CDATA[" & ex2.Message & " * numero: [" & Err.Number & "]  *  " & xmlOut & "]]>", "N", "0")
            Return xmlIn.OuterXml
        Finally
            xmlOutput = Nothing
            xmlIn = Nothing
            node = Nothing
        End Try

        Return salida
    End Function

#End Region

#Region "Nuevas Placas"
    ''' <summary>
    ''' Looks up a new-plate charge from the vehicle's year, identifier and check digit, sending a
    ''' user and password with the request. On code "0" it copies NIT, name, plate and amounts from
    ''' response casillas into the node and ticket, then records the result as form type "4015".
    ''' Apart from the early return on a load error, every path ends at the final return, because
    ''' the outer catch does not return.
    ''' </summary>
    Public Function Consulta4015(ByVal jTellerXml As String) As String
        Dim xmlIn As New XmlDocument
        xmlIn.LoadXml(jTellerXml)
        Dim xmlOut, xmlPost As String
        Dim fechaHoraTransaccion, fechaTransaccion, horaTransaccion As String
        Dim nit, nombre, numeroPlaca, impuesto, interes, mora, total As String
        Dim AnoAlza, Identificador, DigitoVerificador As String
        Dim usuario As String
        Dim clave As String
        Dim node As XmlNode

        node = xmlIn.ChildNodes.Item(1)

        Dim f As Date = Date.Now
        Dim horas As String = f.Hour.ToString.PadLeft(2, "0")
        Dim minuto As String = f.Minute.ToString.PadLeft(2, "0")
        Dim segundo As String = f.Second.ToString.PadLeft(2, "0")
        Dim milisegundo As String = f.Millisecond.ToString.PadLeft(2, "0").Substring(0, 2)

        ' The form number here is built before the date, from the same clock reading, e.g.
        ' 09:05:03.120 gives "09050312".
        fechaHoraTransaccion = horas & minuto & segundo & milisegundo

        Dim anio As String = f.Year()
        Dim mes As String = f.Month.ToString.PadLeft(2, "0")
        Dim dia As String = f.Day.ToString.PadLeft(2, "0")

        fechaTransaccion = anio & mes & dia


        horas = f.Hour.ToString.PadLeft(2, "0")
        minuto = f.Minute.ToString.PadLeft(2, "0")
        segundo = f.Second.ToString.PadLeft(2, "0")

        horaTransaccion = horas & minuto & segundo

        usuario = "SAT_USER_PLACEHOLDER"
        clave = "SAT_PASSWORD_PLACEHOLDER"

        ' These values are read with InnerText and are not trimmed, unlike the other flows.
        AnoAlza = node("ANIO-DE-ALZA").InnerText
        Identificador = node("IDENTIFICADOR-VEHICULO").InnerText
        DigitoVerificador = node("DIGITO-VERIFICADOR-VEHICULO").InnerText
        nit = node("NIT").InnerText

        xmlPost = ""

        xmlPost = xmlPost & "<REQNUEVASPLACAS>" & vbNewLine
        xmlPost = xmlPost & vbTab & "<CODIGO_ENTE>044</CODIGO_ENTE>" & vbNewLine
        xmlPost = xmlPost & vbTab & "<USUARIO>" & usuario & "</USUARIO>" & vbNewLine
        xmlPost = xmlPost & vbTab & "<CLAVE_USUARIO>" & clave & "</CLAVE_USUARIO>" & vbNewLine
        xmlPost = xmlPost & vbTab & "<NIT>" & nit & "</NIT>" & vbNewLine
        xmlPost = xmlPost & vbTab & "<FECHA_PAGO>" & fechaTransaccion & "</FECHA_PAGO>" & vbNewLine
        xmlPost = xmlPost & vbTab & "<CODIGO_FORMULARIO>401</CODIGO_FORMULARIO>" & vbNewLine
        xmlPost = xmlPost & vbTab & "<NUMERO_VERSION>5</NUMERO_VERSION>" & vbNewLine
        xmlPost = xmlPost & vbTab & "<CASILLAS>" & vbNewLine

        xmlPost = xmlPost & vbTab & "<CASILLA ID= """ & "8" & """>" & AnoAlza & "</CASILLA>" & vbNewLine
        xmlPost = xmlPost & vbTab & "<CASILLA ID= """ & "9" & """>" & Identificador & "</CASILLA>" & vbNewLine
        xmlPost = xmlPost & vbTab & "<CASILLA ID= """ & "10" & """>" & DigitoVerificador & "</CASILLA>" & vbNewLine

        xmlPost = xmlPost & vbTab & "</CASILLAS>" & vbNewLine
        xmlPost = xmlPost & vbTab & "<FECHA_TRANSACCION>" & fechaTransaccion & "</FECHA_TRANSACCION>" & vbNewLine
        xmlPost = xmlPost & vbTab & "<HORA_TRANSACCION>" & horaTransaccion & "</HORA_TRANSACCION>" & vbNewLine
        xmlPost = xmlPost & "</REQNUEVASPLACAS>"
        ' The request carries the password. It is masked by replacing the exact element text,
        ' so this string must match the CLAVE_USUARIO element built above character for
        ' character, or the clear value is stored and logged.
        Dim xmlPostEnmascarado As String = Replace(xmlPost, "<CLAVE_USUARIO>" & clave & "</CLAVE_USUARIO>", "<CLAVE_USUARIO>****</CLAVE_USUARIO>")

        Try


            Dim xmlOutput As New XmlDocument
            Dim objWSNuevasPlacas As New wsCalcomanias.ConsultaCalcomanias
            Try
                xmlOut = objWSNuevasPlacas.NewSendToSAT4015(xmlPost)
                ' An answer starting with ACK after trimming is an acknowledgement code, not XML.
                ' Exact "ACK001" and "ACK002" get specific messages, and anything else, including
                ' a code with spaces around it, gets the generic one. The inner catch appends that
                ' message to the load error it returns.
                If xmlOut.Trim.StartsWith("ACK") Then
                    Select Case xmlOut
                        Case "ACK001"
                            Throw New Exception("***SIN ACCESO")
                        Case "ACK002"
                            Throw New Exception("***NO EXISTE APLICACIÓN")
                        Case Else
                            Throw New Exception("***ERROR DE APLICACIÓN")
                    End Select
                End If
                xmlOutput.LoadXml(xmlOut.Replace("ACK001", "").Replace("ACK002", "").Replace("&", "Ñ"))
            Catch ex1 As Exception
                jTellerCommon.addJTellerNodes(xmlIn, "1", "Error al cargar XML desde SAT" & ex1.Message, "N", "0")
                Return xmlIn.OuterXml
            End Try
            If xmlOutput.ChildNodes(1)("COD_RESPUESTA").InnerText = "0" Then

                Dim Ticket As String
                Ticket = ""
                Dim cajero As String = node.Attributes("cajero").InnerXml

                ' The NIT from casilla 2 of the response replaces the one that was sent, so the
                ' ticket and the record show the service's value. A missing casilla makes InnerXml
                ' throw into the outer catch.
                nit = xmlOutput.SelectSingleNode("//RESNUEVASPLACAS/CASILLAS/CASILLA[@ID=2]").InnerXml()
                nombre = xmlOutput.SelectSingleNode("//RESNUEVASPLACAS/CASILLAS/CASILLA[@ID=11]").InnerXml()
                numeroPlaca = xmlOutput.SelectSingleNode("//RESNUEVASPLACAS/CASILLAS/CASILLA[@ID=3]").InnerXml()
                impuesto = xmlOutput.SelectSingleNode("//RESNUEVASPLACAS/CASILLAS/CASILLA[@ID=6]").InnerXml()
                mora = xmlOutput.SelectSingleNode("//RESNUEVASPLACAS/CASILLAS/CASILLA[@ID=4]").InnerXml()
                interes = xmlOutput.SelectSingleNode("//RESNUEVASPLACAS/CASILLAS/CASILLA[@ID=5]").InnerXml()
                total = xmlOutput.SelectSingleNode("//RESNUEVASPLACAS/CASILLAS/CASILLA[@ID=7]").InnerXml()

                'Llenar los campos de datos generales
                node("NOMBRE").InnerText = nombre
                ' The request node must have these exact child names; a missing one throws into
                ' the outer catch after the casillas are read.
                node("NUMERO-DE-PLACA--ALFA-").InnerText = numeroPlaca

                node("IMPUESTO").InnerText = impuesto
                node("MORA").InnerText = mora
                node("QN10-INTERESES").InnerText = interes
                node("TOTAL-IMPUESTO").InnerText = total
                node("TIPO-FORMULARIO").InnerText = "4015"
                Ticket = Ticket & "Datos de la transacción" & vbCrLf
                Ticket = Ticket & vbTab & "NIT: " & nit & vbCrLf
                Ticket = Ticket & vbTab & "Nombre: " & nombre & vbCrLf
                Ticket = Ticket & vbTab & "Placa: " & numeroPlaca & vbCrLf
                ' Amounts are converted with CDbl, formatted with grouping and two decimals, and
                ' right-aligned to 15 characters. For example, 1234.5 becomes "1,234.50" preceded
                ' by seven spaces under a culture that uses those separators.
                Ticket = Ticket & vbTab & "Impuesto: " & String.Format("{0:n2}", CDbl(impuesto)).PadLeft(15) & vbCrLf
                Ticket = Ticket & vbTab & "Mora    : " & String.Format("{0:n2}", CDbl(mora)).PadLeft(15) & vbCrLf
                Ticket = Ticket & vbTab & "Interes : " & String.Format("{0:n2}", CDbl(interes)).PadLeft(15) & vbCrLf
                Ticket = Ticket & vbTab & "Total   :" & String.Format("{0:n2}", CDbl(total)).PadLeft(15)

                jTellerCommon.addJTellerNodes(xmlIn, xmlOutput.ChildNodes(1)("COD_RESPUESTA").InnerText, xmlOutput.ChildNodes(1)("MENSAJE_RESPUESTA").InnerText, "S", Ticket)
                ' Arguments are positional here: fine 0, empty period, plate type "1", both period
                ' dates "1900-01-01", the request as XMLCasilla (its password masked, as in the log)
                ' and the raw response as xmlRespuesta. Both XML values are cut to 255 characters on
                ' insert.
                insertSybaseRecord(numeroPlaca, nit, impuesto, interes, mora, 0, total, "", "1", nombre, fechaHoraTransaccion, cajero, AnoAlza, Identificador, DigitoVerificador, "1900-01-01", "1900-01-01", "4015", xmlPostEnmascarado, xmlOut)
            Else
                ' On a non-zero code, the code and message come from the sixth and seventh
                ' children by position.
                jTellerCommon.addJTellerNodes(xmlIn, xmlOutput.ChildNodes(1).ChildNodes(5).InnerText, xmlOutput.ChildNodes(1).ChildNodes(6).InnerXml, "N", "0")
            End If

        Catch ex2 As Exception
            ' The masked request is logged here, so the password text does not reach the log.
            common.writeToBULog("Error 4015: " & ex2.Message & vbNewLine & ex2.StackTrace)
            common.writeToBULog("XMLin: " & xmlPostEnmascarado)
            common.writeToBULog("XMLout: " & xmlOut)
            common.writeToBULog("XMLout: " & jTellerXml)
            jTellerCommon.addJTellerNodes(xmlIn, "1", "<![CDATA[" & ex2.Message & " * numero: [" & Err.Number & "]  *  " & xmlOut & "]]>", "N", "0")
        End Try
        ' Reached after success, after a service error code and after the outer catch.
        Return xmlIn.OuterXml

    End Function
#End Region

    ''' <summary>
    ''' Posts the XML text as a form-encoded body to the urlBancaSAT address and returns the
    ''' response body. Both directions use Windows code page 1252. The request may wait up to 300000
    ''' ms, that is five minutes.
    ''' </summary>
    Private Function sendToSat(ByVal xmlPost As String) As String
        Dim encode As System.Text.Encoding
        Dim byteData() As Byte
        Dim postDataParams As String
        Dim stream As Stream
        Dim responseReader As StreamReader
        Dim resp, url As String
        Dim request As HttpWebRequest

        ' Each "!" in the configured URL becomes "&", e.g. "a=1!b=2" becomes "a=1&b=2".
        url = Replace(ConfigurationSettings.AppSettings.Item("urlBancaSAT"), "!", "&")
        request = WebRequest.Create(url)
        request.Timeout = 300000
        postDataParams = xmlPost
        postDataParams = CStr(CType(xmlPost, Char()))

        request.ContentType = "application/x-www-form-urlencoded"
        ' This character count is replaced below by the byte count, which is the length that must
        ' match the body actually written.
        request.ContentLength = Len(postDataParams)
        request.Method = "POST"
        encode = System.Text.Encoding.GetEncoding(1252)
        byteData = encode.GetBytes(postDataParams)
        request.ContentLength = byteData.Length

        stream = request.GetRequestStream()
        stream.Write(byteData, 0, byteData.Length)
        ' Closing the request stream completes the body before GetResponse sends it and waits for
        ' the answer.
        stream.Close()

        Dim response As HttpWebResponse = request.GetResponse()

        encode = System.Text.Encoding.GetEncoding(1252)
        Try
            responseReader = New StreamReader(response.GetResponseStream(), encode)
            resp = responseReader.ReadToEnd()
        Finally
            ' The response and the reader are closed even when reading fails.
            response.Close()
            If Not responseReader Is Nothing Then responseReader.Close()
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Money and TinyInt values are typed only when IsNumeric accepts the text. TinyInt uses CByte,
    ''' so values above 255 throw an OverflowException; Money uses CDec. Char and VarChar are bound
    ''' as given. Everything else, a non-numeric amount or a DateTime field, becomes VarChar with
    ''' the text, e.g. Money "abc" is sent as VarChar "abc".
    ''' </summary>
    Private Sub addParam(ByVal cmd As AseCommand, ByVal name As String, ByVal value As String, ByVal typ As AseDbType)
        Dim par As AseParameter
        If (typ = AseDbType.Money Or typ = AseDbType.TinyInt) AndAlso IsNumeric(value) Then
            par = New AseParameter(name, typ)
            If typ = AseDbType.TinyInt Then
                par.Value = CByte(value)
            Else
                par.Value = CDec(value)
            End If
        ElseIf typ = AseDbType.Char Or typ = AseDbType.VarChar Then
            par = New AseParameter(name, typ)
            par.Value = value
        Else
            par = New AseParameter(name, AseDbType.VarChar)
            par.Value = value
        End If
        cmd.Parameters.Add(par)
    End Sub

    Public Sub addPar(ByVal name As String, ByVal value As String, ByVal typ As AseDbType)
        ' In Visual Basic, Nothing compares equal to "", so the first call after a reset adds no
        ' leading comma.
        If spPars <> "" Then
            spPars = spPars + ","
        End If
        If typ = AseDbType.Money Or typ = AseDbType.TinyInt Then
            If IsNumeric(value) Then
                spPars = spPars & name & "=" & value
            Else
                spPars = spPars & name & "=" & "'" & Replace(value, "'", "''") & "'"
            End If
        Else
            spPars = spPars & name & "=" & "'" & Replace(value, "'", "''") & "'"
        End If

    End Sub
End Class
