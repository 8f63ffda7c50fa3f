' Serves teller requests for insurance bills. It reads a request XML and uses its VALIDACION,
' SECUENCIA and root "code" values to choose a lookup, a payment or a reversal, then writes the
' results into the same document. AseguradoraPrincipal dispatches either to Oracle procedures
' (consultaAseP, reversoAseP) over the shared connection string, or to three form-post endpoints
' whose URLs sit in shared settings fields. Helpers report through a Boolean or a string array
' starting with "True"/"False", and every failure becomes an exception that one catch block turns
' into an error reply. Endpoint payments are keyed by a bill number from a prior lookup, made in
' the same request or stored in AVISODECOBRO.
Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Math
Imports System.Net
Imports System.Web
Imports System.Text
Imports System.IO
Imports System.IO.Stream
Imports Oracle.DataAccess.Client

Public Class wsAsePrincipal
    ''' <summary>
    ''' Settings are read once, when the class is first used, and shared by all requests. This
    ''' connection string feeds every Oracle procedure call in the class.
    ''' </summary>
    Private Shared strConnOracle As String = System.Configuration.ConfigurationSettings.AppSettings.Get("ConexionASE")
    ''' <summary>
    ''' URL of the payment endpoint, used only by PostToJspProcessor.
    ''' </summary>
    Private Shared strHttpWebRequest As String = System.Configuration.ConfigurationSettings.AppSettings.Get("HttpWebRequestASE")
    ''' <summary>
    ''' URL of the bill lookup endpoint, used only by PostToJspConsAviso.
    ''' </summary>
    Private Shared strHttpWebRequestA As String = System.Configuration.ConfigurationSettings.AppSettings.Get("HttpWebRequestASEAviso")
    ''' <summary>
    ''' URL of the policy name lookup endpoint, used only by PostToJspConsNom.
    ''' </summary>
    Private Shared strHttpWebRequestN As String = System.Configuration.ConfigurationSettings.AppSettings.Get("HttpWebRequestASENombre")
    'Se esta cambiando el metodo de consulta y pago por invocaciones al jsp de daldevio


  Public Shared Function AseguradoraPrincipal(ByRef jTellerXml As String) As String
    ' Entry point. The request document is parsed, updated in place and serialized back as the
    ' reply, so every branch reports by writing nodes into this same document rather than building
    ' a new one.
    Dim xmlDoc As New XmlDocument()
    ' With no resolver, LoadXml does not fetch any external DTD or entity that the request refers
    ' to.
    xmlDoc.XmlResolver = Nothing
    Dim strRetXML As String
    Dim strMonedap, strMontoAsegurado As String
        Dim strClienteASEP, strSecuenciasP As String
        Dim blnExitoP As Boolean
        Dim strMonedaA, strMonedaN As String
        Dim strNombrePoliza, strValorg, strNroControlg, strAvisoCobroA, strMensajeError, strValor, strNumeroReferencia As String
        Dim strAviso, strAvisoCobrog, strPolizag, strRamog, strSubRamog As String
        Dim strMonedaEnviada As String
        Dim strRetornoMensaje As String
        Dim blnExitoA, blnExitoN, blnExitoPD, blnExitoC As Boolean
        Dim strFieldList() As String
        Dim dblEfectivo As Double
        Try
            xmlDoc.LoadXml(jTellerXml)
            ' Index 1 is the second top-level node, so the request is expected to start with
            ' another node (such as an XML declaration) before the element that holds the fields.
            ' With only one top-level node, the attribute lookup below fails and the catch block
            ' answers with an error.
            Dim xmlTree As XmlNode = xmlDoc.ChildNodes.Item(1)
            ' The root "code" attribute sets the currency symbol: 934 and 984 give "Q", while 1934
            ' and 1984 give "$". Any other code leaves strMonedap as Nothing. Codes 984 and 1984
            ' also route the lookup and the cash payment through the HTTP endpoints instead of
            ' Oracle.
            Select Case xmlDoc.ChildNodes(1).Attributes("code").InnerText
                Case "934", "984"
                    strMonedap = "Q"
                Case "1934", "1984"
                    strMonedap = "$"
            End Select


            'inicia validacion
            If xmlTree.Item("VALIDACION").InnerXml.Trim.Length = 0 Then
                ' Codes other than 984 and 1984 (for example 934) look up the bill in Oracle by
                ' NO.-CONTROL. The else part looks it up through the bill endpoint by RAMO and
                ' POLIZA.
                If xmlDoc.ChildNodes(1).Attributes("code").InnerText <> "1984" And xmlDoc.ChildNodes(1).Attributes("code").InnerText <> "984" Then
                    strFieldList = New String(6) {}
                    strFieldList = consultaAseP(xmlTree.Item("NO.-CONTROL").InnerXml, strMonedap)
                    ' consultaAseP returns "True"/"False" text in slot 0 and, on failure, the
                    ' reason in slot 1. Parsing slot 0 back to Boolean decides the outcome, and
                    ' the thrown message becomes the teller's error reply.
                    If Convert.ToBoolean(strFieldList(0)) = False Then
                        Throw New Exception(strFieldList(1))
                    End If
                    ' Slots 1 to 5 hold, in order: the name (cut to 20 characters), the
                    ' installment, the due date (first 10 characters), the document number and the
                    ' amount with a dot decimal separator.
                    xmlTree.Item("NOMBRE").InnerText = strFieldList(1)
                    xmlTree.Item("CUOTA").InnerXml = strFieldList(2)
                    xmlTree.Item("FECHA-VENCIMIENTO").InnerXml = strFieldList(3)
                    xmlTree.Item("NO.-FACTURA").InnerXml = strFieldList(4)
                    xmlTree.Item("VALOR").InnerXml = strFieldList(5)
                    ' The display text puts name, installment and amount on separate lines, e.g.
                    ' "Nombre: X", CRLF, "Cuota: 3", CRLF, "Valor: 150.25".
                    Call jTellerCommon.addJTellerNodes(xmlDoc, 0, "", "S", "Nombre: " & strFieldList(1) & vbCrLf & "Cuota: " & strFieldList(2) & vbCrLf & "Valor: " & strFieldList(5))
                Else
                    strSubRamog = "0"
                    strRamog = "0"
                    strClienteASEP = "0"
                    strValorg = "Q"
                    ' RAMO must be "ramo-subramo", with the hyphen after at least one character.
                    ' "12-ab" gives ramo "12" and subramo "AB", while "12ab" or "-ab" (hyphen at
                    ' index 0) is rejected. Only the first two pieces are used, so "12-ab-c" also
                    ' yields "12" and "AB".
                    strPolizag = xmlTree.Item("RAMO").InnerXml
                    If strPolizag.IndexOf("-") > 0 Then
                        strRamog = strPolizag.Split("-")(0)
                        strSubRamog = strPolizag.Split("-")(1).ToUpper
                    Else
                        common.writeToBULog("Error ASEP Jsp [" & strPolizag & "]: DEBE SEPARAR POLIZA CON GUION")
                        Throw New Exception("DEBE SEPARAR POLIZA CON GUION")
                    End If
                    strClienteASEP = xmlTree.Item("POLIZA").InnerXml
                    strValorg = xmlTree.Item("Moneda").InnerXml

                    ' Looks up the current bill for ramo, subramo and POLIZA. On success, the bill
                    ' number, its currency code and its amount come back through the ByRef
                    ' arguments.
                    blnExitoC = PostToJspConsAviso(strRamog, strSubRamog, strClienteASEP, strAvisoCobrog, strMonedaA, strMontoAsegurado, strRetornoMensaje)

                    'Enviando consulta Jsp
                    If Not blnExitoC = True Then
                        ' retorno and texto_error are set in the document before throwing, so they
                        ' stay in the reply next to the error nodes the catch block adds.
                        xmlTree.Item("retorno").InnerXml = "-1"
                        xmlTree.Item("texto_error").InnerXml = strRetornoMensaje
                        common.writeToBULog("Error ASEP Jsp [" & strRamog & " - " & strSubRamog & " - " & strClienteASEP & "]: " & strRetornoMensaje)
                        Throw New Exception(strRetornoMensaje)
                    End If
                    ' The policy currency reported by the endpoint must match the request's
                    ' currency: with strMonedap "$" the endpoint must answer "US", and with "Q" it
                    ' must answer "Q". Example: code 1984 with a policy in "Q" is rejected with a
                    ' message naming "Q".
                    If strMonedaA <> IIf(strMonedap = "$", "US", strMonedap) Then
                        xmlTree.Item("retorno").InnerXml = "-1"
                        xmlTree.Item("texto_error").InnerXml = "Moneda para consulta incorrecta. Esta poliza es de moneda " + strMonedaA + "."
                        strRetornoMensaje = xmlTree.Item("texto_error").InnerXml
                        common.writeToBULog("Error ASEP Jsp [" & strRamog & " - " & strSubRamog & " - " & strClienteASEP & "]: " & strRetornoMensaje)
                        Throw New Exception(strRetornoMensaje)
                    End If
                    ' The bill number and amount are stored in the document, so a later payment
                    ' request (VALIDACION "S" with code 984 or 1984) can send them back in
                    ' AVISODECOBRO and VALOR.
                    xmlTree.Item("AVISODECOBRO").InnerXml = strAvisoCobrog
                    xmlTree.Item("VALOR").InnerXml = strMontoAsegurado

                    common.writeToBULog("Consulta correcta ASEP Jsp [" & strRamog & " - " & strSubRamog & " - " & strClienteASEP & "]: " & strAvisoCobrog)
                    Call jTellerCommon.addJTellerNodes(xmlDoc, 0, " ", "S", "0")
                End If
            ElseIf xmlTree.Item("VALIDACION").InnerXml.Trim = "C" Then
                'Proceso de consltas anteriores de Codigo Pcliem y Codigo Pcliee, (NOMBRE Y AVISO DE COBRO)
                strSubRamog = "0"
                ' The "C" branch performs a single lookup chosen by Tipo: "N" returns the policy
                ' holder's name and currency, and "A" returns the current bill. Any other Tipo
                ' changes nothing and adds no result nodes.
                strRamog = "0"
                strClienteASEP = "0"
                strValorg = "Q"
                ' Same "ramo-subramo" split rule as in the lookup branch above; a value without a
                ' hyphen after its first character is rejected.
                strPolizag = xmlTree.Item("RAMO").InnerXml
                If strPolizag.IndexOf("-") > 0 Then
                    strRamog = strPolizag.Split("-")(0)
                    strSubRamog = strPolizag.Split("-")(1).ToUpper
                Else
                    common.writeToBULog("Error ASEP Jsp [" & strPolizag & "]: DEBE SEPARAR POLIZA CON GUION")
                    Throw New Exception("DEBE SEPARAR POLIZA CON GUION")
                End If
                strClienteASEP = xmlTree.Item("POLIZA").InnerXml

                strValorg = xmlTree.Item("Moneda").InnerXml
                If xmlTree.Item("Tipo").InnerXml = "N" Then
                    ' Both the ramo and the subramo are uppercased here, and the request's Moneda
                    ' is passed on as the currency filter.
                    blnExitoN = PostToJspConsNom(strRamog.ToUpper, strSubRamog, strClienteASEP, strValorg, strNombrePoliza, strMonedaN, strRetornoMensaje)
                    'Enviando consulta Jsp
                    If Not blnExitoN = True Then
                        common.writeToBULog("Error ASEP Jsp [" & strPolizag & "]: " & strRetornoMensaje)
                        Throw New Exception(strRetornoMensaje)
                    End If
                    ' The currency reported by the endpoint replaces the request's Moneda value in
                    ' the reply.
                    xmlTree.Item("NOMBRE").InnerXml = strNombrePoliza
                    xmlTree.Item("Moneda").InnerXml = strMonedaN
                    common.writeToBULog("Consulta correcta ASEP Jsp [" & strPolizag & "]: " & strNombrePoliza)
                    Call jTellerCommon.addJTellerNodes(xmlDoc, 0, " ", "S", "0")
                ElseIf xmlTree.Item("Tipo").InnerXml = "A" Then
                    blnExitoA = PostToJspConsAviso(strRamog, strSubRamog, strClienteASEP, strAvisoCobroA, strMonedaA, strValor, strRetornoMensaje)
                    'Enviando consulta Jsp
                    If Not blnExitoA = True Then
                        ' On failure the error result is added here, and the catch block adds its
                        ' own error result again after the throw.
                        Call jTellerCommon.addJTellerNodes(xmlDoc, 1, strRetornoMensaje, "N", "0")
                        common.writeToBULog("Error ASEP Jsp [" & strRamog & " - " & strSubRamog & " - " & strClienteASEP & "]: " & strRetornoMensaje)
                        Throw New Exception(strRetornoMensaje)
                    End If
                    xmlTree.Item("AVISODECOBRO").InnerXml = strAvisoCobroA
                    ' Unlike the lookup branch with an empty VALIDACION, no currency comparison is
                    ' made here; the currency returned in strMonedaA is not checked.
                    xmlTree.Item("VALOR").InnerXml = strValor
                    common.writeToBULog("Consulta correcta ASEP Jsp [" & strRamog & " - " & strSubRamog & " - " & strClienteASEP & "]: " & strAvisoCobroA)
                    Call jTellerCommon.addJTellerNodes(xmlDoc, 0, " ", "S", "0")
                End If
            ElseIf xmlTree.Item("VALIDACION").InnerXml.Trim = "S" And xmlTree.Item("SECUENCIA").InnerXml.Trim = "0" Then
                ' "S" with SECUENCIA "0" is a new payment. A non-zero SECUENCIA under "S" is a
                ' reversal handled by the last branch, so this check must stay ahead of it.
                If xmlDoc.ChildNodes(1).Attributes("code").InnerText <> "1984" And xmlDoc.ChildNodes(1).Attributes("code").InnerText <> "984" Then
                    'Efectivo y cheque bancos en quetzales
                    If Not Convert.ToDouble(xmlTree.Item("CHEQUES-O-BANCOS").InnerXml.Trim) = 0 And (xmlTree.Item("NUMERO-DE-CHEQUE").InnerXml = "0" Or xmlTree.Item("CODIGO-DE-BANCO").InnerXml.Trim = "999") Then
                        Call jTellerCommon.addJTellerNodes(xmlDoc, 1, "Por favor ingrese el numero de cheque y codigo de banco.", "N", "0")
                        strRetXML = xmlDoc.OuterXml
                        ' Exit Try skips the rest of the block, including the serialization after
                        ' the branches, which is why the reply is serialized just above.
                        Exit Try
                    End If

                    strFieldList = New String(1) {}
                    ' Cash and the customer's own-bank cheque are sent together as the cash
                    ' amount. EFECTIVO "100" plus CHEQUE-PROPIO "50" sends 150 as MontoEfectivo,
                    ' while CHEQUES-O-BANCOS goes separately as ValorCheque.
                    dblEfectivo = Convert.ToDouble(xmlTree.Item("EFECTIVO").InnerXml) + Convert.ToDouble(xmlTree.Item("CHEQUE-PROPIO").InnerXml)
                    ' NO.-CONTROL is sent as the bill number, and the root's agencia and cajero
                    ' attributes are sent as till and teller. On success, strSecuenciasP receives
                    ' the reference that a later reversal sends back in SECUENCIA.
                    blnExitoP = PostToJspProcessor(xmlTree.Item("NO.-CONTROL").InnerXml, strMonedap, dblEfectivo, xmlTree.Item("CHEQUES-O-BANCOS").InnerXml, xmlTree.Item("NUMERO-DE-CHEQUE").InnerXml, xmlTree.Item("CODIGO-DE-BANCO").InnerXml, xmlDoc.ChildNodes(1).Attributes("agencia").InnerXml, xmlDoc.ChildNodes(1).Attributes("cajero").InnerXml, xmlTree.Item("VALOR").InnerXml, xmlTree.Item("NOMBRE").InnerXml, strSecuenciasP, strMensajeError)
                    If blnExitoP = False Then
                        common.writeToBULog("Error ASEP Jsp [" & xmlTree.Item("NO.-CONTROL").InnerXml & "]: " & strMensajeError)
                        Throw New Exception(strMensajeError)
                    End If
                    ' The reference stored in SECUENCIA is the value the reversal branch later
                    ' passes to reversoAseP.
                    xmlTree.Item("SECUENCIA").InnerXml = strSecuenciasP
                    common.writeToBULog("Pago correcto ASEP Jsp [" & xmlTree.Item("NO.-CONTROL").InnerXml & "]: " & strSecuenciasP)
                    Call jTellerCommon.addJTellerNodes(xmlDoc, 0, " ", "S", "0")
                Else
                    ' Codes 984 and 1984 pay a bill found by an earlier lookup, sending the
                    ' AVISODECOBRO and VALOR values that the lookup wrote into the reply.
                    strRamog = "0"
                    strSubRamog = "0"
                    strNroControlg = "0"
                    strAviso = "0"
                    strMontoAsegurado = "0"
                    strPolizag = xmlTree.Item("RAMO").InnerXml
                    ' A RAMO without a hyphen after its first character ends the request with an
                    ' error before any payment is sent.
                    If strPolizag.IndexOf("-") > 0 Then
                        strSubRamog = strPolizag.Split("-")(0)
                        strRamog = strPolizag.Split("-")(1).ToUpper
                    Else
                        common.writeToBULog("Error ASEP Jsp [" & strPolizag & "]: DEBE SEPARAR POLIZA CON GUION")
                        Throw New Exception("DEBE SEPARAR POLIZA CON GUION")
                    End If
                    strNroControlg = xmlTree.Item("POLIZA").InnerXml
                    ' The request's trimmed Moneda text is sent as is to the endpoint, not the
                    ' strMonedap symbol.
                    strMonedaEnviada = xmlTree.Item("Moneda").InnerXml.Trim
                    strAviso = xmlTree.Item("AVISODECOBRO").InnerXml
                    ' The round trip through Double normalizes the amount text, e.g. "0150.50"
                    ' becomes "150.5" where the current culture uses a dot separator. A
                    ' non-numeric VALOR throws and ends in the catch block.
                    strMontoAsegurado = CDbl(xmlTree.Item("VALOR").InnerXml).ToString
                    ' Paid entirely as cash: the amount is both MontoEfectivo and MontoTotal, and
                    ' the cheque fields are "0", "0" and empty. The fixed till "94" and teller
                    ' "9999" replace the root attributes.
                    blnExitoP = PostToJspProcessor(strAviso, strMonedaEnviada, strMontoAsegurado, "0", "0", "", "94", "9999", strMontoAsegurado, "", strSecuenciasP, strMensajeError)
                    ' retorno is set to "0" first and overwritten with "-1" only on failure.
                    xmlTree.Item("retorno").InnerXml = "0"

                    If blnExitoP = False Then
                        xmlTree.Item("retorno").InnerXml = "-1"
                        xmlTree.Item("texto_error").InnerXml = strMensajeError
                        common.writeToBULog("Error ASEP Jsp [" & strAviso & "]: " & strMensajeError)
                        Throw New Exception(strMensajeError)
                    End If
                    xmlTree.Item("SECUENCIA").InnerXml = strSecuenciasP
                    common.writeToBULog("Pago correcto ASEP Jsp [" & strAviso & "]: " & strSecuenciasP)
                    Call jTellerCommon.addJTellerNodes(xmlDoc, 0, " ", "S", "0")
                End If
            ElseIf xmlTree.Item("VALIDACION").InnerText.Trim = "P" And xmlTree.Item("SECUENCIA").InnerText.Trim = "0" Then
                'Inicia pagos Bancos Http
                strSubRamog = "0"
                ' "P" with SECUENCIA "0" looks up the bill and pays it in one request. The bill
                ' number and amount from PostToJspConsAviso feed straight into PostToJspProcessor,
                ' so both calls must succeed, in this order.
                strRamog = "0"
                strNroControlg = "0"
                ' Same "ramo-subramo" split rule as the other endpoint branches.
                strPolizag = xmlTree.Item("RAMO").InnerXml
                If strPolizag.IndexOf("-") > 0 Then
                    strRamog = strPolizag.Split("-")(0)
                    strSubRamog = strPolizag.Split("-")(1).ToUpper
                Else
                    common.writeToBULog("Error ASEP Jsp [" & strPolizag & "]: DEBE SEPARAR POLIZA CON GUION")
                    Throw New Exception("DEBE SEPARAR POLIZA CON GUION")
                End If
                strNroControlg = xmlTree.Item("POLIZA").InnerXml
                ' The request's Moneda is what the payment endpoint receives; the currency
                ' returned by the lookup is not compared with it here.
                strMonedaEnviada = xmlTree.Item("Moneda").InnerXml.Trim
                blnExitoA = PostToJspConsAviso(strRamog, strSubRamog, strNroControlg, strAvisoCobrog, strMonedaA, strMontoAsegurado, strRetornoMensaje)
                'Enviando consulta Jsp
                If Not blnExitoA = True Then
                    common.writeToBULog("Error ASEP Jsp [" & strRamog & " - " & strSubRamog & " - " & strNroControlg & "]: " & strRetornoMensaje)
                    Throw New Exception(strRetornoMensaje)
                End If
                xmlTree.Item("AVISODECOBRO").InnerXml = strAvisoCobrog
                xmlTree.Item("VALOR").InnerXml = strMontoAsegurado
                common.writeToBULog("Consulta correcta ASEP Jsp [" & strRamog & " - " & strSubRamog & " - " & strNroControlg & "]: " & strAvisoCobrog)
                ' As in the "S" branch for codes 984 and 1984, the bill is paid entirely as cash
                ' with the fixed till and teller. The reference lands in strNumeroReferencia.
                blnExitoPD = PostToJspProcessor(strAvisoCobrog, strMonedaEnviada, strMontoAsegurado, "0", "0", "", "94", "9999", strMontoAsegurado, "", strNumeroReferencia, strRetornoMensaje)
                If blnExitoPD = False Then
                    common.writeToBULog("Error ASEP Jsp [" & strAvisoCobrog & "]: " & strRetornoMensaje)
                    Throw New Exception(strRetornoMensaje)
                End If
                ' If the lookup succeeds but the payment fails, AVISODECOBRO and VALOR are already
                ' updated in the document when the error reply is built.
                xmlTree.Item("SECUENCIA").InnerXml = strNumeroReferencia
                common.writeToBULog("Pago correcto ASEP Jsp [" & strAvisoCobrog & "]: " & strNumeroReferencia)
                Call jTellerCommon.addJTellerNodes(xmlDoc, 0, " ", "S", "0")
            ElseIf xmlTree.Item("VALIDACION").InnerXml.Trim = "S" And xmlTree.Item("SECUENCIA").InnerXml.Trim <> "0" Then
                'REVERSO
                strFieldList = New String(1) {}
                ' A non-zero SECUENCIA under "S" reverses, in Oracle, the payment whose reference
                ' it holds. This applies to every code, including 984 and 1984.
                strFieldList = reversoAseP(xmlTree.Item("SECUENCIA").InnerXml)
                If Convert.ToBoolean(strFieldList(0)) = False Then
                    Throw New Exception(strFieldList(1))
                End If
                Call jTellerCommon.addJTellerNodes(xmlDoc, 0, " ", "S", "")
            End If

            ' crear el XmlDocument de regreso
            strRetXML = xmlDoc.InnerXml

        Catch e As Exception

            ' Every failure above arrives here as an exception. The stack and message go to the
            ' log, and the message becomes the error result in the reply.
            common.writeToBULog("Error ASEP : " & e.StackTrace & vbCrLf & e.Message)
            Call jTellerCommon.addJTellerNodes(xmlDoc, 1, e.Message, "N", "")
            strRetXML = xmlDoc.OuterXml

        Finally
        End Try

    ' strRetXML is set on every path that reaches here: after the branches, by the cheque prompt,
    ' or by the catch block.
    Return strRetXML
  End Function
    ''' <summary>
    ''' Looks up a bill in Oracle through the consulta procedure and returns seven slots: 0 to 5 are
    ''' filled on success, 0 and 1 on failure. BindByName is left at its ODP.NET default of false,
    ''' so parameters bind by position and the order of the Add calls must match the procedure's
    ''' parameter list.
    ''' </summary>
    Friend Shared Function consultaAseP(ByVal strClienteASEP As String, ByVal strMoneda As String) As String()
        Dim aseguradora As OracleCommand
        Dim conexion As OracleConnection
        ' Under Option Strict Off, Booleans stored in this String array become "True" or "False",
        ' which the caller reads back with Convert.ToBoolean.
        Dim slisRetorno(6) As String
        Try
            conexion = New OracleConnection(strConnOracle)

            aseguradora = New OracleCommand("pr_cobro_banco.consulta", conexion)
            aseguradora.CommandType = CommandType.StoredProcedure
            ' The control number arrives as text and is handed to a numeric parameter. A value the
            ' provider cannot convert raises an exception, which the catch block turns into a
            ' failed result.
            aseguradora.Parameters.Add(New OracleParameter("nIdefact", OracleDbType.Double, ParameterDirection.Input))
            aseguradora.Parameters("nIdefact").Size = 14
            aseguradora.Parameters("nIdefact").Value = strClienteASEP

            ' Output values use InputOutput parameters with no input value, and string outputs get
            ' a Size so the provider can allocate room for the returned text.
            aseguradora.Parameters.Add(New OracleParameter("nNombre", OracleDbType.Varchar2, ParameterDirection.InputOutput))
            aseguradora.Parameters("nNombre").Size = 110
            aseguradora.Parameters.Add(New OracleParameter("cNumcuota", OracleDbType.Varchar2, ParameterDirection.InputOutput))
            aseguradora.Parameters("cNumcuota").Size = 4
            aseguradora.Parameters.Add(New OracleParameter("dFecvencfact", OracleDbType.Date, ParameterDirection.InputOutput))
            aseguradora.Parameters.Add(New OracleParameter("nNumdoc", OracleDbType.Double, ParameterDirection.InputOutput))
            aseguradora.Parameters.Add(New OracleParameter("nMtofactlocal", OracleDbType.Decimal, ParameterDirection.InputOutput))
            aseguradora.Parameters.Add(New OracleParameter("cStsfact", OracleDbType.Varchar2, ParameterDirection.InputOutput))
            aseguradora.Parameters("cStsfact").Size = 40
            aseguradora.Parameters.Add(New OracleParameter("nError", OracleDbType.Double, ParameterDirection.InputOutput))

            aseguradora.Parameters.Add(New OracleParameter("cCodmoneda", OracleDbType.Varchar2, ParameterDirection.Input))
            aseguradora.Parameters("cCodmoneda").Size = 3
            aseguradora.Parameters("cCodmoneda").Value = strMoneda

            'executando el procedimiento 

            conexion.Open()
            aseguradora.ExecuteNonQuery()
            ' An nError of -1 marks a rejected lookup whose reason is in cStsfact; any other value
            ' is taken as success.
            If aseguradora.Parameters("nError").Value = -1 Then

                slisRetorno(0) = False
                ' Value.Value unwraps the provider's OracleString into a .NET string.
                slisRetorno(1) = Convert.ToString(aseguradora.Parameters("cStsfact").Value.Value)
            Else
                slisRetorno(0) = True
                ' The name is cut to its first 20 characters and the date text to its first 10, so
                ' a date string of the form "dd/mm/yyyy hh:mm:ss" becomes "dd/mm/yyyy".
                slisRetorno(1) = Left(Convert.ToString(aseguradora.Parameters("nNombre").Value.Value), 20)
                slisRetorno(2) = Convert.ToString(aseguradora.Parameters("cNumcuota").Value.Value)
                slisRetorno(3) = Left(Convert.ToString(aseguradora.Parameters("dFecvencfact").Value.Value), 10)
                slisRetorno(4) = Convert.ToString(aseguradora.Parameters("nNumdoc").Value)
                ' The amount text always uses a dot separator, whatever the culture: "1234,56"
                ' becomes "1234.56".
                slisRetorno(5) = Convert.ToString(aseguradora.Parameters("nMtofactlocal").Value).Replace(",", ".")
            End If

            consultaAseP = slisRetorno


        Catch ex As Exception
            ' Any exception, from opening the connection to reading the outputs, returns False
            ' with the exception message instead of propagating.
            slisRetorno(0) = False
            slisRetorno(1) = ex.Message
            consultaAseP = slisRetorno

        Finally
            ' Disposal runs on every path, success or failure.
            aseguradora.Dispose()
            conexion.Dispose()
            conexion.Close()
            conexion.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Records a payment through the COBRAR procedure. It returns "True" with the receipt number
    ''' nNumreling, or "False" with the reason from cStsfact or the exception message. As in
    ''' consultaAseP, parameters bind by position, so the Add order must follow the procedure's
    ''' declared order. strXmlJTeller is used only in the error log.
    ''' </summary>
    Public Shared Function pagoAseP(ByVal strClienteASEP As String, ByVal strMoneda As String, ByVal strEfectivo As Double, ByVal strChequeOB As String, ByVal strNumChequeOB As String, ByVal strCodBancoChequeOB As String, ByVal strCodigoAgencia As String, ByVal strCodCajero As String, ByVal strValor As String, ByVal strNombre As String, ByVal strXmlJTeller As String) As String()
        Dim aseguradora As OracleCommand
        Dim conexion As OracleConnection
        Dim slisRetorno(1) As String
        Try
            conexion = New OracleConnection(strConnOracle)
            aseguradora = New OracleCommand("PR_COBRO_BANCO.COBRAR", conexion)
            aseguradora.CommandType = CommandType.StoredProcedure
            aseguradora.Parameters.Add(New OracleParameter("nIdefact", OracleDbType.Double, ParameterDirection.Input))
            aseguradora.Parameters("nIdefact").Size = 14
            aseguradora.Parameters("nIdefact").Value = strClienteASEP

            aseguradora.Parameters.Add(New OracleParameter("cMoneda", OracleDbType.NVarchar2, ParameterDirection.Input))
            aseguradora.Parameters("cMoneda").Size = 3
            aseguradora.Parameters("cMoneda").Value = strMoneda

            aseguradora.Parameters.Add(New OracleParameter("nEfectivo", OracleDbType.Double, ParameterDirection.Input))
            aseguradora.Parameters("nEfectivo").Value = strEfectivo

            aseguradora.Parameters.Add(New OracleParameter("nValorchqob", OracleDbType.Double, ParameterDirection.Input))
            aseguradora.Parameters("nValorchqob").Value = strChequeOB

            aseguradora.Parameters.Add(New OracleParameter("nNumchqob", OracleDbType.Int64, ParameterDirection.Input))
            aseguradora.Parameters("nNumchqob").Value = strNumChequeOB

            aseguradora.Parameters.Add(New OracleParameter("cCodbanco", OracleDbType.NVarchar2, ParameterDirection.Input))
            aseguradora.Parameters("cCodbanco").Size = 6
            aseguradora.Parameters("cCodbanco").Value = strCodBancoChequeOB

            ' This constructor overload takes the size and the value together; the agency code is
            ' trimmed and sized to 6 characters.
            aseguradora.Parameters.Add(New OracleParameter("cCodcaja", OracleDbType.Varchar2, 6, strCodigoAgencia.ToString.Trim, ParameterDirection.Input))

            aseguradora.Parameters.Add(New OracleParameter("cCodcajero", OracleDbType.NVarchar2, ParameterDirection.Input))
            aseguradora.Parameters("cCodcajero").Size = 15
            aseguradora.Parameters("cCodcajero").Value = strCodCajero.ToString

            ' nNumreling is the receipt number that a reversal later sends to EXTORNO.
            aseguradora.Parameters.Add(New OracleParameter("nNumreling", OracleDbType.Int64, ParameterDirection.InputOutput))
            aseguradora.Parameters.Add(New OracleParameter("nError", OracleDbType.Double, ParameterDirection.InputOutput))
            aseguradora.Parameters.Add(New OracleParameter("cStsfact", OracleDbType.Varchar2, ParameterDirection.InputOutput))
            aseguradora.Parameters("cStsfact").Size = 40

            aseguradora.Parameters.Add(New OracleParameter("nValor", OracleDbType.Double, ParameterDirection.Input))
            aseguradora.Parameters("nValor").Value = strValor

            aseguradora.Parameters.Add(New OracleParameter("cNombre", OracleDbType.Varchar2, ParameterDirection.Input))
            aseguradora.Parameters("cNombre").Size = 20
            aseguradora.Parameters("cNombre").Value = strNombre

            'executando el procedimiento
            conexion.Open()
            aseguradora.ExecuteNonQuery()
            If aseguradora.Parameters("nError").Value = -1 Then
                slisRetorno(0) = False
                slisRetorno(1) = Convert.ToString(aseguradora.Parameters("cStsfact").Value.Value)
            Else
                slisRetorno(0) = True
                slisRetorno(1) = Convert.ToString(aseguradora.Parameters("nNumreling").Value)
            End If

            pagoAseP = slisRetorno


        Catch ex As Exception
            slisRetorno(0) = False
            slisRetorno(1) = ex.Message
            ' Logs every input plus the full request XML, so a failed payment can be reproduced
            ' from the log.
            common.writeToBULog("Error Oracle Seguros Daldevio: " & ex.Message & " " & ex.StackTrace & vbCrLf & "[strClienteASEP :" & strClienteASEP & ", strMoneda: " & strMoneda & ", strEfectivo: " & strEfectivo & ", strChequeOB: " & strChequeOB & ", strNumChequeOB: " & strNumChequeOB & ", strCodBancoChequeOB: " & strCodBancoChequeOB & ", strCodigoAgencia: " & strCodigoAgencia & ", strCodCajero: " & strCodCajero & ", strValor: " & strValor & ", strNombre: " & strNombre & "]" & vbCrLf & "Xml asociado: [" & strXmlJTeller & "]")
            pagoAseP = slisRetorno


        Finally
            aseguradora.Dispose()
            conexion.Dispose()
            conexion.Close()
            conexion.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sends a payment as a URL-encoded form post to the payment endpoint and reads an XML answer
    ''' with a "consulta" element. Error "0" means paid, with NoReferencia holding the reference;
    ''' any other value yields MensajeError. Only one ByRef output is written per call: the
    ''' reference on success, the message on failure.
    ''' </summary>
    Private Shared Function PostToJspProcessor(ByVal istrAvisoCobro As String, ByVal istrMoneda As String, _
                                            ByVal istrMontoEfectivo As String, ByVal istrValorCheque As String, _
                                            ByVal istrNumeroCheque As String, ByVal istrBancoCheque As String, _
                                            ByVal istrCaja As String, ByVal istrCajero As String, _
                                            ByVal istrMontoTotal As String, ByVal istrNombre As String, _
                                            ByRef ostrNumeroReferencia As String, _
                                            ByRef ostrMensajeError As String) As Boolean

        Dim enc As New ASCIIEncoding()
        Dim encode As System.Text.Encoding
        Dim post As String
        Dim rtopost As String
        Dim sr As System.IO.StreamReader
        Dim xmlDoc As XmlDocument = New XmlDocument()

        ' Both strings are initialized so that the catch block can log whatever was built or
        ' received before the failure.
        post = ""
        rtopost = ""
        Try
            ' Each value is URL-encoded, so the body is plain ASCII and ASCIIEncoding below loses
            ' nothing; e.g. "A B" is sent as "A+B".
            post = "AvisoCobro=" & System.Web.HttpUtility.UrlEncode(istrAvisoCobro)
            post = post & "&Passkey=" & System.Web.HttpUtility.UrlEncode("YOUR_PASSKEY")
            post = post & "&Moneda=" & System.Web.HttpUtility.UrlEncode(istrMoneda) 'enviar la moneda que fue consultada en la aseguradora
            post = post & "&MontoEfectivo=" & System.Web.HttpUtility.UrlEncode(istrMontoEfectivo)
            post = post & "&ValorCheque=" & System.Web.HttpUtility.UrlEncode(istrValorCheque)
            post = post & "&NumeroCheque=" & System.Web.HttpUtility.UrlEncode(istrNumeroCheque)
            post = post & "&BancoCheque=" & System.Web.HttpUtility.UrlEncode(istrBancoCheque)
            post = post & "&Caja=" & System.Web.HttpUtility.UrlEncode(istrCaja)
            post = post & "&Cajero=" & System.Web.HttpUtility.UrlEncode(istrCajero)
            post = post & "&MontoTotal=" & System.Web.HttpUtility.UrlEncode(istrMontoTotal)
            post = post & "&Nombre=" & System.Web.HttpUtility.UrlEncode(istrNombre)
            '2. Se crea la petición, en este caso una peticion POST utilizando un objeto HttpRequest
            Dim encoding As Byte() = enc.GetBytes(post)
            ' ContentLength is set from the encoded body's byte count, and HttpWebRequest needs it
            ' before GetRequestStream is called.
            Dim httpreq As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(strHttpWebRequest)
            httpreq.Method = "POST"
            httpreq.ContentType = "application/x-www-form-urlencoded"
            'determinar la longitud de los datos que vamos a enviar
            httpreq.ContentLength = encoding.Length
            'obtenemos el flujo de datos para escribir
            Dim newStream As System.IO.Stream = httpreq.GetRequestStream()
            'enviamos el array de bytes
            newStream.Write(encoding, 0, encoding.Length)
            'cerramos el flujo de datos
            newStream.Close()
            '3. Se ejecuta la petición y se obtiene respuesta
            Dim httpres As System.Net.HttpWebResponse = httpreq.GetResponse()
            ' The answer is decoded as Windows-1252 text.
            encode = System.Text.Encoding.GetEncoding(1252)
            'se lee el contenido de la respuesta
            Try
                sr = New System.IO.StreamReader(httpres.GetResponseStream(), encode)
                rtopost = sr.ReadToEnd
            Finally
                ' The response and the reader are closed even when reading fails. sr is still
                ' Nothing if the reader could not be created, which the check allows for.
                httpres.Close()
                If Not sr Is Nothing Then sr.Close()
            End Try
            'Generamos el documento XML
            xmlDoc.XmlResolver = Nothing
            ' An answer without the expected nodes makes SelectSingleNode return Nothing, and the
            ' InnerText access then throws, which the catch block reports as a failure.
            xmlDoc.LoadXml(rtopost)
            Dim pstrErrorNumber As String = xmlDoc.SelectSingleNode("//consulta/Error").InnerText
            If pstrErrorNumber = "0" Then
                ostrNumeroReferencia = xmlDoc.SelectSingleNode("//consulta/NoReferencia").InnerText
                PostToJspProcessor = True
            Else
                ostrMensajeError = xmlDoc.SelectSingleNode("//consulta/MensajeError").InnerText
                ' The passkey is masked in the logged body by replacing its URL-encoded form with
                ' "****".
                Call common.writeToBULog("Error de Oracle, datos envio de pago ASEP Jsp[" & istrAvisoCobro & "] ." & vbCrLf & " Datos recibidos:[" & rtopost & "]" & post.Replace(System.Web.HttpUtility.UrlEncode("YOUR_PASSKEY"), "****"))
                PostToJspProcessor = False
            End If
        Catch ex As Exception
            ' Message and stack trace together become the error text that AseguradoraPrincipal
            ' puts in the teller's reply.
            ostrMensajeError = ex.Message & " " & ex.StackTrace
            Call common.writeToBULog("Error de catch, datos envio de pago ASEP Jsp[" & post.Replace(System.Web.HttpUtility.UrlEncode("YOUR_PASSKEY"), "****") & "]." & vbCrLf & " Datos recibidos:[" & rtopost & "]:" & ex.Message & " " & ex.StackTrace)
            PostToJspProcessor = False
        Finally
            xmlDoc = Nothing
            enc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reverses a payment through the EXTORNO procedure, using the receipt number that a payment
    ''' stored in SECUENCIA. It returns "True", or "False" plus the reason; on success slot 1 stays
    ''' empty.
    ''' </summary>
    Private Shared Function reversoAseP(ByVal strSecuencialReverso As String) As String()
        Dim aseguradora As OracleCommand
        Dim conexion As OracleConnection
        Dim slisRetorno(1) As String
        Try
            conexion = New OracleConnection(strConnOracle)
            aseguradora = New OracleCommand("PR_COBRO_BANCO.EXTORNO", conexion)
            aseguradora.CommandType = CommandType.StoredProcedure

            ' The receipt number is passed in an InputOutput parameter; its value after execution
            ' is not read back.
            aseguradora.Parameters.Add(New OracleParameter("nNumreling", OracleDbType.Int64, ParameterDirection.InputOutput))
            aseguradora.Parameters("nNumreling").Value = strSecuencialReverso

            aseguradora.Parameters.Add(New OracleParameter("nError", OracleDbType.Double, ParameterDirection.InputOutput))
            aseguradora.Parameters.Add(New OracleParameter("cStsfact", OracleDbType.Varchar2, ParameterDirection.InputOutput))
            aseguradora.Parameters("cStsfact").Size = 40


            'executando el procedimiento
            conexion.Open()
            aseguradora.ExecuteNonQuery()
            ' As in the other procedures, an nError of -1 means rejection, with the reason in
            ' cStsfact.
            If aseguradora.Parameters("nError").Value = -1 Then
                slisRetorno(0) = False
                slisRetorno(1) = Convert.ToString(aseguradora.Parameters("cStsfact").Value.Value)
            Else
                slisRetorno(0) = True
            End If
            reversoAseP = slisRetorno
        Catch ex As Exception
            slisRetorno(0) = False
            slisRetorno(1) = ex.Message
            reversoAseP = slisRetorno
        Finally
            aseguradora.Dispose()
            conexion.Dispose()
            conexion.Close()
            conexion.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Asks the name endpoint for a policy holder's name and currency. It posts Codprod (the ramo),
    ''' Poliza (the subramo), Numcert (the POLIZA value) and codmoneda. The answer uses the same
    ''' "consulta" format, with Error "0" for success.
    ''' </summary>
    Private Shared Function PostToJspConsNom(ByVal istrCodProd As String, ByVal istrPoliza As String, _
                                            ByVal istrNumCert As String, ByVal istrMoneda As String, _
                                             ByRef ostrContratante As String, ByRef ostrMoneda As String, _
                                            ByRef ostrMensajeError As String) As Boolean

        Dim enc As New ASCIIEncoding()
        Dim encode As System.Text.Encoding
        Dim post As String
        Dim rtopost As String
        Dim sr As System.IO.StreamReader
        Dim xmlDoc As XmlDocument = New XmlDocument()

        post = ""
        rtopost = ""
        Try
            post = "Codprod=" & System.Web.HttpUtility.UrlEncode(istrCodProd)
            post = post & "&Poliza=" & System.Web.HttpUtility.UrlEncode(istrPoliza)
            post = post & "&Numcert=" & System.Web.HttpUtility.UrlEncode(istrNumCert)
            post = post & "&codmoneda=" & System.Web.HttpUtility.UrlEncode(istrMoneda)
            '2. Se crea la petición, en este caso una peticion POST utilizando un objeto HttpRequest
            Dim encoding As Byte() = enc.GetBytes(post)
            Dim httpreq As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(strHttpWebRequestN)
            httpreq.Method = "POST"
            httpreq.ContentType = "application/x-www-form-urlencoded"
            'determinar la longitud de los datos que vamos a enviar
            httpreq.ContentLength = encoding.Length
            'obtenemos el flujo de datos para escribir
            Dim newStream As System.IO.Stream = httpreq.GetRequestStream()
            'enviamos el array de bytes
            newStream.Write(encoding, 0, encoding.Length)
            'cerramos el flujo de datos
            newStream.Close()
            '3. Se ejecuta la petición y se obtiene respuesta
            Dim httpres As System.Net.HttpWebResponse = httpreq.GetResponse()
            encode = System.Text.Encoding.GetEncoding(1252)
            'se lee el contenido de la respuesta
            Try
                sr = New System.IO.StreamReader(httpres.GetResponseStream(), encode)
                rtopost = sr.ReadToEnd
            Finally
                httpres.Close()
                If Not sr Is Nothing Then sr.Close()
            End Try
            'Generamos el documento XML
            xmlDoc.XmlResolver = Nothing
            ' Ampersands, apostrophes and dots are removed from the whole answer before parsing,
            ' so the returned name and currency lose them too: "X & Y S.A." comes back as "X  Y
            ' SA".
            xmlDoc.LoadXml(rtopost.Replace("&", "").Replace("'", "").Replace(".", ""))
            Dim pstrErrorNumber As String = xmlDoc.SelectSingleNode("//consulta/Error").InnerText
            If pstrErrorNumber = "0" Then
                ostrContratante = xmlDoc.SelectSingleNode("//consulta/Contratante").InnerText
                ostrMoneda = xmlDoc.SelectSingleNode("//consulta/Moneda").InnerText
                PostToJspConsNom = True
            Else
                ostrMensajeError = xmlDoc.SelectSingleNode("//consulta/MensajeError").InnerText
                ' The body logged here carries no passkey, so it is written unmasked.
                Call common.writeToBULog("Error de Oracle, datos envio de consulta ASEP Jsp[" & istrCodProd & " " & istrPoliza & " " & istrNumCert & "] ." & vbCrLf & " Datos recibidos:[" & rtopost & "]" & post)
                PostToJspConsNom = False
            End If
        Catch ex As Exception
            ostrMensajeError = ex.Message & " " & ex.StackTrace
            Call common.writeToBULog("Error de catch, datos envio de pago ASEP Jsp[" & post & "]." & vbCrLf & " Datos recibidos:[" & rtopost & "]:" & ex.Message & " " & ex.StackTrace)
            PostToJspConsNom = False
        Finally
            xmlDoc = Nothing
            enc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks the bill endpoint for the current bill of a ramo, subramo and policy. It returns the
    ''' bill number (Idefact), the currency code and the amount; the payment endpoint later takes
    ''' that bill number as AvisoCobro.
    ''' </summary>
    Private Shared Function PostToJspConsAviso(ByVal istrCodProd As String, ByVal istrPoliza As String, _
                                            ByVal istrNumCert As String, ByRef ostrAviso As String, _
                                            ByRef ostrMoneda As String, ByRef ostrValor As String, _
                                            ByRef ostrMensajeError As String) As Boolean

        Dim enc As New ASCIIEncoding()
        Dim encode As System.Text.Encoding
        Dim post As String
        Dim rtopost As String
        Dim sr As System.IO.StreamReader
        Dim xmlDoc As XmlDocument = New XmlDocument()

        post = ""
        rtopost = ""
        ' An empty or Nothing policy number is sent as "0", because VB's = operator treats Nothing
        ' as equal to "".
        If istrNumCert = "" Then
            istrNumCert = "0"
        End If
        Try
            post = "Codprod=" & System.Web.HttpUtility.UrlEncode(istrCodProd)
            post = post & "&Poliza=" & System.Web.HttpUtility.UrlEncode(istrPoliza)
            post = post & "&Numcert=" & System.Web.HttpUtility.UrlEncode(istrNumCert)
            '2. Se crea la petición, en este caso una peticion POST utilizando un objeto HttpRequest
            Dim encoding As Byte() = enc.GetBytes(post)
            Dim httpreq As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(strHttpWebRequestA)
            httpreq.Method = "POST"
            httpreq.ContentType = "application/x-www-form-urlencoded"
            'determinar la longitud de los datos que vamos a enviar
            httpreq.ContentLength = encoding.Length
            'obtenemos el flujo de datos para escribir
            Dim newStream As System.IO.Stream = httpreq.GetRequestStream()
            'enviamos el array de bytes
            newStream.Write(encoding, 0, encoding.Length)
            'cerramos el flujo de datos
            newStream.Close()
            '3. Se ejecuta la petición y se obtiene respuesta
            Dim httpres As System.Net.HttpWebResponse = httpreq.GetResponse()
            encode = System.Text.Encoding.GetEncoding(1252)
            'se lee el contenido de la respuesta
            Try
                sr = New System.IO.StreamReader(httpres.GetResponseStream(), encode)
                rtopost = sr.ReadToEnd
            Finally
                httpres.Close()
                If Not sr Is Nothing Then sr.Close()
            End Try
            'Generamos el documento XML
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(rtopost)
            Dim pstrErrorNumber As String = xmlDoc.SelectSingleNode("//consulta/Error").InnerText
            If pstrErrorNumber = "0" Then
                ' Idefact is the bill number that callers store in AVISODECOBRO or pass straight
                ' to the payment call.
                ostrAviso = xmlDoc.SelectSingleNode("//consulta/Idefact").InnerText
                ostrMoneda = xmlDoc.SelectSingleNode("//consulta/Moneda").InnerText
                ostrValor = xmlDoc.SelectSingleNode("//consulta/Valor").InnerText
                PostToJspConsAviso = True
            Else
                ostrMensajeError = xmlDoc.SelectSingleNode("//consulta/MensajeError").InnerText
                Call common.writeToBULog("Error de Oracle, datos envio de consulta ASEP Jsp[" & istrCodProd & " " & istrPoliza & " " & istrNumCert & "] ." & vbCrLf & " Datos recibidos:[" & rtopost & "]" & post)
                PostToJspConsAviso = False
            End If
        Catch ex As Exception
            ostrMensajeError = ex.Message & " " & ex.StackTrace
            Call common.writeToBULog("Error de catch, datos envio de pago ASEP Jsp[" & post & "]." & vbCrLf & " Datos recibidos:[" & rtopost & "]:" & ex.Message & " " & ex.StackTrace)
            PostToJspConsAviso = False
        Finally
            xmlDoc = Nothing
            enc = Nothing
        End Try
    End Function

End Class
