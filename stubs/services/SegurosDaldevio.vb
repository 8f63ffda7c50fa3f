' Stand-ins for the insurer's web pages (form posts of part 006's wsAsePrincipal and wsAseguradora,
' under SegurosDaldevio/*.ashx): each answers an XML document the program reads by element name.
' Premiums are the collection notices and receipts of its Oracle package (schema pr_cobro_banco);
' claims on phone policies are kept in schema seguro_celular.
Imports System.Globalization
Imports System.Web

Public MustInherit Class SegurosDaldevioPagina
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    ' The program writes its form values and reads the page in Windows-1252.
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Request.ContentEncoding = Text.Encoding.GetEncoding(1252)
        context.Response.ContentEncoding = Text.Encoding.GetEncoding(1252)
        context.Response.ContentType = "text/xml"
        context.Response.Write(Answer(context.Request.Form))
    End Sub

    Protected MustOverride Function Answer(ByVal form As Specialized.NameValueCollection) As String

    ' A document of the given root with the fields in the order given.
    Protected Shared Function Reply(ByVal root As String, ByVal ParamArray fields() As Object) As String
        Dim doc As New XmlDocument()
        Dim r As XmlElement = doc.AppendChild(doc.CreateElement(root))
        For i As Integer = 0 To fields.Length - 2 Step 2
            r.AppendChild(doc.CreateElement(CStr(fields(i)))).InnerText = Convert.ToString(fields(i + 1), CultureInfo.InvariantCulture)
        Next
        Return doc.OuterXml
    End Function

    Protected Shared Function Amount(ByVal text As String) As Decimal
        Dim value As Decimal
        Decimal.TryParse(text, NumberStyles.Number, CultureInfo.InvariantCulture, value)
        Return value
    End Function

    ' The policy of a product, policy number and certificate.
    Protected Shared Function Policy(ByVal form As Specialized.NameValueCollection) As Dictionary(Of String, Object)
        Dim certificate As String = If(form("Numcert"), "").Trim()
        Return Db.Row("select codprod, numpol, numcert, contratante, moneda from pr_cobro_banco.poliza where upper(codprod) = upper(@p0) and upper(numpol) = upper(@p1) and numcert = @p2",
                      form("Codprod"), form("Poliza"), If(certificate = "", "0", certificate))
    End Function
End Class

' The payment of a collection notice: its receipt number, or why it was refused.
Public Class SegurosDaldevioCobro
    Inherits SegurosDaldevioPagina

    Protected Overrides Function Answer(ByVal form As Specialized.NameValueCollection) As String
        Dim notice As Long
        Long.TryParse(form("AvisoCobro"), notice)
        Dim cheque As Long
        Long.TryParse(form("NumeroCheque"), cheque)
        Dim paid = Db.Row("select nnumreling, nerror, cstsfact from pr_cobro_banco.cobrar(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                          CDec(notice), form("Moneda"), Amount(form("MontoEfectivo")), Amount(form("ValorCheque")), cheque, form("BancoCheque"),
                          form("Caja"), form("Cajero"), Amount(form("MontoTotal")), form("Nombre"))
        If CDec(paid("nerror")) <> 0 Then Return Reply("consulta", "Error", 1, "NoReferencia", "", "MensajeError", paid("cstsfact"))
        Return Reply("consulta", "Error", 0, "NoReferencia", paid("nnumreling"), "MensajeError", "")
    End Function
End Class

' The oldest pending collection notice of a policy.
Public Class SegurosDaldevioAviso
    Inherits SegurosDaldevioPagina

    Protected Overrides Function Answer(ByVal form As Specialized.NameValueCollection) As String
        Dim p = Policy(form)
        If p Is Nothing Then Return Reply("consulta", "Error", 1, "Idefact", "", "Moneda", "", "Valor", "", "MensajeError", "POLIZA NO EXISTE")
        Dim notice = Db.Row("select idefact, monto from pr_cobro_banco.factura where codprod = @p0 and numpol = @p1 and numcert = @p2 and estado = 'PEN' order by fecvenc",
                            p("codprod"), p("numpol"), p("numcert"))
        If notice Is Nothing Then Return Reply("consulta", "Error", 2, "Idefact", "", "Moneda", "", "Valor", "", "MensajeError", "POLIZA SIN AVISOS PENDIENTES")
        Return Reply("consulta", "Error", 0, "Idefact", notice("idefact"), "Moneda", p("moneda"), "Valor", CDec(notice("monto")).ToString("0.00", CultureInfo.InvariantCulture), "MensajeError", "")
    End Function
End Class

' The holder of a policy (its name without points, ampersands or apostrophes).
Public Class SegurosDaldevioNombre
    Inherits SegurosDaldevioPagina

    Protected Overrides Function Answer(ByVal form As Specialized.NameValueCollection) As String
        Dim p = Policy(form)
        If p Is Nothing Then Return Reply("consulta", "Error", 1, "Contratante", "", "Moneda", "", "MensajeError", "POLIZA NO EXISTE")
        Return Reply("consulta", "Error", 0, "Contratante", CStr(p("contratante")).Replace(".", "").Replace("&", "").Replace("'", ""), "Moneda", p("moneda"), "MensajeError", "")
    End Function
End Class

' Claims on phone policies: the consult of what a policy still covers, the claim (the total to pay is
' what the invoice and the coverage allow) and its settlement, which splits the VAT (covered when the
' claim says so).
Public Class SegurosDaldevioReclamo
    Inherits SegurosDaldevioPagina

    Protected Overrides Function Answer(ByVal form As Specialized.NameValueCollection) As String
        Select Case form("Accion")
            Case "ConsultaReclamo"
                Dim p = Db.Row("select nombre, apellido, to_char(fecha_nac, 'DD/MM/YYYY') as fecha_nac, sexo, estado, consentimiento, " &
                               "cobertura - coalesce((select sum(total) from seguro_celular.reclamo r where r.celular = c.celular), 0) as disponible " &
                               "from seguro_celular.poliza c where celular = @p0", form("celular"))
                If p Is Nothing Then Return Reply("transaction", "CError", 1, "MensajeError", "CELULAR " & form("celular") & " NO TIENE POLIZA")
                Return Reply("transaction", "CError", 0, "MensajeError", "", "estado", p("estado"), "consentimiento", p("consentimiento"), "fecha_nac", p("fecha_nac"),
                             "nombre", p("nombre"), "apellido", p("apellido"), "sexo", p("sexo"), "disponible", CDec(p("disponible")).ToString("0.00", CultureInfo.InvariantCulture))
            Case "CreaReclamo"
                Dim available = Db.Row("select cobertura - coalesce((select sum(total) from seguro_celular.reclamo r where r.celular = c.celular), 0) as disponible " &
                                       "from seguro_celular.poliza c where celular = @p0", form("celular"))
                If available Is Nothing Then Return Reply("transaction", "CError", 1, "MensajeError", "CELULAR " & form("celular") & " NO TIENE POLIZA")
                Dim total As Decimal = Math.Min(Amount(form("reclamo")), Amount(form("MontoFact")))
                If total > CDec(available("disponible")) Then Return Reply("transaction", "CError", 2, "MensajeError", "MONTO EXCEDE DISPONIBLE")
                Dim claim = Db.Row("insert into seguro_celular.reclamo (celular, diagnostico, nit, serie, factura, monto_factura, iva_cubierto, total, agencia, cajero) " &
                                   "values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9) returning siniestro",
                                   form("celular"), form("diagnostico"), form("nit") & "-" & form("dVerificador"), form("serieFact"), form("nFactura"),
                                   Amount(form("MontoFact")), form("IndicIva") = "S", total, form("agencia"), form("cajero"))
                Return Reply("transaction", "CError", 0, "MensajeError", "", "siniestro", claim("siniestro"), "reclamo", total.ToString("0.00", CultureInfo.InvariantCulture))
            Case "FiniquitoReclamo"
                Dim number As Integer
                Integer.TryParse(form("siniestro"), number)
                Dim claim = Db.Row("update seguro_celular.reclamo set finiquitado = true where siniestro = @p0 and not finiquitado returning total, iva_cubierto", number)
                If claim Is Nothing Then Return Reply("transaction", "CError", 3, "MensajeError", "SINIESTRO " & form("siniestro") & " NO EXISTE O YA FUE FINIQUITADO")
                Dim total As Decimal = CDec(claim("total"))
                Dim net As Decimal = Math.Round(total / 1.12D, 2)
                Dim vat As Decimal = total - net
                Dim covered As Boolean = CBool(claim("iva_cubierto"))
                Return Reply("transaction", "CError", 0, "MensajeError", "", "MontoSinIva", net.ToString("0.00", CultureInfo.InvariantCulture),
                             "IvaNoCubierto", If(covered, 0D, vat).ToString("0.00", CultureInfo.InvariantCulture),
                             "IvaCubierto", If(covered, vat, 0D).ToString("0.00", CultureInfo.InvariantCulture))
        End Select
        Return Reply("transaction", "CError", 9, "MensajeError", "ACCION NO DEFINIDA")
    End Function
End Class
