' Forwards a teller transaction, received as an XML string, to the DrameVan CorpoService web
' service and returns the teller XML with result nodes added by jTellerCommon.addJTellerNodes.
' tranDrameVan rewrites the branch, transaction code and cashier, and for some codes also TOTAL
' and VALIDACION, then sends the document. It then reloads the caller's original XML and records
' the service's sequence and message on it. For successful query-type codes whose request carried
' SECUENCIA 0, insertarPosteos replaces the account's rows in ah_posteos_dramevan inside one
' Sybase transaction, using literalNumerico for inlined numbers and agregarParametro for text.
' tranDrameVan catches every exception, logs it through common.writeToBULog and reports it as
' error nodes.
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.SessionState
Imports System.Xml
Imports Sybase.Data.AseClient

Public Class wsDrameVan

    ''' <summary>
    ''' Every path returns teller XML rather than throwing. Error paths call addJTellerNodes with
    ''' "1", a message and "N". Success paths and the early local answer call it with "0", "" and
    ''' "S".
    ''' </summary>
    Public Shared Function tranDrameVan(ByVal jTellerXml As String) As String

        ' Stays Nothing when the incoming code matches no Case below.
        Dim codDrameVan As String
        Dim esConsulta As Boolean
        ' validarCtaBanco is true when the account starts with "9" and picks the alternate service
        ' code. formatearTotal reformats TOTAL. esDesembolso means the request must already carry
        ' VALIDACION "S" to be sent.
        Dim validarCtaBanco, formatearTotal, esDesembolso As Boolean
        Dim client As DrameVan.CorpoService = New DrameVan.CorpoService
        Dim jTeller As XmlDocument
        Dim cbxml As DrameVan.transactionResponse
        Dim jRetorno As XmlDocument
        Dim codDrameVanAux, codTeller As String

        Dim transaction As DrameVan.transaction = New DrameVan.transaction
        cbxml = New DrameVan.transactionResponse
        jTeller = New XmlDocument
        jRetorno = New XmlDocument
        validarCtaBanco = False
        esDesembolso = False
        formatearTotal = False
        Try

            jTeller.LoadXml(jTellerXml)
            Dim branchInternalId As String
            ' The document's second child node is treated as the message element throughout. A
            ' document whose only top-level node is the element leaves Item(1) Nothing, and the
            ' call ends in the general error handler.
            branchInternalId = jTeller.ChildNodes.Item(1).Attributes.GetNamedItem("agencia").InnerText.Trim
            ' Branch remapping, for example 190 becomes "41" and any unlisted branch such as 100
            ' becomes "16". The new value replaces the agencia attribute before the request is
            ' sent.
            If branchInternalId = "185" Then
                codDrameVanAux = "40"
            ElseIf branchInternalId = "187" OrElse branchInternalId = "190" OrElse branchInternalId = "195" Then
                codDrameVanAux = "41"
            ElseIf branchInternalId = "194" Then
                codDrameVanAux = "42"
            Else
                codDrameVanAux = "16"
            End If
            jTeller.ChildNodes.Item(1).Attributes.GetNamedItem("agencia").InnerXml = codDrameVanAux
            codTeller = jTeller.ChildNodes.Item(1).Attributes.GetNamedItem("code").InnerXml
            ' Translates the teller code into the service code and sets the flags. For example,
            ' 3020 with account "9001234" gives 3730 and with "1001234" gives 3700. An empty
            ' account makes Substring(0, 1) throw, which the general handler reports.
            Select Case codTeller
                Case "3020"
                    esConsulta = True
                    validarCtaBanco = jTeller.ChildNodes.Item(1).Item("QN10-NO.-DE-CUENTA").InnerXml.Substring(0, 1) = "9"
                    If validarCtaBanco Then
                        codDrameVan = "3730"
                    Else
                        codDrameVan = "3700"
                    End If
                Case "3023"
                    esConsulta = True
                    validarCtaBanco = jTeller.ChildNodes.Item(1).Item("QN10-NO.-DE-CUENTA").InnerXml.Substring(0, 1) = "9"
                    If validarCtaBanco Then
                        codDrameVan = "3791"
                    Else
                        codDrameVan = "3790"
                    End If
                Case "3028"
                    validarCtaBanco = jTeller.ChildNodes.Item(1).Item("QN10-NO.-DE-CUENTA").InnerXml.Substring(0, 1) = "9"
                    If validarCtaBanco Then
                        codDrameVan = "3740"
                    Else
                        codDrameVan = "3710"
                    End If
                Case "3024"
                    esConsulta = True
                    validarCtaBanco = jTeller.ChildNodes.Item(1).Item("QN10-NO.-DE-CUENTA").InnerXml.Substring(0, 1) = "9"
                    If validarCtaBanco Then
                        codDrameVan = "3750"
                    Else
                        codDrameVan = "3720"
                    End If
                    esDesembolso = True
                Case "3001"
                    codDrameVan = "3610"
                    esDesembolso = True
                Case "3002"
                    codDrameVan = "3620"
                    formatearTotal = True
                Case "3062"
                    codDrameVan = "3801"
                    esDesembolso = True
                Case "3003"
                    codDrameVan = "3810"
                    esDesembolso = True
                Case "3021"
                    esConsulta = True
                    codDrameVan = "3730"
                Case "3029"
                    esConsulta = True
                    codDrameVan = "3740"
                Case "3025"
                    esConsulta = True
                    codDrameVan = "3750"
                Case "3026"
                    esDesembolso = True
                    validarCtaBanco = jTeller.ChildNodes.Item(1).Item("QN10-NO.-DE-CUENTA").InnerXml.Substring(0, 1) = "9"
                    If validarCtaBanco Then
                        codDrameVan = "1805"
                    Else
                        codDrameVan = "1800"
                    End If
                Case "3027"
                    esConsulta = True
                    codDrameVan = "3791"
                Case "3004"
                    codDrameVan = "3850"
                    esDesembolso = True
                Case "3022"
                    validarCtaBanco = jTeller.ChildNodes.Item(1).Item("QN10-NO.-DE-CUENTA").InnerXml.Substring(0, 1) = "9"
                    esDesembolso = True
                    codDrameVan = "3860"
                Case "3928"
                    codDrameVan = "3795"
                Case "3102"
                    codDrameVan = "3820"
                Case "3103"
                    codDrameVan = "3830"
                Case "3104"
                    codDrameVan = "3840"
                Case "8001"
                    ' Only the first three characters decide here, so an account shorter than
                    ' three characters throws.
                    If jTeller.ChildNodes.Item(1).Item("QN10-NO.-DE-CUENTA").InnerXml.Substring(0, 3) = "480" Then
                        codDrameVan = "3696"
                        esDesembolso = True
                    Else
                        codDrameVan = "3680"
                        esDesembolso = True
                    End If
                Case "8002"
                    codDrameVan = "3690"
                    formatearTotal = True
                Case "8004"
                    codDrameVan = "3780"
                    esDesembolso = True
                Case "8020"
                    codDrameVan = "3650"
                    esConsulta = True
                Case "8022"
                    codDrameVan = "3785"
                    esDesembolso = True
                Case "8028"
                    codDrameVan = "3660"
                Case "8024"
                    codDrameVan = "3670"
                    esDesembolso = True
                    esConsulta = True
                Case "8026"
                    codDrameVan = "1810"
                    esDesembolso = True
                Case "8062"
                    codDrameVan = "3760"
                    esDesembolso = True
                Case "8102"
                    codDrameVan = "3770"
                Case "8023"
                    codDrameVan = "3792"
                    esConsulta = True
                Case "8005"
                    ' No flags are set, so 8005 is sent without the VALIDACION precondition and
                    ' without a posting insert.
                    codDrameVan = "3694" 'Menos el valor.
            End Select

            ' A disbursement-type code arriving without VALIDACION "S" is answered locally with
            ' the same node arguments as a success and is never sent. Only agencia has been
            ' rewritten at this point, so the returned XML still carries the original code.
            If esDesembolso And Not jTeller.ChildNodes.Item(1).Item("VALIDACION").InnerXml = "S" Then
                jTellerCommon.addJTellerNodes(jTeller, "0", "", "S", "0")
                Return jTeller.InnerXml
            End If

            ' The code is rewritten only after the early-return check above.
            jTeller.ChildNodes.Item(1).Attributes.GetNamedItem("code").InnerText = codDrameVan
            ' ****** EL CONTROL DE LA CAJA SE HARA DESDE ESTA LOCALIDAD, CAMBIO PROVISIONAL
            jTeller.ChildNodes.Item(1).Attributes.GetNamedItem("cajero").InnerXml = "1"
            If formatearTotal Then
                ' With invariant culture, which groups with commas, {0:n} gives 1234.5 as "1,234.50",
                ' and removing the commas leaves "1234.50".
                jTeller.ChildNodes.Item(1).Item("TOTAL").InnerXml = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:n}", Convert.ToDouble(jTeller.ChildNodes.Item(1).Item("TOTAL").InnerXml, System.Globalization.CultureInfo.InvariantCulture)).Replace(",", "")
            End If
            ' Cambio para actualizar el campo VALIDACION de PCMTRN a S, indicando que el pago
            ' estpa siendo procesado y no se envea a reversar debido a un timeout de Interconnect
            jTeller.ChildNodes.Item(1).Item("VALIDACION").InnerXml = "S"

            ' The rewritten document, with its new branch, code, cashier "1" and VALIDACION "S",
            ' is what the service receives.
            transaction.xml = jTeller.InnerXml
            client.Timeout = 23000
            cbxml = client.transaction(transaction)
            ' A malformed or empty result raises XmlException, which the first Catch handles and
            ' logs together with jRetorno.
            jRetorno.LoadXml(cbxml.result)

            ' The original request is reloaded, so the reply keeps the caller's agencia, code and
            ' cashier rather than the values sent. From here itemBase is the caller's element and
            ' itemSalida is the service's.
            jTeller.LoadXml(jTellerXml)
            Dim itemBase As XmlNode = jTeller.ChildNodes.Item(1)
            Dim itemSalida As XmlNode = jRetorno.ChildNodes.Item(1)
            ' A response SECUENCIA of "0" is treated as a rejected transaction. Its MENSAJE1 is
            ' passed on, or a fixed text when MENSAJE1 is blank.
            If itemSalida.Item("SECUENCIA").InnerXml = "0" Then
                If Not itemSalida.Item("MENSAJE1").InnerXml Is Nothing And Not Trim(itemSalida.Item("MENSAJE1").InnerXml).Length = 0 Then
                    jTellerCommon.addJTellerNodes(jTeller, "1", itemSalida.Item("MENSAJE1").InnerXml, "N", "0")
                Else
                    jTellerCommon.addJTellerNodes(jTeller, "1", "No se encontro mensaje de error devuelto por DrameVan", "N", "0")
                End If

            Else
                ' Si el pago fue exitoso entonces insertar la III
                jTeller.ChildNodes.Item(1).Item("VALIDACION").InnerXml = "S"
                If esConsulta And Trim(itemBase.Item("VALIDACION").InnerXml) = "S" And Trim(itemBase.Item("SECUENCIA").InnerXml) = "0" Then
                    ' insertarPosteos logs and swallows its own failures, so a failed insert does
                    ' not change the reply built below.
                    insertarPosteos(cbxml.result, codTeller)
                End If

                itemBase.Item("SECUENCIA").InnerXml = itemSalida.Item("SECUENCIA").InnerXml

                ' MENSAJE1 is copied only when both documents contain that element.
                If Not itemBase.Item("MENSAJE1") Is Nothing AndAlso Not itemSalida.Item("MENSAJE1") Is Nothing Then
                    itemBase.Item("MENSAJE1").InnerXml = itemSalida.Item("MENSAJE1").InnerXml
                End If

                Dim itemSalida2 As XmlNode = jRetorno.ChildNodes.Item(1)
                ' When the response has a POSTEOS element and a MENSAJE1, that message becomes the
                ' last addJTellerNodes argument; otherwise "0" is passed. itemSalida2 is the same
                ' node as itemSalida.
                If Not itemSalida2.Item("POSTEOS") Is Nothing And Not itemSalida.Item("MENSAJE1") Is Nothing Then
                    jTellerCommon.addJTellerNodes(jTeller, "0", "", "S", itemSalida.Item("MENSAJE1").InnerXml)
                Else
                    jTellerCommon.addJTellerNodes(jTeller, "0", "", "S", "0")
                End If

            End If
            Return jTeller.InnerXml
        Catch ex As XmlException
            common.writeToBULog("Error : " & ex.Message & " " & ex.StackTrace & vbCrLf & jRetorno.InnerXml)
            ' Distinguishes a service that returned no text from one that returned unparsable
            ' text, so the logged message tells the two apart.
            If cbxml Is Nothing OrElse cbxml.result Is Nothing OrElse cbxml.result.Trim.Length = 0 Then
                jTellerCommon.addJTellerNodes(jTeller, "1", "DRAMEVAN NO RETORNO MENSAJE. RETORNO: " & jRetorno.InnerXml & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, "N", "0")
            Else
                jTellerCommon.addJTellerNodes(jTeller, "1", "ERROR EN MENSAJE DE RETORNO DE DRAMEVAN: " & jRetorno.InnerXml & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, "N", "0")
            End If
            Return jTeller.InnerXml
        Catch ex As Exception
            common.writeToBULog("Error : " & ex.Message & " " & ex.StackTrace & vbCrLf)
            jTellerCommon.addJTellerNodes(jTeller, "1", "ERROR: " & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, "N", "0")
            Return jTeller.InnerXml
        Finally
            ' The service client is disposed on every path, including the early return.
            transaction = Nothing
            cbxml = Nothing
            If Not client Is Nothing Then
                client.Dispose()
            End If
            client = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs only from tranDrameVan's success branch for query codes, all of which start with "3" or
    ''' "8". It parses the service response, deletes the account's existing rows and inserts one row
    ''' per posting plus a closing 'S' row. All of this runs as one batch in one transaction, so the
    ''' account's rows are replaced together or not at all.
    ''' </summary>
    Private Shared Function insertarPosteos(ByVal xmlPosteos As String, ByVal strTranJTeller As String) As Boolean
        Dim command As AseCommand
        Dim connDrameVan As AseConnection
        Dim txDrameVan As Boolean = False
        Dim transDrameVan As AseTransaction = Nothing
        Dim xmlPosteos2 As XmlDocument = New XmlDocument

        Try
            xmlPosteos2.LoadXml(xmlPosteos)
            ' A missing POSTEOS element throws here, and the exception is logged with nothing
            ' written.
            Dim listaPosteos As XmlNodeList = xmlPosteos2.ChildNodes.Item(1).Item("POSTEOS").ChildNodes
            Dim itemSalida As XmlNode = xmlPosteos2.ChildNodes.Item(1)
            Dim i As Integer
            Dim signo As String = ""
            Dim sentInsert As String = ""
            ' The account comes from the response, not from the caller's request.
            Dim cta_banco As String = itemSalida.Item("QN10-NO.-DE-CUENTA").InnerXml
            ' signo is inlined as pc_moneda. "3" codes store 0 and "8" codes store 1.
            Select Case strTranJTeller.Substring(0, 1)
                Case "3"
                    signo = "0"
                Case "8"
                    signo = "1"
            End Select
            connDrameVan = New AseConnection(ConfigurationSettings.AppSettings("sybaseDrameVan"))
            command = New AseCommand("", connDrameVan)
            ' The branch is inlined as a number through literalNumerico, so a non-numeric agencia
            ' throws before any SQL runs.
            Dim oficina As String = literalNumerico(CType(xmlPosteos2.ChildNodes.Item(1).Attributes.GetNamedItem("agencia").InnerXml, String))
            ' The account is zero-padded to 10 characters, for example "12345" becomes
            ' "0000012345". The cashier is padded to 4, so "1" becomes "0001".
            agregarParametro(command, "@cta", cta_banco.PadLeft(10, "0"c))
            agregarParametro(command, "@usuario", CType(xmlPosteos2.ChildNodes.Item(1).Attributes.GetNamedItem("cajero").InnerXml.PadLeft(4, "0"c), String))
            sentInsert = "delete from cob_ahorros..ah_posteos_dramevan where pc_cta_banco = @cta" & vbCrLf

            ' For 3023 and 8023 every posting becomes an 'I' row, and the summary row repeats the
            ' last one. With three postings this gives correlativos 0, 1 and 2 as 'I' and 3 as
            ' 'S'.
            If strTranJTeller = "3023" Or strTranJTeller = "8023" Then
                ' Each row gets its own parameter names, such as @mnem0 and @mnem1, because the
                ' whole batch shares one command and names must not repeat.
                For i = 0 To listaPosteos.Count - 1
                    sentInsert = sentInsert & "insert into ah_posteos_dramevan(pc_cta_banco, " & _
                "pc_moneda, pc_mnemonico, pc_monto, pc_saldo, pc_fecha, pc_oficina, pc_usuario, " & _
                "pc_signo, pc_tipo_posteo, pc_banco, pc_correlativo  ) values(@cta, " & _
                signo & ", @mnem" & CType(i, String) & ", " & _
                literalNumerico(CType(listaPosteos.Item(i).Item("MONTO").InnerText, String)) & ", " & _
                literalNumerico(CType(listaPosteos.Item(i).Item("SALDO").InnerText, String)) & ", @fecha" & CType(i, String) & ", " & _
                oficina & ", @usuario, @tipo" & CType(i, String) & ", 'I', 32, " & CType(i, String) & _
                ")" & vbCrLf
                    agregarParametro(command, "@mnem" & CType(i, String), CType(listaPosteos.Item(i).Item("NMEMONICO").InnerText, String))
                    agregarParametro(command, "@fecha" & CType(i, String), CType(listaPosteos.Item(i).Item("FECHA").InnerText, String))
                    agregarParametro(command, "@tipo" & CType(i, String), CType(listaPosteos.Item(i).Item("TIPO").InnerText, String))
                Next i
                ' After the loop i equals Count, so this steps back to the last posting. With an
                ' empty list it becomes -1, Item returns Nothing, and the resulting exception is
                ' logged with nothing written.
                i = i - 1
                ' The summary row stores 0.00 as the amount, the last posting's balance, and
                ' correlativo Count.
                sentInsert = sentInsert & "insert into ah_posteos_dramevan(pc_cta_banco, " & _
                                "pc_moneda, pc_mnemonico, pc_monto, pc_saldo, pc_fecha, pc_oficina, pc_usuario, " & _
                                "pc_signo, pc_tipo_posteo, pc_banco, pc_correlativo  ) values(@cta, " & _
                                signo & ", @mnemS, 0.00, " & _
                                literalNumerico(CType(listaPosteos.Item(i).Item("SALDO").InnerText, String)) & ", @fechaS, " & _
                                oficina & ", @usuario, @tipoS, 'S', 32, " & CType(i + 1, String) & _
                                ")" & vbCrLf
                agregarParametro(command, "@mnemS", CType(listaPosteos.Item(i).Item("NMEMONICO").InnerText, String))
                agregarParametro(command, "@fechaS", CType(listaPosteos.Item(i).Item("FECHA").InnerText, String))
                agregarParametro(command, "@tipoS", CType(listaPosteos.Item(i).Item("TIPO").InnerText, String))
            Else
                ' For other codes the last posting is not inserted as an 'I' row. The loop stops
                ' one short and leaves i on the last index, so with three postings rows 0 and 1
                ' are 'I' and row 2 is the 'S' row built from the third posting.
                For i = 0 To listaPosteos.Count - 2
                    sentInsert = sentInsert & "insert into ah_posteos_dramevan(pc_cta_banco, " & _
                "pc_moneda, pc_mnemonico, pc_monto, pc_saldo, pc_fecha, pc_oficina, pc_usuario, " & _
                "pc_signo, pc_tipo_posteo, pc_banco, pc_correlativo  ) values(@cta, " & _
                signo & ", @mnem" & CType(i, String) & ", " & _
                literalNumerico(CType(listaPosteos.Item(i).Item("MONTO").InnerText, String)) & ", " & _
                literalNumerico(CType(listaPosteos.Item(i).Item("SALDO").InnerText, String)) & ", @fecha" & CType(i, String) & ", " & _
                oficina & ", @usuario, @tipo" & CType(i, String) & ", 'I', 32, " & CType(i, String) & _
                ")" & vbCrLf
                    agregarParametro(command, "@mnem" & CType(i, String), CType(listaPosteos.Item(i).Item("NMEMONICO").InnerText, String))
                    agregarParametro(command, "@fecha" & CType(i, String), CType(listaPosteos.Item(i).Item("FECHA").InnerText, String))
                    agregarParametro(command, "@tipo" & CType(i, String), CType(listaPosteos.Item(i).Item("TIPO").InnerText, String))
                Next i
                ' The correlativo here is i, the last index, so it continues the sequence without
                ' a gap.
                sentInsert = sentInsert & "insert into ah_posteos_dramevan(pc_cta_banco, " & _
                "pc_moneda, pc_mnemonico, pc_monto, pc_saldo, pc_fecha, pc_oficina, pc_usuario, " & _
                "pc_signo, pc_tipo_posteo, pc_banco, pc_correlativo  ) values(@cta, " & _
                signo & ", @mnemS, 0.00, " & _
                literalNumerico(CType(listaPosteos.Item(i).Item("SALDO").InnerText, String)) & ", @fechaS, " & _
                oficina & ", @usuario, @tipoS, 'S', 32, " & CType(i, String) & _
                ")" & vbCrLf
                agregarParametro(command, "@mnemS", CType(listaPosteos.Item(i).Item("NMEMONICO").InnerText, String))
                agregarParametro(command, "@fechaS", CType(listaPosteos.Item(i).Item("FECHA").InnerText, String))
                agregarParametro(command, "@tipoS", CType(listaPosteos.Item(i).Item("TIPO").InnerText, String))
            End If


            listaPosteos = Nothing
            xmlPosteos2 = Nothing
            ' The connection opens only after the whole batch is built, so any parse failure above
            ' leaves the database untouched.
            connDrameVan.Open()
            transDrameVan = connDrameVan.BeginTransaction()
            ' Marks that a transaction is open, so the handler knows whether a rollback is needed.
            txDrameVan = True
            command.Transaction = transDrameVan
            command.CommandText = sentInsert
            command.ExecuteNonQuery()
            transDrameVan.Commit()
            ' Cleared after the commit, so a later failure does not attempt to roll back a
            ' committed transaction.
            txDrameVan = False
        Catch ex As Exception
            common.writeToBULog("Error : " & ex.Message & " " & ex.StackTrace)
            ' A rollback failure is logged separately and not rethrown, so the original error's
            ' log entry still stands.
            If txDrameVan Then
                Try
                    transDrameVan.Rollback()
                Catch exRollback As Exception
                    common.writeToBULog("Error : " & exRollback.Message & " " & exRollback.StackTrace)
                End Try
            End If
        Finally
            ' VB initialises the locals to Nothing, so these checks also cover a failure before
            ' the connection or command was created.
            If Not connDrameVan Is Nothing Then
                connDrameVan.Dispose()
            End If
            connDrameVan = Nothing
            If Not command Is Nothing Then
                command.Dispose()
            End If
            command = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Normalises a numeric string before it is concatenated into SQL. The text is parsed as a
    ''' decimal with invariant culture and printed back with a dot separator, so "-12.50" stays
    ''' "-12.50", while anything non-numeric throws FormatException.
    ''' </summary>
    Private Shared Function literalNumerico(ByVal valor As String) As String
        Return Decimal.Parse(valor, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Adds a named VarChar parameter to the shared command. Callers must give each name only once
    ''' per command, which is why the loops append the row index.
    ''' </summary>
    Private Shared Sub agregarParametro(ByVal command As AseCommand, ByVal nombre As String, ByVal valor As String)
        Dim parametro As AseParameter = New AseParameter(nombre, AseDbType.VarChar)
        parametro.Value = valor
        command.Parameters.Add(parametro)
    End Sub

End Class
