' Stand-in for the tax authority's vehicle tax service (proxy 006 wsCalcomanias.ConsultaCalcomanias):
' what a vehicle owes for its sticker (4019), a circulation card box (8209) or new plates (4015),
' from the vehicles it keeps (schema sat_ws). Replies are laid out as the program reads them, by
' position after an XML declaration.
<WebService(Namespace:="http://sat.banco.example/icv")>
Public Class ConsultaCalcomanias
    Inherits WebService

    Private Shared Function Reply(ByVal root As String) As XmlDocument
        Dim doc As New XmlDocument()
        doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
        doc.AppendChild(doc.CreateElement(root))
        Return doc
    End Function

    Private Shared Function Add(ByVal parent As XmlNode, ByVal name As String, ByVal value As Object, Optional ByVal id As String = Nothing) As XmlElement
        Dim e As XmlElement = parent.AppendChild(parent.OwnerDocument.CreateElement(name))
        If id IsNot Nothing Then e.SetAttribute("ID", id)
        e.InnerText = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        Return e
    End Function

    ' 4019: NIT, DATOS (placa, nombre, periodo, impuesto, intereses, mora, total, boxes 12-15), CODIGO, MENSAJE.
    <WebMethod()>
    Public Function NewSendToSAT(ByVal nit As String, ByVal tipoPlaca As String, ByVal numeroPlaca As String, ByVal numeroCalcomania As String) As String
        Dim doc As XmlDocument = Reply("RESCARGOS")
        Dim root As XmlNode = doc.DocumentElement
        Add(root, "NIT", nit)
        Dim data As XmlNode = Add(root, "DATOS", "")
        Dim v = Db.Row("select * from sat_ws.vehiculo where nit = @p0 and tipo_placa = @p1 and placa = @p2", nit, tipoPlaca, numeroPlaca)
        If v IsNot Nothing Then
            For Each column As String In {"placa", "nombre", "periodo", "impuesto", "intereses", "mora"}
                Add(data, column.ToUpperInvariant(), v(column))
            Next
            Add(data, "TOTAL", CDec(v("impuesto")) + CDec(v("intereses")) + CDec(v("mora")) + CDec(v("multa")))
            Add(data, "CASILLA", v("alza"), "12")
            Add(data, "CASILLA", v("identificador"), "13")
            Add(data, "CASILLA", v("verificador"), "14")
            Add(data, "CASILLA", v("multa"), "15")
        End If
        Add(root, "CODIGO", If(v Is Nothing, "105", "0"))
        Add(root, "MENSAJE", If(v Is Nothing, "VEHICULO NO REGISTRADO PARA EL NIT " & nit, "CONSULTA EXITOSA"))
        Return doc.OuterXml
    End Function

    ' 8209: COD_RESPUESTA, NOMBRECONTRIB, MENSAJE_RESPUESTA, NIT, CASILLAS (box 15 = total), COD_ERROR, DESC_ERROR.
    <WebMethod()>
    Public Function NewSendToSAT8209(ByVal xmlIn As String) As String
        Dim request As New XmlDocument()
        request.LoadXml(xmlIn)
        Dim r As XmlElement = request.DocumentElement
        Dim box As XmlElement = r.SelectSingleNode("CASILLAS/CASILLA")
        Dim v = Db.Row("select nombre from sat_ws.vehiculo where nit = @p0 and tipo_placa = @p1 and placa = @p2", r("NIT").InnerText, r("TIPO").InnerText, r("NOPLACA").InnerText)
        Dim doc As XmlDocument = Reply("RESREQPLACA")
        Dim root As XmlNode = doc.DocumentElement
        Add(root, "COD_RESPUESTA", If(v Is Nothing, "1", "0"))
        Add(root, "NOMBRECONTRIB", If(v Is Nothing, "", v("nombre")))
        Add(root, "MENSAJE_RESPUESTA", If(v Is Nothing, "", "CONSULTA EXITOSA"))
        Add(root, "NIT", r("NIT").InnerText)
        Dim boxes As XmlNode = Add(root, "CASILLAS", "")
        If v IsNot Nothing Then
            Add(boxes, "CASILLA", box.InnerText, box.GetAttribute("ID"))
            Add(boxes, "CASILLA", box.InnerText, "15")
        End If
        Add(root, "COD_ERROR", If(v Is Nothing, "105", ""))
        Add(root, "DESC_ERROR", If(v Is Nothing, "PLACA NO REGISTRADA PARA EL NIT", ""))
        Return doc.OuterXml
    End Function

    ' 4015: COD_RESPUESTA, MENSAJE_RESPUESTA, NIT, FECHA, CASILLAS (2 nit, 3 placa, 4 mora, 5 interes,
    ' 6 impuesto, 7 total, 11 nombre), COD_ERROR, DESC_ERROR; "ACK002" for a request it can't read.
    <WebMethod()>
    Public Function NewSendToSAT4015(ByVal xmlIn As String) As String
        Dim request As New XmlDocument()
        Try
            request.LoadXml(xmlIn)
        Catch ex As XmlException
            Return "ACK002"
        End Try
        Dim r As XmlElement = request.DocumentElement
        Dim boxOf = Function(id As String) r.SelectSingleNode("CASILLAS/CASILLA[@ID='" & id & "']")?.InnerText
        Dim p = Db.Row("select * from sat_ws.placa_nueva where anio_alza = @p0 and identificador = @p1 and verificador = @p2 and nit = @p3",
                       boxOf("8"), boxOf("9"), boxOf("10"), r("NIT").InnerText)
        Dim doc As XmlDocument = Reply("RESNUEVASPLACAS")
        Dim root As XmlNode = doc.DocumentElement
        Add(root, "COD_RESPUESTA", If(p Is Nothing, "1", "0"))
        Add(root, "MENSAJE_RESPUESTA", If(p Is Nothing, "", "CONSULTA EXITOSA"))
        Add(root, "NIT", r("NIT").InnerText)
        Add(root, "FECHA", r("FECHA_PAGO")?.InnerText)
        Dim boxes As XmlNode = Add(root, "CASILLAS", "")
        If p IsNot Nothing Then
            Add(boxes, "CASILLA", p("nit"), "2")
            Add(boxes, "CASILLA", p("placa"), "3")
            Add(boxes, "CASILLA", p("mora"), "4")
            Add(boxes, "CASILLA", p("interes"), "5")
            Add(boxes, "CASILLA", p("impuesto"), "6")
            Add(boxes, "CASILLA", CDec(p("impuesto")) + CDec(p("mora")) + CDec(p("interes")), "7")
            Add(boxes, "CASILLA", p("nombre"), "11")
        End If
        Add(root, "COD_ERROR", If(p Is Nothing, "107", ""))
        Add(root, "DESC_ERROR", If(p Is Nothing, "VEHICULO NO ENCONTRADO", ""))
        Return doc.OuterXml
    End Function
End Class

' The till marks of sticker payments (proxy 006 wsSATUtil.Tools).
<WebService(Namespace:="http://www.tools-provider.example/")>
Public Class Tools
    Inherits WebService

    <WebMethod()>
    Public Function siguienteNumero() As String
        Return CStr(Db.Row("select nextval('sat_ws.marca_caja') as n")("n"))
    End Function
End Class
