' Stand-in for the remittance company's rate calculator (proxy 006 CalculadoraWU.Service1): what
' sending an amount in dollars to a country costs and pays out, from the rates it keeps (schema wu).
<WebService(Namespace:="WUCalculadora")>
Public Class CalculadoraWU
    Inherits WebService

    <WebMethod()>
    Public Function CalcularTasa(ByVal varJTellerXML As String) As String
        Dim j As New JTeller(varJTellerXML)
        Dim country As String = j.Field("PAIS")
        Dim amount As Decimal = j.Amount("QN10-VALOR")
        Dim rate = Db.Row("select moneda, tasa, comision_fija, comision_pct from wu.tarifa where pais = @p0", country)
        If rate Is Nothing Then Return j.Answer("1", "PAIS " & country & " NO DISPONIBLE", "N", "0")
        If amount <= 0 Then Return j.Answer("1", "MONTO A ENVIAR INVALIDO", "N", "0")
        Dim fee As Decimal = Math.Round(CDec(rate("comision_fija")) + amount * CDec(rate("comision_pct")) / 100, 2)
        Dim paidOut As Decimal = Math.Round(amount * CDec(rate("tasa")), 2)
        j.SetField("TASA-DE-CAMBIO", rate("tasa"))
        j.SetField("COMISION", fee)
        j.SetField("TOTAL", amount + fee)
        j.SetField("MONTO-A-RECIBIR", paidOut)
        Return j.Answer("0", "", "S", "Comision: " & fee & vbCrLf & "Total a pagar: " & (amount + fee) & vbCrLf & "Recibe: " & paidOut & " " & CStr(rate("moneda")))
    End Function
End Class
