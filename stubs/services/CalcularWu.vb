' Stand-in for the remittance company's cash service (proxy 006 wsCalcularWU.CalcularWu): send
' money (353, 358: consult the cost, then send) and pay a remittance out (352: consult by MTCN, then
' pay), on the rates and transfers it keeps (schema wu).
<WebService(Namespace:="http://tempuri.org/")>
Public Class CalcularWu
    Inherits WebService

    ' What sending QN10-VALOR dollars to PAIS costs; Nothing when the country is not served.
    Private Shared Function Quote(ByVal j As JTeller) As Dictionary(Of String, Object)
        Return Db.Row("select round(comision_fija + @p1 * comision_pct / 100, 2) as comision, round(@p1 * tasa, 2) as recibe, moneda from wu.tarifa where pais = @p0",
                      j.Field("PAIS"), j.Amount("QN10-VALOR"))
    End Function

    <WebMethod()>
    Public Function ConsultaPrevia_Envio(ByVal XmlIn As String) As String
        Dim j As New JTeller(XmlIn)
        Dim cost = Quote(j)
        If cost Is Nothing Then Return j.Answer("1", "PAIS " & j.Field("PAIS") & " NO DISPONIBLE", "N", "0")
        j.SetField("COMISION", cost("comision"))
        j.SetField("TOTAL", j.Amount("QN10-VALOR") + CDec(cost("comision")))
        Return j.Answer("0", "", "S", "Comision: " & CStr(cost("comision")) & vbCrLf & "Recibe: " & CStr(cost("recibe")) & " " & CStr(cost("moneda")))
    End Function

    <WebMethod()>
    Public Function Pago_Envio(ByVal XmlIn As String) As String
        Dim j As New JTeller(XmlIn)
        Dim cost = Quote(j)
        If cost Is Nothing Then Return j.Answer("1", "PAIS " & j.Field("PAIS") & " NO DISPONIBLE", "N", "0")
        If j.Amount("QN10-VALOR") <= 0 Then Return j.Answer("1", "MONTO A ENVIAR INVALIDO", "N", "0")
        Dim sent = Db.Row("insert into wu.envio (remitente, beneficiario, pais, monto, comision) values (@p0, @p1, @p2, @p3, @p4) returning mtcn",
                          j.Field("REMITENTE"), j.Field("BENEFICIARIO"), j.Field("PAIS"), j.Amount("QN10-VALOR"), cost("comision"))
        j.SetField("MTCN", sent("mtcn"))
        Return j.Answer("0", "", "S", "MTCN: " & CStr(sent("mtcn")))
    End Function

    <WebMethod()>
    Public Function ConsultaPrevia_Pay(ByVal XmlIn As String) As String
        Dim j As New JTeller(XmlIn)
        Dim transfer = Db.Row("select beneficiario, monto, estado from wu.envio where mtcn = @p0", Mtcn(j))
        If transfer Is Nothing Then Return j.Answer("1", "MTCN " & j.Field("MTCN") & " NO EXISTE", "N", "0")
        If CStr(transfer("estado")) <> "E" Then Return j.Answer("1", "MTCN " & j.Field("MTCN") & " YA FUE PAGADO", "N", "0")
        j.SetField("BENEFICIARIO", transfer("beneficiario"))
        j.SetField("QN10-VALOR", transfer("monto"))
        Return j.Answer("0", "", "S", "Beneficiario: " & CStr(transfer("beneficiario")) & vbCrLf & "Monto: " & CStr(transfer("monto")))
    End Function

    <WebMethod()>
    Public Function Pago_Pay(ByVal XmlIn As String) As String
        Dim j As New JTeller(XmlIn)
        Dim paid = Db.Row("update wu.envio set estado = 'P', pagado = localtimestamp where mtcn = @p0 and estado = 'E' returning monto", Mtcn(j))
        If paid Is Nothing Then Return j.Answer("1", "MTCN " & j.Field("MTCN") & " NO DISPONIBLE PARA PAGO", "N", "0")
        Return j.Answer("0", "", "S", "Pagado: " & CStr(paid("monto")))
    End Function

    Private Shared Function Mtcn(ByVal j As JTeller) As Long
        Dim value As Long
        Long.TryParse(j.Field("MTCN"), value)
        Return value
    End Function
End Class
