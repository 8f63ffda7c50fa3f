' Stand-in for the supply market's credit-line service (proxy 006 abastos.Service): balance and
' payment of a credit line, on the lines it keeps (schema abastos). A payment goes to arrears,
' then interest, then capital.
<WebService(Namespace:="http://paymentserver.example/")>
Public Class Abastos
    Inherits WebService

    Private Shared Function Reply(ByVal ParamArray fields() As Object) As String
        Dim doc As New XmlDocument()
        doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
        Dim root As XmlElement = doc.CreateElement("Respuesta")
        doc.AppendChild(root)
        For i As Integer = 0 To fields.Length - 2 Step 2
            root.AppendChild(doc.CreateElement(CStr(fields(i)))).InnerText = Convert.ToString(fields(i + 1), Globalization.CultureInfo.InvariantCulture)
        Next
        Return doc.OuterXml
    End Function

    <WebMethod()>
    Public Function ConsultaSaldos(ByVal strLC_Cuenta As String) As String
        Dim row = Db.Row("select nombre, moneda, saldo, interes, mora, otros from abastos.linea_credito where cuenta = @p0", strLC_Cuenta)
        If row Is Nothing Then Return Reply("CodRet", "1", "Error", "LINEA DE CREDITO " & strLC_Cuenta & " NO EXISTE")
        Return Reply("CodRet", "0", "Nombre", row("nombre"), "CodMoneda", row("moneda"), "Moneda", If(CInt(row("moneda")) = 0, "QUETZALES", "DOLARES"),
                     "Saldo", row("saldo"), "Interes", row("interes"), "Mora", row("mora"), "Otros", row("otros"), "Error", "")
    End Function

    <WebMethod()>
    Public Function Pago(ByVal dblEfectivo As Double, ByVal dblChequesPropios As Double, ByVal dblChequesAjenos As Double, ByVal strLC_Cuenta As String, ByVal intMoneda As Integer) As String
        Dim row = Db.Row("select moneda, saldo, interes, mora from abastos.linea_credito where cuenta = @p0", strLC_Cuenta)
        If row Is Nothing Then Return Reply("CodRet", "1", "Error", "LINEA DE CREDITO " & strLC_Cuenta & " NO EXISTE")
        If CInt(row("moneda")) <> intMoneda Then Return Reply("CodRet", "2", "Error", "MONEDA NO CORRESPONDE A LA LINEA DE CREDITO")
        Dim total As Decimal = CDec(dblEfectivo + dblChequesPropios + dblChequesAjenos)
        If total <= 0 Then Return Reply("CodRet", "3", "Error", "MONTO DEL PAGO INVALIDO")
        Dim mora As Decimal = Math.Min(total, CDec(row("mora")))
        Dim interes As Decimal = Math.Min(total - mora, CDec(row("interes")))
        Dim capital As Decimal = total - mora - interes
        Db.Execute("update abastos.linea_credito set mora = mora - @p1, interes = interes - @p2, saldo = saldo - @p3 where cuenta = @p0", strLC_Cuenta, mora, interes, capital)
        Db.Execute("insert into abastos.pago (cuenta, mora, interes, capital) values (@p0, @p1, @p2, @p3)", strLC_Cuenta, mora, interes, capital)
        Return Reply("CodRet", "0", "Capital", capital, "Interes", interes, "Error", "")
    End Function
End Class
