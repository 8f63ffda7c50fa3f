Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Data.OracleClient
Imports ADODB
Imports UFSutil
Imports UFScommon
Imports UFScommunication
Imports UFSpayclient

''' <summary>
''' Exposes SOAP web methods that a teller front end calls for card payments, bill payments and
''' third-party lookups, with XMLIn acting as one router for XML transaction messages. XMLIn parses
''' the message and stamps a receive time on the transaction element. It may then hand the message
''' to an enterprise service bus; otherwise it picks a handler module by the element's code
''' attribute and mostly passes it the stamped XML string. Many branches also split on the
''' VALIDACION and SECUENCIA child elements to choose between query, payment and reversal calls.
''' Errors and unmatched codes are answered by adding reply nodes to the same document through
''' jTellerCommon.addJTellerNodes and returning its XML. The remaining web methods are thin
''' pass-throughs to card, phone, insurance and fine-lookup modules.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://webservices.example/wspagosenlinea")> _
Public Class PAGOSENLINEA
    Inherits System.Web.Services.WebService

#Region " Web Services Designer Generated Code "

    ''' <summary>
    ''' Designer-style constructor: the base web service is built first, then InitializeComponent
    ''' runs, which is empty here, so construction carries no per-request setup of its own.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'El Diseñador de Web Services requiere esta llamada.
        InitializeComponent()

        'Agregue su propio código de inicialización después de la llamada a InitializeComponent

    End Sub

    'Requerido por el Diseñador de Web Services
    Private components As System.ComponentModel.IContainer

    'Web Services Designer requiere el siguiente procedimiento.
    'Se puede modificar usando el Diseñador de Web Services.
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    ''' <summary>
    ''' Standard dispose override: managed resources are released only when disposing is True, and
    ''' the base class is always told to dispose afterwards so its own cleanup still runs.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: El siguiente procedimiento es necesario para el Diseñador de Web Services
        'No lo modifique con el editor de código.
        If disposing Then
            ' The designer container is only disposed when it was actually created, so a service
            ' instance that never allocated components still disposes without a null dereference.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' Called outside the If so the base WebService cleanup happens on both the explicit
        ' dispose path and the finalizer path.
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Pass-through web method: every argument goes unchanged to wsVISA.PagoTarjeta and its array
    ''' of DatosRespuesta is returned as is, so validation and the meaning of the three cheque
    ''' amounts and the cash amount live in that module.
    ''' </summary>
    <WebMethod()> Public Function PagoTarjeta(ByVal Medio As wsVISA.VMedio, _
                                              ByVal Moneda As wsVISA.VMoneda, _
                                              ByVal Tarjeta As String, _
                                              ByVal Efectivo As Double, _
                                              ByVal ChequeP As Double, _
                                              ByVal ChequeL As Double, _
                                              ByVal ChequeE As Double, _
                                              ByVal NoDoc As String, _
                                              ByVal Agencia As Integer, _
                                              ByVal Usuario As String, _
                                              ByVal Licencia As String) As wsVISA.DatosRespuesta()
        ' No try/catch here, so any exception from wsVISA.PagoTarjeta travels back to the caller
        ' as a SOAP fault instead of an error node.
        Return wsVISA.PagoTarjeta(Medio, Moneda, Tarjeta, Efectivo, ChequeP, ChequeL, ChequeE, NoDoc, Agencia, Usuario, Licencia)

    End Function

    ''' <summary>
    ''' Card check exposed to the front end: Tarjeta and Moneda are forwarded, while the medium
    ''' passed on is always VMedio.guateACH and the fourth argument is Nothing, so the Tipo
    ''' parameter does not affect the result.
    ''' </summary>
    <WebMethod()> Public Function IsGood(ByVal Tarjeta As String, _
                                         ByVal Moneda As Integer, _
                                         ByVal Tipo As String) As wsVISA.DatosRespuesta
        ' Moneda arrives as an Integer and is handed straight to wsVISA.IsGood, so that module
        ' decides how an integer currency code is read.
        Return wsVISA.IsGood(Tarjeta, Moneda, wsVISA.VMedio.guateACH, Nothing)

    End Function
    ''' <summary>
    ''' Direct lookup of a phone account by number and phone type; the string result of
    ''' wsTelefonica.ConsultaTelefonica is returned untouched.
    ''' </summary>
    <WebMethod()> Public Function ConsultaTelefonica(ByVal telefono As String, ByVal tipo_telefono As Integer) As String
        Return wsTelefonica.ConsultaTelefonica(telefono, tipo_telefono)
    End Function

    ''' <summary>
    ''' Insurance lookup guarded by a shared passkey. The reply is a string array whose element 0 is
    ''' "False" on any local failure and element 1 carries the reason; on success the whole array
    ''' comes from wsAsePrincipal.consultaAseP.
    ''' </summary>
    <WebMethod()> Public Function strConsultaSegurosDaldevio(ByVal strNoControl As String, ByVal strMoneda As String, ByVal strPassKey As String) As String()
        ' Seven slots (indexes 0 to 6) so the failure paths below can fill 0 and 1 and leave the
        ' rest Nothing; on success this array is replaced entirely, not merged.
        Dim astr(6) As String

        Try
            ' A wrong passkey returns before any call to the insurance module, and only the
            ' control number is written to the log, not the passkey that was sent.
            If strPassKey <> "<PASSKEY>" Then
                astr(0) = "False"
                common.writeToBULog("Invalid passkey error on strConsultaSegurosDaldevio. NoControl sent:" & strNoControl)
                astr(1) = "Invalid passkey"
                Return astr
            End If

            ' The returned array replaces astr, so its length and contents are whatever
            ' consultaAseP builds; the seven-slot shape only applies to the failure replies.
            astr = wsAsePrincipal.consultaAseP(strNoControl, strMoneda)
            Return astr
        Catch ex As Exception
            astr(0) = "False"
            astr(1) = ex.Message
            Return astr
        End Try

    End Function

    ''' <summary>
    ''' Main router for teller XML messages. The reply is always an XML string: a handler's own
    ''' reply, the request document extended with reply nodes, or an error document built in the
    ''' Catch block.
    ''' </summary>
    <WebMethod()> Public Function XMLIn(ByVal xml As String) As String
        ' Only assigned on the fall-through path and in the Catch block; every handled code
        ' returns its own string directly.
        Dim strResult As String
        Dim xmlDocument As New XmlDocument
        ' Everything below sits in one Try, so a missing attribute, a missing child element or a
        ' failing handler lands in the Catch block and is turned into an error reply.
        Try
            ' Clearing the resolver stops LoadXml from fetching external DTDs or entities while
            ' parsing the incoming text; the re-parses further down do the same.
            xmlDocument.XmlResolver = Nothing
            ' Malformed XML throws here, before any routing; the Catch block then sees an empty
            ' document and builds a bare error element.
            xmlDocument.LoadXml(xml)
            ' ChildNodes.Item(1) is the second top-level node, so the message must start with
            ' another node (normally the XML declaration) followed by the transaction element.
            ' That element must carry a time-recwsbco attribute, otherwise the lookup returns
            ' Nothing and the assignment throws.
            xmlDocument.ChildNodes.Item(1).Attributes("time-recwsbco").InnerText = Now.ToString & " :: " & Now.Millisecond.ToString
            ' The log gets the message as received, because the parameter is only replaced with
            ' the stamped version on the next line.
            common.writeToLog(xml)
            ' From here on xml holds the stamped document text, so every handler and the ESB
            ' receive the receive time added above.
            xml = xmlDocument.InnerXml
            Dim node1 As XmlNode
            Dim intBroker As Integer
            ' node1 is the same transaction element read above; node1("NAME") returns its first
            ' child element of that name, which most branches use to read VALIDACION, SECUENCIA
            ' and other fields.
            node1 = xmlDocument.ChildNodes.Item(1)

            ' BROKER comes from appSettings; only the value 1 turns on the ESB step, and any other
            ' number goes straight to code-based routing.
            intBroker = CType(System.Configuration.ConfigurationSettings.AppSettings.Get("BROKER"), Integer)

            ' With the broker on, the ESB only takes over when ValidacionESB accepts the code,
            ' agency and teller; a False answer lets the message continue to the routing below.
            If intBroker = 1 Then
                Dim esb As New wsESB

                ' The code and agencia attributes are converted to Integer and cajero to Long, so
                ' a non-numeric value throws here and ends in the outer Catch block.
                If esb.ValidacionESB(CType(xmlDocument.ChildNodes(1).Attributes("code").InnerText, Integer), _
                                     CType(xmlDocument.ChildNodes(1).Attributes("agencia").InnerText, Integer), _
                                     CType(xmlDocument.ChildNodes(1).Attributes("cajero").InnerText, Long)) Then

                    ' Once the ESB accepts the message, every path in this inner Try returns, so a
                    ' bus failure never falls back to the local handlers.
                    Try
                        Dim objBusCaja As New wsESBCaja.BusServicios
                        Dim strResponse As String = ""

                        ' The outgoing message is logged with an [ENV] tag plus timestamp, code
                        ' and agency, pairing with the [RSP] entry written after the call.
                        common.writeToBULog_ESB("[ENV][" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "][" & xml & "]", xmlDocument.ChildNodes(1).Attributes("code").InnerText, CType(xmlDocument.ChildNodes(1).Attributes("agencia").InnerText, Integer))

                        ' The whole stamped message is forwarded as one string and the bus reply
                        ' is returned as the teller's answer.
                        strResponse = objBusCaja.XMLIn(xml)

                        common.writeToBULog_ESB("[RSP][" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss") & "][" & strResponse & "]", xmlDocument.ChildNodes(1).Attributes("code").InnerText, CType(xmlDocument.ChildNodes(1).Attributes("agencia").InnerText, Integer))

                        ' A blank or whitespace-only reply is treated as a failed call: the
                        ' request document gets reply nodes with code "1" and a retry message
                        ' instead of being returned empty.
                        If strResponse.Trim.Length = 0 Then
                            jTellerCommon.addJTellerNodes(xmlDocument, "1", "Error de comunicacion con el web service, favor intentar nuevamente.", "N", "0")
                            Return xmlDocument.InnerXml
                        Else
                            Return strResponse

                        End If
                    Catch ex As Exception
                        ' Bus exceptions are logged with the request XML and answered with a retry
                        ' message rather than being rethrown to the outer handler.
                        common.writeToBULog("ERROR EN ESB TALLETRA|" & ex.Message & "|" & ex.StackTrace & "|" & xml)
                        jTellerCommon.addJTellerNodes(xmlDocument, "1", "Error de comunicacion con el ESB, favor intentar nuevamente.", "N", "0")
                        Return xmlDocument.InnerXml
                    End Try

                End If
            End If

            'Se hace caso especial para consultar las calcomanias de SAT
            Dim strCodTranstaccion As String = xmlDocument.ChildNodes(1).Attributes("code").InnerText
            ' Tax sticker lookups: both codes go to the same consultaCalcomanias call, and its
            ' string reply is returned as is.
            If strCodTranstaccion = "928" Or strCodTranstaccion = "333" Then
                Dim objSAT As New wsSat
                Dim strResultadoSAT As String

                ' The SAT handler is given the stamped XML string, not the parsed document.
                strResultadoSAT = objSAT.consultaCalcomanias(xml)

                objSAT = Nothing
                Return strResultadoSAT

            ElseIf strCodTranstaccion = "988" Then
                Dim objSAT As New wsSat
                Dim strResultadoSAT As String

                ' Code 988 uses the same SAT object type but a different query method; the reply
                ' is passed through unchanged.
                strResultadoSAT = objSAT.consulta8209(xml)

                objSAT = Nothing
                Return strResultadoSAT

            ElseIf strCodTranstaccion = "992" Then
                Dim objSAT As New wsSat
                Dim strResultadoSAT As String

                ' Code 992 follows the same pattern with Consulta4015.
                strResultadoSAT = objSAT.Consulta4015(xml)

                objSAT = Nothing
                Return strResultadoSAT

            ElseIf strCodTranstaccion = "962" Then
                ' Unlike most branches, this handler receives the parsed document itself, so it
                ' sees the stamped attribute and any changes it makes stay on that object.
                node1 = Nothing
                Dim objTalvatix As New wsTalvatix
                Dim strResultadoTalvatix As String
                strResultadoTalvatix = objTalvatix.strTransaccion(xmlDocument)
                ' The Talvatix reply is logged before being returned, which most other branches do
                ' not do.
                common.writeToBULog("Transaccion Talvatix OUT: " & strResultadoTalvatix)

                Return strResultadoTalvatix

                'transacciones para consultar Multas de Emetra 
            ElseIf strCodTranstaccion = "929" Then
                ' The fine type decides the provider: "81" goes to wsEmetra and "13" to
                ' wsSenecasa. Any other value leaves the If without returning and reaches the
                ' generic "Transacción no válida" reply after the chain.
                Dim intTipoMulta As String = node1("QA02-TIPO-MULTA").InnerText
                If intTipoMulta = "81" Then
                    node1 = Nothing
                    ' Both fine providers get the stamped XML string; node1 is cleared only
                    ' because this path returns here.
                    Return wsEmetra.consultaMultas(xml)
                ElseIf intTipoMulta = "13" Then
                    node1 = Nothing
                    Return wsSenecasa.consultaMultas(xml)
                End If
            ElseIf strCodTranstaccion = "924" Then
                ' transaccion que se utiliza para consultar las polizas de tipo seguro unico
                ' retornará una tabla para seleccionar que poliza sera la que se va a pagar
                Return wsSU.consultarPoliza(xml)

            ElseIf strCodTranstaccion = "102" Then
                'Codigo 102 Consulta de Pago Campañas de Fondo Hipotecario de Vivienda Familiar (FHA)
                Return wsFHA.consultaSaldosFHA(xml, "0")

            ElseIf strCodTranstaccion = "1102" Then
                'Codigo 1102 Consulta Extra de Pago Campañas de Fondo Hipotecario de Vivienda Familiar (FHA)
                Return wsFHA.consultaSaldosFHA(xml, "1")

            ElseIf strCodTranstaccion = "69" Or strCodTranstaccion = "78" Then
                ' Shared convention used by many branches: VALIDACION "S" with SECUENCIA other
                ' than "0" is a reversal, "S" with "0" is a payment, and anything else is a query
                ' here. For example VALIDACION "S" and SECUENCIA "12" calls ReversionEegsa.
                ' Because VB And evaluates both sides, a missing VALIDACION or SECUENCIA element
                ' throws.
                If node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                    ' The payment type is read from QN02-TIPO-DE-PAGO and passed beside the XML,
                    ' so that element must exist for all three Eegsa calls.
                    Return wsEegsa.ReversionEegsa(xml, node1("QN02-TIPO-DE-PAGO").innerText)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsEegsa.PagoEegsa(xml, node1("QN02-TIPO-DE-PAGO").innerText)
                Else
                    ' Here the Else also catches VALIDACION values other than "S", so even "N"
                    ' runs a query.
                    Return wsEegsa.consultaEegsa(xml, node1("QN02-TIPO-DE-PAGO").innerText)
                End If

            ElseIf strCodTranstaccion = "811" Then
                ' Telefonica corporativo y residencial 103
                If node1("SECUENCIA").innerXml <> "0" Then
                    ' Code 811 only looks at SECUENCIA: a nonzero sequence is sent as a reversal
                    ' and zero as a payment, with no query path.
                    Return wsTelefonica.EnviaReversionTelefonica(xml)
                Else
                    Return wsTelefonica.EnviaPagoTelefonica(xml)
                End If

            ElseIf strCodTranstaccion = "979" Or strCodTranstaccion = "980" Then
                'pago de Giros y transferencias Wester Unión 35176 Consulta de la Remesa
                Return wsRm.consultaRemesa(xml)

            ElseIf strCodTranstaccion = "324" Or strCodTranstaccion = "1324" Then
                'codigo desarrollado para cheque declarado western union
                Return wsChqD.consultaChequeDeclarado(xml, CType(xmlDocument.ChildNodes(1).Attributes(2).InnerText, String))

                'lorletix baja y alta de planilla
            ElseIf strCodTranstaccion = "111" Then

            ElseIf strCodTranstaccion = "20" Or strCodTranstaccion = "28" Or strCodTranstaccion = "1020" Or strCodTranstaccion = "1028" Or strCodTranstaccion = "2" Or strCodTranstaccion = "1002" Then
                ' Six codes share one handler: the three-digit codes and their four-digit variants
                ' prefixed with 1.
                Return wsSorteoRueda.consultaRueda(xml)

                'Lógica para poder hacer bloquear el servicio de Citicard para el 7 y 8 de diciembre del 2012
            ElseIf (strCodTranstaccion = "803") Or (strCodTranstaccion = "1803") Then
                ' Date-based block for codes 803 and 1803: FechaBloqueoCiti in appSettings holds
                ' an eight-digit year-month-day string compared against today's date in the same
                ' format.
                Dim sFechaInicioBloqueo, sFechaActual As String

                sFechaInicioBloqueo = System.Configuration.ConfigurationSettings.AppSettings.Get("FechaBloqueoCiti")
                sFechaActual = Date.Now.ToString("yyyyMMdd")

                ' The match is exact string equality, so only the single configured day is
                ' blocked; a missing key gives Nothing, which never equals today's date, so
                ' nothing is blocked.
                If sFechaActual = sFechaInicioBloqueo Then
                    ' A block is answered through the reply nodes of the request document rather
                    ' than by calling the card handler.
                    jTellerCommon.addJTellerNodes(xmlDocument, 1, "TRANSACCION FUERA DE SERVICIO EL DIA DE HOY POR MANTENIMIENTO EN CITIGROUP. ", "N", "Fuera de Servicio...")
                    Return xmlDocument.InnerXml
                Else
                    ' Outside the blocked day both codes go to the same tranTarjetaUno call.
                    Return wsBrinoTia.tranTarjetaUno(xml)
                End If
            ElseIf strCodTranstaccion = "805" Then
                Dim telefono As String
                ' Code 805 refuses numbers whose first digit is "1", while code 826 further down
                ' accepts only those; the two branches split the number range between them.
                telefono = node1("QN08-NO.-DE-TELEFONO").innerXml
                If Mid(telefono, 1, 1) = "1" Then
                    ' NOMBRE is blanked before the error nodes are added so the returned document
                    ' does not carry a name for the rejected number.
                    node1("NOMBRE").innerXml = " "

                    jTellerCommon.addJTellerNodes(xmlDocument, 1, "NUMERO NO VALIDO PARA ESTA TRANSACCION", "N", "0")

                    Return xmlDocument.InnerXml
                Else
                    ' A CAUSA of "84" skips all Tigo calls and falls through to the generic
                    ' invalid-transaction reply after the chain.
                    If node1("CAUSA").innerText <> "84" Then
                        ' Telefonica corporativo y residencial 103
                        If node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                            Dim WSTIGO As New wsTigoPostPago.Service1
                            ' CAUSA is passed on as text so the Tigo service can tell the payment
                            ' type; the same value goes to payment and query below.
                            Return WSTIGO.FncReversaTigoPostPagoXML(xml, node1("CAUSA").innerText)
                        ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                            Dim WSTIGO As New wsTigoPostPago.Service1
                            Return WSTIGO.FncPagoTigoPostPagoXML(xml, node1("CAUSA").innerText)
                        ElseIf node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                            ' Unlike Eegsa, this branch needs VALIDACION to be empty for a query,
                            ' so "N" with sequence "0" calls nothing and reaches the generic
                            ' reply.
                            Dim WSTIGO As New wsTigoPostPago.Service1
                            Return WSTIGO.FncConsultaTigoPostPagoXML(xml, node1("CAUSA").innerText)
                        End If
                    End If
                End If

            ElseIf strCodTranstaccion = "815" Or strCodTranstaccion = "819" Or strCodTranstaccion = "821" Or strCodTranstaccion = "822" Or strCodTranstaccion = "823" Then
                ' VISA card payments in quetzales; the dollar variants in the next branch are
                ' mostly the same codes with a leading 1, such as 815 and 1815.
                Return wsVISA.WSInterfazTarjetaVISA(xml, wsVISA.VMoneda.Quetzales, wsVISA.TipoTransaccion.pago)

            ElseIf strCodTranstaccion = "1815" Or strCodTranstaccion = "1819" Or strCodTranstaccion = "1822" Or strCodTranstaccion = "1823" Then
                ' Same VISA interface with the dollar currency, still as a payment.
                Return wsVISA.WSInterfazTarjetaVISA(xml, wsVISA.VMoneda.Dolares, wsVISA.TipoTransaccion.pago)

            ElseIf strCodTranstaccion = "951" Or strCodTranstaccion = "960" Then
                ' Codes 951 and 960 use the VISA interface as a withdrawal in quetzales.
                Return wsVISA.WSInterfazTarjetaVISA(xml, wsVISA.VMoneda.Quetzales, wsVISA.TipoTransaccion.retiro)

            ElseIf strCodTranstaccion = "1951" Or strCodTranstaccion = "1960" Then
                ' Dollar variants of the withdrawal codes.
                Return wsVISA.WSInterfazTarjetaVISA(xml, wsVISA.VMoneda.Dolares, wsVISA.TipoTransaccion.retiro)

            ElseIf strCodTranstaccion = "931" Then
                ' Code 931 goes to the remittance insurance handler, which gets the stamped XML
                ' string.
                Return wsSegurosRem.segurosRemesas(xml)

            ElseIf strCodTranstaccion = "934" Or strCodTranstaccion = "1934" Or strCodTranstaccion = "984" Or strCodTranstaccion = "1984" Then
                ' Request and reply for these insurance codes are both logged around the call so a
                ' failed exchange can be matched in the log.
                common.writeToBULog("Se recibe de JTeller para transaccion Seguros Daldevio: " & xml)
                Dim xmlres As String
                xmlres = wsAsePrincipal.AseguradoraPrincipal(xml)
                common.writeToBULog("Se manda a JTeller de transaccion Seguros Daldevio: " & xmlres)
                Return xmlres

            ElseIf (strCodTranstaccion = "904" Or strCodTranstaccion = "1904") Then 'prestamos quetzales y dolares, western union
                ' Loan lookups in both currencies share one call; the handler reads the currency
                ' from the message itself.
                Return liqLanrorio.consultaPrestamoLanrorio(xml)

            ElseIf (strCodTranstaccion = "817") Then
                ' Card payments through the separate wsVISALanrorio interface, quetzales for 817.
                Return wsVISALanrorio.WSInterfazTarjetaVISALanrorio(xml, wsVISALanrorio.VMoneda.Quetzales, wsVISALanrorio.TipoTransaccion.pago)

            ElseIf (strCodTranstaccion = "1817") Then
                ' Dollar variant 1817 of the same interface.
                Return wsVISALanrorio.WSInterfazTarjetaVISALanrorio(xml, wsVISALanrorio.VMoneda.Dolares, wsVISALanrorio.TipoTransaccion.pago)

            ElseIf (strCodTranstaccion = "1901" Or strCodTranstaccion = "901") Or (strCodTranstaccion = "1902" Or strCodTranstaccion = "902") Or (strCodTranstaccion = "1903" Or strCodTranstaccion = "903") Then
                ' Account lookups for codes 901 to 903 and their 1-prefixed variants all share one
                ' call.
                Return liqLanrorio.consultaCuentaLanrorio(xml)

            ElseIf strCodTranstaccion = "3020" Or strCodTranstaccion = "3023" Or strCodTranstaccion = "3028" Or strCodTranstaccion = "3024" Or strCodTranstaccion = "3001" Or strCodTranstaccion = "3028" Or strCodTranstaccion = "3002" Or strCodTranstaccion = "3062" Or strCodTranstaccion = "3003" _
            Or strCodTranstaccion = "3021" Or strCodTranstaccion = "3029" Or strCodTranstaccion = "3025" Or strCodTranstaccion = "3026" Or strCodTranstaccion = "3004" Or strCodTranstaccion = "3022" Or strCodTranstaccion = "3027" Or strCodTranstaccion = "3102" Or strCodTranstaccion = "3103" Or strCodTranstaccion = "3104" _
            Or strCodTranstaccion = "3928" Or strCodTranstaccion = "8001" Or strCodTranstaccion = "8002" Or strCodTranstaccion = "8004" Or strCodTranstaccion = "8020" Or strCodTranstaccion = "8026" Or strCodTranstaccion = "8022" Or strCodTranstaccion = "8028" Or strCodTranstaccion = "8023" Or strCodTranstaccion = "8024" Or strCodTranstaccion = "8102" Or strCodTranstaccion = "8106" _
            Or strCodTranstaccion = "8062" Or strCodTranstaccion = "8023" Or strCodTranstaccion = "8005" Then
                ' Long list of codes handed as a whole to tranDrameVan; some codes appear twice in
                ' the condition, which does not change the result.
                Return wsDrameVan.tranDrameVan(xml)

            ElseIf strCodTranstaccion = "107" Or strCodTranstaccion = "1107" Then
                ' The abastos handler gets the transaction code as a second argument so it can
                ' tell 107 from 1107.
                Return wsAbastos.abastos(xml, xmlDocument.ChildNodes(1).Attributes("code").InnerText)

            ElseIf strCodTranstaccion = "816" Then 'JALLERIA. SE ACTIVA EL 20090820
                ' Same reversal, payment and query convention as Eegsa, but a query needs an empty
                ' VALIDACION; the payment type comes from the TIPO-PAGO element.
                If node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                    Return wsJalleria.ReversionJalleria(xml, node1("TIPO-PAGO").innerText)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsJalleria.PagoJalleria(xml, node1("TIPO-PAGO").innerText)
                ElseIf node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsJalleria.ConsultaJalleria(xml, node1("TIPO-PAGO").innerText)
                End If

            ElseIf strCodTranstaccion = "933" Then
                ' Code 933 asks the remittance insurance module for a certificate.
                Return wsSegurosRem.CertificadoSeguroRemesas(xml)

            ElseIf strCodTranstaccion = "953" Then
                'pago de Giros y transferencias Wester Unión 35263
                If node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    ' Only VALIDACION "S" with SECUENCIA "0" registers a payment; every other
                    ' combination, including a plain query, is sent as an "EXTORNO" reversal.
                    Return wsSegurosRem.RegistroRemesaWesternUnion(xml, "PAGO")
                Else
                    Return wsSegurosRem.RegistroRemesaWesternUnion(xml, "EXTORNO")
                End If

            ElseIf strCodTranstaccion = "8000" Then
                ' Code 8000 is answered locally with a success reply (return code "0", flag "S")
                ' without calling any other service.
                jTellerCommon.addJTellerNodes(xmlDocument, "0", "", "S", "0")
                Return xmlDocument.InnerXml

            ElseIf strCodTranstaccion = "818" Then
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    ' Card 818 in quetzales: query, payment or reversal by the usual VALIDACION
                    ' and SECUENCIA rules; VALIDACION "N" with "0" matches none and reaches the
                    ' generic reply.
                    Return wsTarjetaOccidente.Consulta(xml, wsTarjetaOccidente.Moneda.Quetzales)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsTarjetaOccidente.Pago(xml, wsTarjetaOccidente.Moneda.Quetzales)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                    Return wsTarjetaOccidente.Reversion(xml, wsTarjetaOccidente.Moneda.Quetzales)
                End If

            ElseIf strCodTranstaccion = "1818" Then
                ' Code 1818 mirrors 818 with the dollar currency.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsTarjetaOccidente.Consulta(xml, wsTarjetaOccidente.Moneda.Dolares)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsTarjetaOccidente.Pago(xml, wsTarjetaOccidente.Moneda.Dolares)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                    Return wsTarjetaOccidente.Reversion(xml, wsTarjetaOccidente.Moneda.Dolares)
                End If

            ElseIf strCodTranstaccion = "959" Or strCodTranstaccion = "961" Then
                ' Codes 959 and 961 use the VISA interface as extra financing in quetzales.
                Return wsVISA.WSInterfazTarjetaVISA(xml, wsVISA.VMoneda.Quetzales, wsVISA.TipoTransaccion.extrafinanciamiento)

            ElseIf strCodTranstaccion = "1959" Or strCodTranstaccion = "1961" Then
                ' Dollar variants of the extra financing codes.
                Return wsVISA.WSInterfazTarjetaVISA(xml, wsVISA.VMoneda.Dolares, wsVISA.TipoTransaccion.extrafinanciamiento)

            ElseIf strCodTranstaccion = "935" Or strCodTranstaccion = "17" Then

                ' Only queries are handled for 935 and 17; payment or reversal combinations reach
                ' the generic invalid-transaction reply.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsTarjeta5B.ConsultaTarjeta5B(xml)
                End If

            ElseIf strCodTranstaccion = "106" Or strCodTranstaccion = "360" Then
                ' Codes 106 and 360 share one loan query call regardless of VALIDACION or
                ' SECUENCIA.
                Return wsPrestamos.ConsultaPrestamos(xml)

            ElseIf strCodTranstaccion = "110" Then
                ' Code 110 sends client data to the loan module, again without looking at the
                ' flags.
                Return wsPrestamos.IngresoDatosClientePrestamo(xml)

            ElseIf strCodTranstaccion = "937" Or strCodTranstaccion = "938" Or strCodTranstaccion = "939" Then
                ' Third-party payments for codes 937 to 939; the message is logged before any
                ' check.
                Dim obj As New PagoTALRERIO.PagoTercero

                common.writeToBULog(xml)

                ' The carnet check only runs when VALIDACION is not "S" and SECUENCIA is not "0".
                ' For example "" with "3" is checked, while any request with SECUENCIA "0" skips
                ' it and goes straight to ProcesarTransaccion.
                If Not (node1("VALIDACION").innerXml = "S") And Not (node1("SECUENCIA").innerXml = "0") Then
                    ' Both carnet fields are trimmed before comparing, so extra spaces do not
                    ' cause a mismatch, but differing case does.
                    If node1("CARNET").innerXml.Trim <> node1("CARNET2").innerXml.Trim Then
                        jTellerCommon.addJTellerNodes(xmlDocument, "1", "CARNET NO COINCIDE." & vbCrLf & "Favor verifique.", "N", "*")
                        Return xmlDocument.InnerXml
                    End If
                End If

                ' When the check passes or is skipped, the untouched stamped XML string goes to
                ' ProcesarTransaccion.
                Return obj.ProcesarTransaccion(xml)

            ElseIf strCodTranstaccion = "635" Or strCodTranstaccion = "636" Or strCodTranstaccion = "637" Or strCodTranstaccion = "638" Or strCodTranstaccion = "642" Or strCodTranstaccion = "1635" Or strCodTranstaccion = "1636" Or strCodTranstaccion = "1637" Or strCodTranstaccion = "1638" Or strCodTranstaccion = "1642" Then
                ' Transacciones utilizadas para el pago de impuestos a traves de una instruccion de pago vía el Sistema Financiero Nacional (SFN), para tarjetas MasterCard.
                Dim obj As New ConsultasLantano.PagosTALLETRA
                ' Tax payment codes for card instructions; the handler's string is returned as is.
                Dim strRetorno As String

                strRetorno = obj.ProcesarTransaccion(xml)

                Return strRetorno

            ElseIf strCodTranstaccion = "305" Then
                ' For 305 a first pass with VALIDACION empty or "N" and SECUENCIA "0" only sends a
                ' success reply with an instruction text; the real request is made on the "S"
                ' pass.
                If (node1("VALIDACION").innerXml = "" Or node1("VALIDACION").innerXml = "N") And node1("SECUENCIA").innerXml = "0" Then
                    jTellerCommon.addJTellerNodes(xmlDocument, "0", "", "S", "Para utilizar esta transacción presione F12")
                    Return xmlDocument.InnerXml
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    ' A fresh document is parsed from the stamped string so the vault function
                    ' works on its own copy and not on the document this method is still using.
                    Dim xmlDoc3 As New XmlDocument

                    xmlDoc3.XmlResolver = Nothing
                    xmlDoc3.LoadXml(xml)
                    ' Any other flag combination, such as a nonzero sequence, matches neither arm
                    ' and reaches the generic invalid-transaction reply.
                    Return CLS_FUNCIONES_BOBEDAS.FL_INSERTA_SOLICITUD_APERTURA(xmlDoc3)
                End If

            ElseIf strCodTranstaccion = "306" Then
                ' Code 306 follows the same two-pass pattern as 305 with a different notice text
                ' and the closing request function.
                If (node1("VALIDACION").innerXml = "" Or node1("VALIDACION").innerXml = "N") And node1("SECUENCIA").innerXml = "0" Then
                    jTellerCommon.addJTellerNodes(xmlDocument, "0", "", "S", "Esta opción no tiene consulta")
                    Return xmlDocument.InnerXml
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Dim xmlDoc3 As New XmlDocument

                    xmlDoc3.XmlResolver = Nothing
                    xmlDoc3.LoadXml(xml)
                    ' Closing requests get their own parsed copy of the stamped message, as in
                    ' 305.
                    Return CLS_FUNCIONES_BOBEDAS.FL_INSERTA_SOLICITUD_CIERRE(xmlDoc3)
                End If

            ElseIf strCodTranstaccion = "307" Then
                ' Code 307 differs from 305 in that only an empty VALIDACION gets the notice; "N"
                ' with "0" falls through to the generic reply.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    jTellerCommon.addJTellerNodes(xmlDocument, "0", "", "S", "Para utilizar esta transacción presione F12")
                    Return xmlDocument.InnerXml
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Dim xmlDoc3 As New XmlDocument

                    xmlDoc3.XmlResolver = Nothing
                    xmlDoc3.LoadXml(xml)
                    ' Password recovery receives a freshly parsed document, like the two branches
                    ' above.
                    Return CLS_FUNCIONES_BOBEDAS.RecuperaClave(xmlDoc3)
                End If

            ElseIf strCodTranstaccion = "964" Then
                ' Online LORLETIX payments: query, payment and reversal by the usual flag rules.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsLORLETIX.ConsultaPagoLORLETIX(xml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsLORLETIX.PagoLORLETIX(xml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                    Return wsLORLETIX.ReversaLORLETIX(xml)
                End If

            ElseIf strCodTranstaccion = "966" Then
                ' Code 966 uses the offline variants of the same three LORLETIX calls.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsLORLETIX.ConsultaPagoLORLETIX_Offline(xml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsLORLETIX.PagoLORLETIX_Offline(xml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                    Return wsLORLETIX.ReversaLORLETIX_Offline(xml)
                End If

            ElseIf strCodTranstaccion = "971" Or strCodTranstaccion = "975" Then
                ' The Western Union rate calculator is only called for a query; other flag
                ' combinations fall through to the generic reply.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Dim obj As New CalculadoraWU.Service1

                    ' The calculator reply is converted to String before returning it.
                    Return CType(obj.CalcularTasa(xml), String)
                End If

            ElseIf strCodTranstaccion = "973" Then
                ' Both an empty VALIDACION and "N" with sequence "0" go to the same shared
                ' clConsulta call; the instance created in each arm is not used for the call.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Dim objSolberex As New WSLasSolberex
                    Return WSLasSolberex.clConsulta(xml)
                ElseIf node1("VALIDACION").innerXml = "N" And node1("SECUENCIA").innerXml = "0" Then
                    Dim objSolberex As New WSLasSolberex
                    Return WSLasSolberex.clConsulta(xml)
                End If

            ElseIf strCodTranstaccion = "972" Then
                ' Transacciones para realizar el pago de la patente mercantil de la muni de meltario
                Dim xmlMUNIMIXCO As New XmlDocument
                ' The municipal patent handler takes a parsed document, so the stamped string is
                ' parsed again into a new document first.
                xmlMUNIMIXCO.XmlResolver = Nothing
                xmlMUNIMIXCO.LoadXml(xml)
                Dim objMM As New wsIusiMuniMeltario
                Return objMM.Transaccion(xmlMUNIMIXCO)

            ElseIf strCodTranstaccion = "820" Or strCodTranstaccion = "821" Then
                ' Jalleria again, for codes 820 and 821, reading TIPO-PAGO through innerXml
                ' instead of innerText as branch 816 does.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then

                    Dim objJalleria As New wsJalleria
                    Return wsJalleria.ConsultaJalleria(xml, node1("TIPO-PAGO").innerXml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Dim objJalleria As New wsJalleria
                    Return wsJalleria.PagoJalleria(xml, node1("TIPO-PAGO").innerXml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                    Dim objJalleria As New wsJalleria
                    Return wsJalleria.ReversionJalleria(xml, node1("TIPO-PAGO").innerXml)
                End If
            ElseIf strCodTranstaccion = "998" Then
                Dim objConsulta As New ConsultaMulta

                ' Code 998 goes to a ConsultaMulta instance regardless of flags.
                Return objConsulta.Consulta(xml)
            ElseIf strCodTranstaccion = "983" Or strCodTranstaccion = "987" Then
                ' Transacciones para EXVC Q
                Dim objWS As New wsAnticipoExtra

                ' Quetzal branch for codes 983 and 987: query, payment or reversal with the
                ' currency fixed to wsAdmEXVC.Monedas.Quetzales.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    ' Se realiza una consulta para obtener la deuda.
                    Return wsAnticipoExtra.ConsultaPago(xml, wsAdmEXVC.Monedas.Quetzales)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    ' Se realiza un pago a AdmEXVC
                    Return wsAnticipoExtra.PagoExtra(xml, wsAdmEXVC.Monedas.Quetzales)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                    ' Se realiza una reversion
                    Return wsAnticipoExtra.ReversaPago(xml, wsAdmEXVC.Monedas.Quetzales)
                End If

            ElseIf strCodTranstaccion = "1983" Then
                ' Transacciones para EXVC USD
                Dim objWS As New wsAnticipoExtra

                ' Code 1983 repeats the same three calls with the dollar currency.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    ' Se realiza una consulta para obtener la deuda.
                    Return wsAnticipoExtra.ConsultaPago(xml, wsAdmEXVC.Monedas.Dolares)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    ' Se realiza un pago a AdmEXVC
                    Return wsAnticipoExtra.PagoExtra(xml, wsAdmEXVC.Monedas.Dolares)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                    ' Se realiza una reversion
                    Return wsAnticipoExtra.ReversaPago(xml, wsAdmEXVC.Monedas.Dolares)
                End If

            ElseIf strCodTranstaccion = "984" Or strCodTranstaccion = "985" Then
                ' Transacciones para leer la deuda de una poliza y hacer el posterior aviso en SAICOPER
                Dim objAseguradora As New wsAseguradora
                ' Codes 984 and 985 are sent to the shared AseguradoraPrincipal method of
                ' wsAseguradora and its reply is returned directly.
                Dim strResultadoAsegurdora As String

                strResultadoAsegurdora = wsAseguradora.AseguradoraPrincipal(xml)
                Return strResultadoAsegurdora

            ElseIf strCodTranstaccion = "150" Or strCodTranstaccion = "160" Or strCodTranstaccion = "85" Or strCodTranstaccion = "151" Or strCodTranstaccion = "167" Or strCodTranstaccion = "168" Or strCodTranstaccion = "169" Or strCodTranstaccion = "185" Then
                ' Maximo dolar
                Dim objMaximo As New wsMaximoDolar
                ' Eight codes share the shared wsMaximoDolar.Transaccion call; the instance made
                ' above is not what handles the call.
                Dim strRta As String

                strRta = wsMaximoDolar.Transaccion(xml)
                Return strRta

            ElseIf strCodTranstaccion = "801" Then
                ' Banco JALRAVO Iberoamericano
                Dim objJALRAVO As New wsJALRAVO
                ' Code 801 is handled by one instance method regardless of flags.
                Return objJALRAVO.Transaccion(xml)

            ElseIf strCodTranstaccion = "940" Then
                'pago multas municipales total
                Dim objMultas As New wsMultasTotal
                ' Code 940 looks fines up by plate using the CODIGO-DE-PLACA and NO.-DE-PLACA
                ' elements, both trimmed.
                Dim strTipoPlaca As String
                Dim strNoPlaca As String
                Dim strRta As String
                strTipoPlaca = node1("CODIGO-DE-PLACA").innerXml.Trim
                strNoPlaca = node1("NO.-DE-PLACA").innerXml.Trim
                ' The plate code from the teller is first turned into a plate name by
                ' jTellerCommon.plateNameFromType, unlike the ConsultaMultas web method, which
                ' passes its plate type unchanged.
                strRta = objMultas.ObtieneMultasXPlaca(jTellerCommon.plateNameFromType(strTipoPlaca), strNoPlaca) 'se agregan 2 campos la placa y codigo de placa para JTELLER
                ' The fine listing is returned inside the request document as the last argument of
                ' the reply nodes, with return code "0", instead of as a raw string.
                jTellerCommon.addJTellerNodes(xmlDocument, "0", "", "N", strRta)
                Return xmlDocument.InnerXml

            ElseIf strCodTranstaccion = "993" Then
                ' Cuenta por cobrar para BELGA
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    ' Account-receivable codes from here on only handle queries; a payment or
                    ' reversal combination reaches the generic invalid-transaction reply.
                    Return wsCxCA_ConsultaPrevia.ConsultaBelga(xml)
                End If

            ElseIf strCodTranstaccion = "968" Then
                ' Cuenta por cobrar para COSMETICA
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.ConsultaCosmetica(xml)
                End If

            ElseIf strCodTranstaccion = "334" Then
                ' Cuenta por cobrar para ENA
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.ColegioENA(xml)
                End If

            ElseIf strCodTranstaccion = "350" Then
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.FncConsultaUnaVidaFeliz(xml)
                End If
                ' Delegacion Seguros para CARRERA COBAN
            ElseIf strCodTranstaccion = "351" AndAlso node1("VALIDACION").innerXml = "" AndAlso node1("SECUENCIA").innerXml = "0" Then
                ' This repeated check always passes here, since the ElseIf already required the
                ' same values.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.FncConsultaCarreraCoban(xml)
                End If
                ' Delegacion Seguros para COLEGIO MIXTO BRESSANI
            ElseIf strCodTranstaccion = "996" Then
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.FncConsutalBressani(xml)
                End If
                ' Delegacion Seguros para INSTITUTO TURISMO Y AVIACION
            ElseIf strCodTranstaccion = "356" Then
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.FncConsultaInstiTurisoAviacion(xml)
                End If
                ' Delegacion Seguros para SERVICIOS INNOVADORES
            ElseIf strCodTranstaccion = "357" Then
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.ServiciosInnovadores(xml)
                End If

            ElseIf strCodTranstaccion = "368" Then
                ' Cuenta por cobrar para el Club Campestre La Montaña de Xela
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.ClubCampestreLaMontania(xml)
                End If
            ElseIf strCodTranstaccion = "369" Then
                ' Cuenta por cobrar para Fiancieara San Miguel, S.A.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.FinacieraSanMiguel(xml)
                End If

            ElseIf strCodTranstaccion = "370" Then
                ' Cuenta por cobrar para Arrendamientos San Miguel de Xela
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.ArrendamientosSanMiguel(xml)
                End If

            ElseIf strCodTranstaccion = "371" Then
                ' Cuenta por cobrar para Colegio Montano-Otros Servicios
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.ColegioMontanoOtrosServicios(xml)
                End If
            ElseIf strCodTranstaccion = "372" Then
                ' Cuenta por cobrar para Colegio Montano-Colegiaturas
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.ColegioMontanoColegiatura(xml)
                End If
            ElseIf strCodTranstaccion = "376" Then
                ' Cuenta por cobrar para COLEGIO MIXTO IMPERIAL
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.ColegioMixtoImperial(xml)
                End If
            ElseIf strCodTranstaccion = "335" Then
                ' Cuenta por cobrar para Conjunto ServiRod sus servicios
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.ConsultaRoble(xml)
                End If
            ElseIf strCodTranstaccion = "22" Then
                ' Posteo de saldo negativo de cuenta de ahorro
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    ' Code 22 passes a mode string, "Consulta" for the query pass and "Pago" for
                    ' the payment pass, to one VerificaPosteos method.
                    Return wsPosteoAH.VerificaPosteos(xml, "Consulta")
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsPosteoAH.VerificaPosteos(xml, "Pago")
                End If

            ElseIf strCodTranstaccion = "329" Then
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    ' Code 329 creates a new Syvodex client per call for query, payment or
                    ' reversal.
                    Dim objSyvodex As New wsSyvodex.Syvodex
                    Return objSyvodex.ConsultaSyvodex(xml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Dim objSyvodex As New wsSyvodex.Syvodex
                    Return objSyvodex.PagoSyvodex(xml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                    Dim objSyvodex As New wsSyvodex.Syvodex
                    Return objSyvodex.ReversaSyvodex(xml)
                End If
            ElseIf strCodTranstaccion = "174" Then 'DECLARA GUATE
                ' Logica para realizar la consulta de pago de impuestos DECLARAGUATE
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    ' Code 174 handles only query and payment; a reversal combination falls
                    ' through to the generic reply.
                    Return wsDeclaraGuate.ConsultaDeclaraGuate(xml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsDeclaraGuate.PagoDeclaraGuate(xml)
                End If
            ElseIf strCodTranstaccion = "344" Then
                ' Codes 344 to 349 all call Ejecutar with their own code as the first argument, so
                ' one client method serves the six transactions.
                Dim objLORLETIX As New WebServiceLORLETIX.LORLETIX_mod
                Return objLORLETIX.Ejecutar("344", xml)
            ElseIf strCodTranstaccion = "347" Then
                Dim objLORLETIX As New WebServiceLORLETIX.LORLETIX_mod
                Return objLORLETIX.Ejecutar("347", xml)
            ElseIf strCodTranstaccion = "346" Then
                Dim objLORLETIX As New WebServiceLORLETIX.LORLETIX_mod
                Return objLORLETIX.Ejecutar("346", xml)
            ElseIf strCodTranstaccion = "349" Then
                Dim objLORLETIX As New WebServiceLORLETIX.LORLETIX_mod
                Return objLORLETIX.Ejecutar("349", xml)
            ElseIf strCodTranstaccion = "345" Then
                Dim objLORLETIX As New WebServiceLORLETIX.LORLETIX_mod
                Return objLORLETIX.Ejecutar("345", xml)
            ElseIf strCodTranstaccion = "348" Then
                Dim objLORLETIX As New WebServiceLORLETIX.LORLETIX_mod
                Return objLORLETIX.Ejecutar("348", xml)

                'arranque de union aldezo
            ElseIf strCodTranstaccion = "183" Then ' Union Aldezo
                ' Code 183 follows the usual query, payment and reversal split with a new client
                ' per call.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Dim objUFENOSA As New wsUAldezo.wsUnionAldezo
                    Return objUFENOSA.realizarConsulta(xml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Dim objUFEnosa As New wsUAldezo.wsUnionAldezo
                    Return objUFEnosa.realizaPago(xml)
                ElseIf (node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0") Then
                    Dim objUFEnosa As New wsUAldezo.wsUnionAldezo
                    Return objUFEnosa.realizaReversion(xml)
                End If

                'fin de union aldezo
                'TIGO CERO
            ElseIf strCodTranstaccion = "343" Then
                ' Request and reply are both logged for code 343.
                common.writeToBULog(xml)
                Dim xmlrsp As String = ""
                Dim objTigo As New wsTIGOv2.ServiciosTIGO
                ' A query pass sends nothing to the Tigo service and returns the empty string;
                ' only VALIDACION "S" with SECUENCIA "0" sends a top-up, and other combinations
                ' also return "".
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    'consulta
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    'Ingreso
                    xmlrsp = objTigo.IngresaRecarga(xml)
                End If
                common.writeToBULog(xmlrsp)
                Return xmlrsp

                'inicio cash wu
            ElseIf strCodTranstaccion = "353" Or strCodTranstaccion = "358" Then
                ' Codes 353 and 358 query or send a cash transfer; there is no reversal path, so
                ' other combinations reach the generic reply.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Dim objCalcularWu As New wsCalcularWU.CalcularWu
                    'consulta
                    Return objCalcularWu.ConsultaPrevia_Envio(xml)

                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Dim objCalcularWu As New wsCalcularWU.CalcularWu
                    'ingreso
                    Return objCalcularWu.Pago_Envio(xml)

                End If

            ElseIf strCodTranstaccion = "352" Then
                ' Code 352 uses the pay-out counterparts of the same calculator service.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    Dim objCalcularWu As New wsCalcularWU.CalcularWu
                    'consulta
                    Return objCalcularWu.ConsultaPrevia_Pay(xml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Dim objCalcularWu As New wsCalcularWU.CalcularWu
                    'ingreso
                    Return objCalcularWu.Pago_Pay(xml)
                End If
                'fin cash wu

            ElseIf strCodTranstaccion = "359" Then

                ' Code 359 splits into query, debit card payment and reversal by the usual rules.
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    ' Se realiza una consulta previa
                    Dim objChepe As New wsCallaDex.Service
                    Return objChepe.RealizarConsulta(xml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    ' Se realiza el pago con tarjeta de debito
                    Dim objChepe As New wsCallaDex.Service
                    Return objChepe.RealizaPago(xml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                    ' Se realiza la reversion
                    Dim objChepe As New wsCallaDex.Service
                    Return objChepe.RealizaReversion(xml)
                End If

                ' INICIO 888 WU
            ElseIf strCodTranstaccion = "888" Or strCodTranstaccion = "889" Then
                ' Codes 888 and 889 log both the request and the reply around one
                ' ProcesaTransaccion call.
                common.writeToBULog(xml)
                Dim obj As New wsCarreraCobanTC.ProcesaTran
                Dim str As String
                str = obj.ProcesaTransaccion(xml)
                common.writeToBULog(str)
                Return str
                ' FIN 888 WU
                ' CC - CIA - TRA - TIPO ACCION - MONTO -
            ElseIf strCodTranstaccion = "361" Or strCodTranstaccion = "362" Or strCodTranstaccion = "363" Or strCodTranstaccion = "364" Or strCodTranstaccion = "365" Or strCodTranstaccion = "366" Or strCodTranstaccion = "367" Then
                ' Cuenta por cobrar para CAPITALEASE
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    ' Seven account-receivable codes share the AltaMira query call.
                    Return wsCxCA_ConsultaPrevia.AltaMira(xml)
                End If

            ElseIf strCodTranstaccion = "6001" Then
                ' Code 6001 is the only one here that calls its lookup on the "S" pass with
                ' sequence "0", not on the empty-VALIDACION pass.
                If node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    Return wsCxCA_ConsultaPrevia.ConsultaCliente_DPI(xml)
                End If

            ElseIf strCodTranstaccion = "375" Then
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    ' Code 375 handles only the query pass.
                    Return wsCxCA_ConsultaPrevia.Financiara_Credicorp(xml)
                End If

            ElseIf strCodTranstaccion = "373" Or strCodTranstaccion = "1373" Or strCodTranstaccion = "374" Or strCodTranstaccion = "1374" Then
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    ' The code picks two extra arguments: the letter selects the product ("S" or
                    ' "P") and the digit the currency, "0" for the three-digit codes and "1" for
                    ' the 1-prefixed ones. For example 1374 calls Parques_y_Siempre(xml, "P",
                    ' "1").
                    Select Case xmlDocument.ChildNodes(1).Attributes("code").InnerText
                        Case "373"  ' MM Cáncer
                            Return wsCxCA_ConsultaPrevia.Parques_y_Siempre(xml, "S", "0")
                        Case "1373" 'US Cáncer
                            Return wsCxCA_ConsultaPrevia.Parques_y_Siempre(xml, "S", "1")
                        Case "374"  'MM Parkland
                            Return wsCxCA_ConsultaPrevia.Parques_y_Siempre(xml, "P", "0")
                        Case "1374" 'US Parkland
                            Return wsCxCA_ConsultaPrevia.Parques_y_Siempre(xml, "P", "1")
                    End Select

                End If

            ElseIf strCodTranstaccion = "378" Then
                If node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    ' Code 378 handles only the query pass.
                    Return wsCxCA_ConsultaPrevia.HidroSoluciones(xml)
                End If

                'Transacciones para Qualalia
            ElseIf strCodTranstaccion = "825" Then
                ' CoopBanco
                Dim objCOMP As New wsQualalia.wsQualalia
                ' Code 825 forwards the stamped XML as a whole to another XMLIn service and
                ' returns its reply.
                Return objCOMP.XMLIn(xml)

            ElseIf strCodTranstaccion = "826" Then
                ' Telefonica corporativo y residencial 103
                Dim telefono As String
                ' Code 826 is the counterpart of 805: here only numbers starting with "1" are
                ' accepted.
                telefono = node1("QN08-NO.-DE-TELEFONO").innerXml
                If Mid(telefono, 1, 1) <> "1" Then
                    node1("NOMBRE").innerXml = " "

                    jTellerCommon.addJTellerNodes(xmlDocument, 1, "NUMERO NO VALIDO PARA ESTA TRANSACCION", "N", "0")

                    Return xmlDocument.InnerXml
                Else
                    If node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                        Dim WSTIGO As New wsTigoPostPago.Service1
                        ' The cause is always 85 for this code instead of being read from a CAUSA
                        ' element as in 805.
                        Return WSTIGO.FncReversaTigoPostPagoXML(xml, 85)
                    ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                        Dim WSTIGO As New wsTigoPostPago.Service1
                        Return WSTIGO.FncPagoTigoPostPagoXML(xml, 85)
                    ElseIf node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                        Dim WSTIGO As New wsTigoPostPago.Service1
                        Dim sRta As String = ""
                        'Cuando se utiliza la transacción 826 "Servicios Varios" en la consulta para Telefonia Corporativo,
                        'el texto "Telefono: " se reemplaza por "Servicio:"
                        sRta = WSTIGO.FncConsultaTigoPostPagoXML(xml, 85).Replace("Telefono:", "Servicio:")
                        Return sRta
                    End If
                End If

            ElseIf strCodTranstaccion = "377" Or strCodTranstaccion = "379" Or strCodTranstaccion = "380" Or strCodTranstaccion = "381" Or strCodTranstaccion = "382" Or strCodTranstaccion = "382" Or strCodTranstaccion = "351" Then
                'transacciones para los clientes de delegacion seguros
                If node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml <> "0" Then
                    ' Delegation insurance codes, including 351 when it is not a query, use one
                    ' Service1 client for reversal, payment or query.
                    Dim objDelegacion As New wsSports.Service1
                    Return objDelegacion.Reversa(xml)
                ElseIf node1("VALIDACION").innerXml = "S" And node1("SECUENCIA").innerXml = "0" Then
                    'primer tx PAGO
                    Dim objDelegacion As New wsSports.Service1
                    Return objDelegacion.Pago(xml)
                ElseIf node1("VALIDACION").innerXml = "" And node1("SECUENCIA").innerXml = "0" Then
                    'primer tx CONSULTA
                    Dim objDelegacion As New wsSports.Service1
                    Dim _strRta As String = ""
                    _strRta = objDelegacion.Consulta(xml)
                    Return _strRta
                End If
            Else
                ' Transaccion Generica para ESB
                Dim strExisteESB As String = System.Configuration.ConfigurationSettings.AppSettings.Get("ExisteESB")
                Dim arrTX() As String

                ' For example ExisteESB "500;501" with code "501" sends the message to
                ' wsBAMESB01.TransaccionESB; list entries are not trimmed, so "500; 501" would not
                ' match "501".
                arrTX = strExisteESB.Split(CChar(";"))
                Dim blnExisteTX As Boolean = False

                ' The loop returns on the first match, so the flag below is only reached while it
                ' is still False.
                For Each tx As String In arrTX
                    If xmlDocument.ChildNodes(1).Attributes("code").InnerText = tx Then
                        blnExisteTX = True
                        Return wsBAMESB01.TransaccionESB(xml)
                    End If
                Next

                ' Codes absent from the list get the same invalid-transaction reply as the
                ' fall-through below.
                If blnExisteTX = False Then
                    jTellerCommon.addJTellerNodes(xmlDocument, "1", "Transacción no válida para llamar al web service", "N", "0")
                    Return xmlDocument.InnerXml
                End If
            End If
            ' Reached when a branch matched its code but none of its inner conditions returned,
            ' such as a query for a payment-only code; the reply uses return code "1".
            jTellerCommon.addJTellerNodes(xmlDocument, "1", "Transacción no válida para llamar al web service", "N", "0")
            strResult = xmlDocument.InnerXml
            node1 = Nothing
        Catch ex As Exception
            ' Error replies are attached to the root element, or to a new "error" element when
            ' LoadXml failed and the document is still empty.
            Dim nodeError As XmlNode = xmlDocument.DocumentElement
            If nodeError Is Nothing Then nodeError = xmlDocument.AppendChild(xmlDocument.CreateElement("error"))
            Dim strCodError As String = ""
            ' The code attribute is read only when present, so an error from a document without it
            ' still produces a reply.
            If Not nodeError.Attributes("code") Is Nothing Then strCodError = nodeError.Attributes("code").InnerText
            ' Only failures on the VISA payment codes 815, 819, 1815 and 1819 get an extra log
            ' line with the stack trace and request.
            If strCodError = "815" Or strCodError = "819" Or strCodError = "1815" Or strCodError = "1819" Then
                common.writeToBULog("ERROR EN TARJETA TALLETRA|" & ex.Message & "|" & ex.StackTrace & "|" & xml)
            End If
            Dim objError As XmlElement
            ' A retorno element with value "1" marks the reply as failed, as addJTellerNodes does
            ' with its "1" code.
            objError = xmlDocument.CreateElement("retorno")
            objError.InnerText = "1"
            nodeError.AppendChild(objError)
            objError = xmlDocument.CreateElement("texto_error")
            ' The text joins the exception message with strResult; a Nothing strResult is
            ' concatenated as an empty string.
            objError.InnerText = "<![CDATA[Proviene de XMLIn" & ex.Message & "  *  " & strResult & "]]>"
            nodeError.AppendChild(objError)
            ' OuterXml is used so the whole document, with the new error elements under the root,
            ' becomes the reply.
            strResult = xmlDocument.OuterXml

        Finally
            ' Only the local reference is cleared; strResult already holds the reply text, so the
            ' return below is unaffected.
            xmlDocument = Nothing
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Public but not a web method, so it is callable from code only; it returns the current date
    ''' and time in the server's default culture format.
    ''' </summary>
    Public Function consTime() As String
        Return Date.Now.ToString
    End Function

    ''' <summary>
    ''' Builds the current time as HH:mm:ss with each part padded to two digits, so 9 hours, 5
    ''' minutes and 3 seconds gives "09:05:03".
    ''' </summary>
    Private Shared Function getTime() As String
        Dim x(4) As String
        x(0) = Now.Hour.ToString.PadLeft(2, CChar("0"))
        x(1) = ":"
        x(2) = Now.Minute.ToString.PadLeft(2, CChar("0"))
        x(3) = ":"
        x(4) = Now.Second.ToString.PadLeft(2, CChar("0"))
        Return String.Concat(x)
    End Function

    ''' <summary>
    ''' Fine lookup by plate for direct callers: TipoPlaca goes to ObtieneMultasXPlaca unchanged,
    ''' unlike the 940 branch of XMLIn, which first maps the teller's plate code to a name.
    ''' </summary>
    <WebMethod()> _
    Public Function ConsultaMultas(ByVal TipoPlaca As String, ByVal NoPlaca As String) As String
        Dim objMultas As New wsMultasTotal
        Dim strRta As String
        ' The raw listing string is returned, not wrapped in reply nodes, and any exception
        ' reaches the caller as a SOAP fault.
        strRta = objMultas.ObtieneMultasXPlaca(TipoPlaca, NoPlaca)
        Return strRta
    End Function


End Class
