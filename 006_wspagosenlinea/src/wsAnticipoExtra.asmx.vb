Imports System.Web.Services
Imports wspagosenlinea.wsAdmEXVC

''' <summary>
''' Web service that prices, applies and reverses advance payments of extra-financing on a card.
''' Each web method parses the request XML, reads fields from the document's second child node and
''' calls the matching PagosanticipadosEXVC operation. It writes the results back into that same
''' node and appends a status through jTellerCommon.addJTellerNodes, then returns the whole document
''' as a string. Every error path reports in the document instead of throwing.
''' </summary>
Public Class wsAnticipoExtra

#Region " Web Services Designer Generated Code "

    Public Sub New()
        MyBase.New()

    End Sub

#End Region

    ''' <summary>
    ''' Shared by all three web methods and passed on every PagosanticipadosEXVC call.
    ''' </summary>
    Private Shared Licencia As String = "<LICENCIA>"

    ''' <summary>
    ''' Quotes an advance payment without applying it, filling the capital, surcharge, total,
    ''' installment count and next-payment date into the request node for a later PagoExtra call.
    ''' </summary>
    <WebMethod()> Public Shared Function ConsultaPago(ByVal XMLIn As String, ByVal Moneda As wsAdmEXVC.Monedas) As String
        Dim doc As New Xml.XmlDocument
        Dim resp As RespuestaExtra
        Dim str As String
        Dim CobraCargo As CobraRecargo
        Dim CorreFechas As CorreFechas
        Dim TipoPago As TipoPagoExtra
        Dim nodoxml As Xml.XmlNode
        Dim NoTarjeta01 As String
        Dim coTipoPago As String
        Dim numcuota01 As String
        Dim numcuota02 As String
        Dim Cargorecargo01 As String
        Dim CorreFecha01 As String

        Try
            doc.LoadXml(XMLIn)
            ' Index 1 skips the first child, usually the XML declaration, so the data element must
            ' be the second child. If it is absent, Item returns Nothing and the next line throws
            ' into the Catch below.
            nodoxml = doc.ChildNodes.Item(1)
            ' A missing element makes Item return Nothing, and reading InnerXml then throws, so
            ' every field read here is effectively required.
            NoTarjeta01 = nodoxml.Item("QN16-NO.-TARJETA").InnerXml
            numcuota01 = nodoxml.Item("NUMERO-AUTORIZACION").InnerXml
            numcuota02 = nodoxml.Item("CONFIRMACION-NUMERO-AUTORIZACION").InnerXml
            ' Plain string comparison, so "0123" and "123", or a trailing space, count as a
            ' mismatch.
            If numcuota01 <> numcuota02 Then
                str = String.Format("NUMERO DE AUTORIZACION NO ES IGUAL A SU CONFIRMACION")
                jTellerCommon.addJTellerNodes(doc, 1, str, "N")
                Return doc.OuterXml
            End If
            Dim numcuota03 As String
            numcuota03 = nodoxml.Item("NO.-DE-CUOTAS-TOTAL").InnerXml
            coTipoPago = nodoxml.Item("TIPO-PAGO-TC").InnerXml
            ' Only the exact text "0" is rejected for a partial payment, so "00" or an empty count
            ' passes. A code other than "1" or "2" leaves TipoPago at its enum zero value.
            If coTipoPago = "1" And numcuota03 = "0" Then
                str = String.Format("PARA TIPO DE PAGO PARCIAL DEBE ENVIAR NUMERO DE CUOTAS A PAGAR")
                jTellerCommon.addJTellerNodes(doc, 1, str, "N")
                Return doc.OuterXml
            Else
                Select Case coTipoPago
                    Case "1"
                        TipoPago = TipoPagoExtra.Parcial
                    Case "2"
                        TipoPago = TipoPagoExtra.Total
                End Select
            End If
            Cargorecargo01 = nodoxml.Item("COBRA-CARGO-TC").InnerXml
            ' Any value other than "S" or "N" leaves CobraCargo at its enum zero value. The same
            ' holds for CorreFechas below.
            Select Case Cargorecargo01
                Case "S"
                    CobraCargo = CobraRecargo.SI
                Case "N"
                    CobraCargo = CobraRecargo.NO
            End Select

            CorreFecha01 = nodoxml.Item("CORRE-FECHAS").InnerXml
            Select Case CorreFecha01
                Case "S"
                    CorreFechas = CorreFechas.SI
                Case "N"
                    CorreFechas = CorreFechas.NO
            End Select

            Dim wsExtra As New PagosanticipadosEXVC()

            resp = wsExtra.ConsultaExtrafinanciamiento(NoTarjeta01, Moneda, numcuota01, TipoPago, numcuota03, CobraCargo, Licencia)

            ' A CodigoRes of zero is the only success case. Any other code reports the service's
            ' Descripcion.
            If resp.CodigoRes = 0 Then
                ' Builds a CRLF-separated message. The n2 format follows the current culture, so
                ' under en-US a capital of 1234.5 shows as "1,234.50".
                str = "Detalle pago anticipado de extrafinanciamiento:" & Chr(13) & Chr(10)
                str += String.Format("Valor capital : {0:n2}{1}", resp.Extra.MontoPago, Chr(13) & Chr(10))
                str += String.Format("Valor recargo : {0:n2}{1}", resp.Extra.ValorRecargo, Chr(13) & Chr(10))
                str += String.Format("Valor total   : {0:n2}", resp.Extra.ValorRecargo + resp.Extra.MontoPago)
                ' Only the date-rolling case adds the next-charge line to the message. Both cases
                ' fill FECHA-PROXIMA-PAGO, each from its own date field of the response.
                If CorreFechas = CorreFechas.SI Then
                    str += Chr(13) & Chr(10)
                    str += String.Format("Proximo cobro : {0}", resp.Extra.FechaReinicioCFechas)
                    nodoxml.Item("FECHA-PROXIMA-PAGO").InnerXml = resp.Extra.FechaReinicioCFechas
                Else
                    nodoxml.Item("FECHA-PROXIMA-PAGO").InnerXml = resp.Extra.FechaReinicioSFechas
                End If

                nodoxml.Item("QN10-CAPITAL").InnerXml = resp.Extra.MontoPago
                nodoxml.Item("CARGO-TOTAL").InnerXml = resp.Extra.ValorRecargo
                nodoxml.Item("TOTAL-CUOTAS-WS").InnerXml = numcuota03
                ' Holds the same sum as the displayed total. For example, a capital of 1000 and a
                ' surcharge of 25.5 give 1025.5.
                nodoxml.Item("QN10-TOTAL-A-PAGAR").InnerXml = resp.Extra.MontoPago + resp.Extra.ValorRecargo
                ' Blanks the document number, since a quote produces no payment document.
                nodoxml.Item("DOCUMENTO").InnerXml = " "

                jTellerCommon.addJTellerNodes(doc, 0, "0", "S", str)
            Else
                str = String.Format("ERROR EN LA CONSULTA{0}MENSAJE: {1}", Chr(13) & Chr(10), resp.Descripcion)
                jTellerCommon.addJTellerNodes(doc, 1, str, "N")
            End If
        Catch ex As Exception
            str = String.Format("ERROR EN LA CONSULTA{0}MENSAJE: {1}", Chr(13) & Chr(10), ex.Message)
            jTellerCommon.addJTellerNodes(doc, 1, str, "N")
        End Try
        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Applies the advance payment. After the same checks as ConsultaPago, it asks the database how
    ''' to treat this card and authorization, then decides by payment instrument whether to call
    ''' AnticipoPago01.
    ''' </summary>
    <WebMethod()> Public Shared Function PagoExtra(ByVal XMLIn As String, ByVal Moneda As wsAdmEXVC.Monedas) As String
        Dim doc As New Xml.XmlDocument
        Dim respuesta() As DatosRespuesta
        Dim str As String
        Dim buser As Integer
        Dim bsucur As String
        Dim CobraCargo As CobraRecargo
        Dim CorreFechas As CorreFechas
        Dim TipoPago As TipoPagoExtra
        Dim nodoxml As Xml.XmlNode
        Dim NoTarjeta01 As String
        Dim Efectivo01 As String
        Dim coTipoPago As String
        Dim Bcheque01 As String
        Dim Bcheque02 As String
        Dim Bcheque03 As String
        Dim numcuota01 As String
        Dim numcuota02 As String
        Dim Cargorecargo01 As String
        Dim CorreFecha01 As String

        Try
            doc.LoadXml(XMLIn)
            nodoxml = doc.ChildNodes.Item(1)
            NoTarjeta01 = nodoxml.Item("QN16-NO.-TARJETA").InnerXml
            numcuota01 = nodoxml.Item("NUMERO-AUTORIZACION").InnerXml
            numcuota02 = nodoxml.Item("CONFIRMACION-NUMERO-AUTORIZACION").InnerXml
            If numcuota01 <> numcuota02 Then
                str = String.Format("NUMERO DE AUTORIZACION NO ES IGUAL A SU CONFIRMACION")
                jTellerCommon.addJTellerNodes(doc, 1, str, "N")
                Return doc.OuterXml
            End If
            Dim numcuota03 As String
            numcuota03 = nodoxml.Item("NO.-DE-CUOTAS-TOTAL").InnerXml
            coTipoPago = nodoxml.Item("TIPO-PAGO-TC").InnerXml
            If coTipoPago = "1" And numcuota03 = "0" Then
                str = String.Format("PARA TIPO DE PAGO PARCIAL DEBE ENVIAR NUMERO DE CUOTAS A PAGAR")
                jTellerCommon.addJTellerNodes(doc, 1, str, "N")
                Return doc.OuterXml
            Else
                Select Case coTipoPago
                    Case "1"
                        TipoPago = TipoPagoExtra.Parcial
                    Case "2"
                        TipoPago = TipoPagoExtra.Total
                End Select
            End If
            Cargorecargo01 = nodoxml.Item("COBRA-CARGO-TC").InnerXml
            Select Case Cargorecargo01
                Case "S"
                    CobraCargo = CobraRecargo.SI
                Case "N"
                    CobraCargo = CobraRecargo.NO
            End Select

            CorreFecha01 = nodoxml.Item("CORRE-FECHAS").InnerXml
            Select Case CorreFecha01
                Case "S"
                    CorreFechas = CorreFechas.SI
                Case "N"
                    CorreFechas = CorreFechas.NO
            End Select
            Efectivo01 = nodoxml.Item("EFECTIVO").InnerXml
            ' Cheque amounts are trimmed, while the cash amount is passed as received.
            Bcheque01 = Trim(nodoxml.Item("CHEQUE-PROPIO").InnerXml)
            Bcheque02 = Trim(nodoxml.Item("CHEQUES-O-BANCOS").InnerXml)
            Bcheque03 = Trim(nodoxml.Item("CHEQUES-DEL-EXTERIOR").InnerXml)
            ' Teller and branch are taken by attribute position, not name. A non-numeric first
            ' attribute fails the implicit Integer conversion and lands in the Catch.
            buser = doc.ChildNodes(1).Attributes(0).InnerText
            ' Keeps at most the first four characters, so "0012XYZ" becomes "0012" and a shorter
            ' value passes whole.
            bsucur = Mid(doc.ChildNodes(1).Attributes(1).InnerText, 1, 4)
            Dim wsExtra As New PagosanticipadosEXVC()
            'validacion para una sola consulta
            Dim Conexion As New SqlClient.SqlConnection
            ' The connection string comes from the SqlVISA application setting. An error in Open
            ' falls to the outer Catch before the inner Finally exists.
            Conexion = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("SqlVISA"))
            Conexion.Open()
            ' The stored procedure receives the card number and authorization number and returns
            ' one integer that drives the branch choice below.
            Dim cmd As New SqlClient.SqlCommand("Sp_ValidaFechaPagoAnticipado", Conexion)
            Dim Parametro02 As New SqlClient.SqlParameter("@TARJETA", NoTarjeta01)
            Dim Parametro01 As New SqlClient.SqlParameter("@NOAUTORIZA", numcuota01)
            'Variables 
            Dim intValida As Integer = 0
            Try
            With cmd
                .CommandType = CommandType.StoredProcedure
                .Parameters.Clear()
                .Parameters.Add(Parametro02)
                .Parameters.Add(Parametro01)
                ' CInt of Nothing gives 0, so an empty result takes the lower branches. A DBNull
                ' result throws instead.
                intValida = CInt(cmd.ExecuteScalar)
            End With
            Finally
                ' Runs even when ExecuteScalar fails, so the connection is always released before
                ' the decision.
                cmd.Dispose()
                Conexion.Close()
            End Try
            'fin validacion para una sola consulta
            If intValida >= 3 Then
                ' With a value of 3 or more, the payment is applied whatever instruments carry the
                ' amount.
                respuesta = wsExtra.AnticipoPago01(Medio.Cajas, NoTarjeta01, Moneda, Efectivo01, Bcheque01, Bcheque02, Bcheque03, numcuota01, TipoPago, CorreFechas, CobraCargo, Licencia, buser, bsucur)
                ' Only the first element of the response is read. An empty array throws and is
                ' reported by the Catch.
                If respuesta(0).Codigo = 0 Then
                    str = "PAGO ACEPTADO CON EXITO"
                    ' DOCUMENTO and SECUENCIA come back to the caller. ReversaPago later reads
                    ' DOCUMENTO to identify the payment to reverse.
                    nodoxml.Item("DOCUMENTO").InnerXml = respuesta(0).Descripcion
                    nodoxml.Item("SECUENCIA").InnerXml = respuesta(0).NoAuto
                    jTellerCommon.addJTellerNodes(doc, 0, "0", "S", str)
                Else
                    str = String.Format("ERROR EN EL PAGO{0}MENSAJE: {1}", Chr(13) & Chr(10), respuesta(0).Descripcion)
                    jTellerCommon.addJTellerNodes(doc, 1, str, "N")
                End If
            ElseIf intValida < 3 And (CType(Efectivo01, Double) > 0 Or CType(Bcheque01, Double) > 0) Then
                ' Reached only with a value below 3. Cash or own-bank cheques allow the payment
                ' even if other cheque fields are also filled. The Double conversions use the
                ' current culture and throw on empty text.
                respuesta = wsExtra.AnticipoPago01(Medio.Cajas, NoTarjeta01, Moneda, Efectivo01, Bcheque01, Bcheque02, Bcheque03, numcuota01, TipoPago, CorreFechas, CobraCargo, Licencia, buser, bsucur)
                If respuesta(0).Codigo = 0 Then
                    str = "PAGO ACEPTADO CON EXITO"
                    nodoxml.Item("DOCUMENTO").InnerXml = respuesta(0).Descripcion
                    nodoxml.Item("SECUENCIA").InnerXml = respuesta(0).NoAuto
                    jTellerCommon.addJTellerNodes(doc, 0, "0", "S", str)
                Else
                    str = String.Format("ERROR EN EL PAGO{0}MENSAJE: {1}", Chr(13) & Chr(10), respuesta(0).Descripcion)
                    jTellerCommon.addJTellerNodes(doc, 1, str, "N")
                End If
            ElseIf intValida < 3 And (CType(Bcheque02, Double) > 0 Or CType(Bcheque03, Double) > 0) Then
                ' Below 3, with no cash or own cheque but with other-bank or foreign cheques, the
                ' payment is refused. For example, EFECTIVO "0", CHEQUE-PROPIO "0" and
                ' CHEQUES-O-BANCOS "500" land here.
                str = String.Format("EL PAGO ANTICIPADO NO PUEDE SER APLICADO, NO CUMPLE CON POLITICAS")
                jTellerCommon.addJTellerNodes(doc, 1, str, "N")
            Else
                ' Every amount is zero or negative, so nothing can be applied.
                str = String.Format("ERROR EN EL PAGO{0}MENSAJE: {1}", Chr(13) & Chr(10), "EL PAGO ANTICIPADO NO PUEDE SER APLICADO, NO CUMPLE CON POLITICAS")
                jTellerCommon.addJTellerNodes(doc, 1, str, "N")
            End If
        Catch ex As Exception
            str = String.Format("ERROR EN EL PAGO{0}MENSAJE: {1}", Chr(13) & Chr(10), ex.Message)
            jTellerCommon.addJTellerNodes(doc, 1, str, "N")
        End Try
        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Reverses an applied payment, using the card, currency, total to pay and document number from
    ''' the request, after the same authorization and installment checks.
    ''' </summary>
    <WebMethod()> Public Shared Function ReversaPago(ByVal XMLIn As String, ByVal Moneda As wsAdmEXVC.Monedas) As String
        Dim doc As New Xml.XmlDocument
        Dim respuesta() As DatosRespuesta
        Dim str As String
        Dim CobraCargo As CobraRecargo
        Dim TipoPago As TipoPagoExtra
        Dim nodoxml As Xml.XmlNode
        Dim NoTarjeta01 As String
        Dim coTipoPago As String
        Dim numcuota01 As String
        Dim numcuota02 As String
        Dim Cargorecargo01 As String
        Dim Documento01 As String

        'Declaracion de Variables
        Dim TotalaPagar01 As String
        Try
            doc.LoadXml(XMLIn)
            nodoxml = doc.ChildNodes.Item(1)
            NoTarjeta01 = nodoxml.Item("QN16-NO.-TARJETA").InnerXml
            numcuota01 = nodoxml.Item("NUMERO-AUTORIZACION").InnerXml
            numcuota02 = nodoxml.Item("CONFIRMACION-NUMERO-AUTORIZACION").InnerXml
            If numcuota01 <> numcuota02 Then
                str = String.Format("NUMERO DE AUTORIZACION NO ES IGUAL A SU CONFIRMACION")
                jTellerCommon.addJTellerNodes(doc, 1, str, "N")
                Return doc.OuterXml
            End If
            Dim numcuota03 As String
            numcuota03 = nodoxml.Item("NO.-DE-CUOTAS-TOTAL").InnerXml
            coTipoPago = nodoxml.Item("TIPO-PAGO-TC").InnerXml
            If coTipoPago = "1" And numcuota03 = "0" Then
                str = String.Format("PARA TIPO DE PAGO PARCIAL DEBE ENVIAR NUMERO DE CUOTAS A PAGAR")
                jTellerCommon.addJTellerNodes(doc, 1, str, "N")
                Return doc.OuterXml
            Else
                Select Case coTipoPago
                    Case "1"
                        TipoPago = TipoPagoExtra.Parcial
                    Case "2"
                        TipoPago = TipoPagoExtra.Total
                End Select
            End If
            Cargorecargo01 = nodoxml.Item("COBRA-CARGO-TC").InnerXml
            Select Case Cargorecargo01
                Case "S"
                    CobraCargo = CobraRecargo.SI
                Case "N"
                    CobraCargo = CobraRecargo.NO
            End Select


            ' This should be the DOCUMENTO value that PagoExtra returned. QN10-TOTAL-A-PAGAR is
            ' passed unchanged as text.
            Documento01 = nodoxml.Item("DOCUMENTO").InnerXml
            TotalaPagar01 = nodoxml.Item("QN10-TOTAL-A-PAGAR").InnerXml
            Dim wsExtra As New PagosanticipadosEXVC()

            respuesta = wsExtra.AnticipoPago02(NoTarjeta01, Moneda, TotalaPagar01, Documento01, Licencia)

            If respuesta(0).Codigo = 0 Then
                str = "PAGO REVERSADO CON EXITO"
                ' On success, DOCUMENTO is overwritten with the reversal service's description.
                nodoxml.Item("DOCUMENTO").InnerXml = respuesta(0).Descripcion
                jTellerCommon.addJTellerNodes(doc, 0, "0", "S", str)
            Else
                str = String.Format("ERROR EN LA REVERSION{0}MENSAJE: {1}", Chr(13) & Chr(10), respuesta(0).Descripcion)
                jTellerCommon.addJTellerNodes(doc, 1, str, "N")
            End If
        Catch ex As Exception
            str = String.Format("ERROR EN LA REVERSION{0}MENSAJE: {1}", Chr(13) & Chr(10), ex.Message)
            jTellerCommon.addJTellerNodes(doc, 1, str, "N")
        End Try
        ' Reached after success, service errors and exceptions alike. Only the two validation
        ' failures above return earlier.
        Return doc.OuterXml
    End Function

End Class
