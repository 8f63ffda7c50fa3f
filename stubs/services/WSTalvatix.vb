' Stand-in for the Meltario city fines service (proxy 006 wrTalvatix.WSTalvatix, RPC/encoded with
' an empty SOAPAction): the remissions of a plate or one remission, from the remissions it keeps
' (schema meltario), for a caller with the bank's credentials.
<SoapRpcService(RoutingStyle:=SoapServiceRoutingStyle.RequestElement)>
<WebService(Namespace:="http://meltario/WSTalvatix.wsdl")>
Public Class WSTalvatix
    Inherits WebService

    Private Shared Function Allowed(ByVal usuario As String, ByVal passw As String) As Boolean
        Return Db.Row("select 1 from meltario.remision where @p0 = 'banco' and @p1 = 'banco' limit 1", usuario, passw) IsNot Nothing
    End Function

    ' Records "tipo|placa|serie|numero|infractor|fecha|monto@" of each remission; Nothing when none.
    <WebMethod(), SoapRpcMethod("", RequestNamespace:="WSTalvatix", ResponseNamespace:="WSTalvatix")>
    Public Function consultaRemision(ByVal tipoPlaca As String, ByVal numeroPlaca As String, ByVal usuario As String, ByVal passw As String) As <System.Xml.Serialization.SoapElement("return")> String
        If Not Allowed(usuario, passw) Then Return "ERROR: USUARIO NO AUTORIZADO"
        Dim row = Db.Row("select string_agg(tipo_placa || '|' || placa || '|' || serie || '|' || numero || '|' || infractor || '|' || to_char(fecha, 'DD/MM/YYYY') || '|' || monto || '@', '' order by fecha) as r " &
                         "from meltario.remision where tipo_placa = @p0 and placa = @p1", tipoPlaca, numeroPlaca)
        Return CStr(row("r"))
    End Function

    ' <remisiones> with the remission, or empty when there is none.
    <WebMethod(), SoapRpcMethod("", RequestNamespace:="WSTalvatix", ResponseNamespace:="WSTalvatix")>
    Public Function consultaRemisionXNumeroxml(ByVal pSerie As String, ByVal pNumeroRemision As String, ByVal usuario As String, ByVal passw As String) As <System.Xml.Serialization.SoapElement("return")> String
        If Not Allowed(usuario, passw) Then Return "<remisiones/>"
        Dim doc As New XmlDocument()
        Dim root As XmlElement = doc.AppendChild(doc.CreateElement("remisiones"))
        Dim row = Db.Row("select placa, tipo_placa, monto, infractor, to_char(fecha, 'DD/MM/YYYY') as fecha from meltario.remision where serie = @p0 and numero = @p1", pSerie, pNumeroRemision)
        If row IsNot Nothing Then
            Dim remission As XmlElement = root.AppendChild(doc.CreateElement("remision"))
            For Each field As String In {"PLACA", "TIPO_PLACA", "TOTAL", "INFRACTOR", "FECHA_INFRACCION"}
                Dim column As String = If(field = "TOTAL", "monto", If(field = "FECHA_INFRACCION", "fecha", field.ToLowerInvariant()))
                remission.AppendChild(doc.CreateElement(field)).InnerText = Convert.ToString(row(column), Globalization.CultureInfo.InvariantCulture)
            Next
        End If
        Return doc.OuterXml
    End Function
End Class
