' Stand-in for Tigo's prepaid top-up service (proxy 006 wsTIGOv2.ServiciosTIGO): a top-up adds
' credit to a prepaid line it keeps (schema tigo).
<WebService(Namespace:="http://tempuri.org/")>
Public Class ServiciosTIGO
    Inherits WebService

    <WebMethod()>
    Public Function IngresaRecarga(ByVal iXML As String) As String
        Dim j As New JTeller(iXML)
        Dim phone As String = j.Field("QN08-NO.-DE-TELEFONO")
        Dim amount As Decimal = j.Amount("QN10-VALOR")
        If Db.Row("select 1 from tigo.prepago where telefono = @p0", phone) Is Nothing Then Return j.Answer("1", "NUMERO " & phone & " NO ES PREPAGO TIGO", "N", "0")
        If amount <= 0 Then Return j.Answer("1", "MONTO DE RECARGA INVALIDO", "N", "0")
        Dim topUp = Db.Row("insert into tigo.recarga (telefono, monto, agencia, cajero) values (@p0, @p1, @p2, @p3) returning id", phone, amount, j.Attribute("agencia"), j.Attribute("cajero"))
        Db.Execute("update tigo.prepago set saldo = saldo + @p1 where telefono = @p0", phone, amount)
        j.SetField("SECUENCIA", topUp("id"))
        Return j.Answer("0", "", "S", "Recarga " & CStr(topUp("id")) & " de " & amount & " al " & phone)
    End Function
End Class
