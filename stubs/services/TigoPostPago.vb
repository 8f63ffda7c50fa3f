' Stand-in for Tigo's postpaid service (proxy 006 wsTigoPostPago.Service1): consult, pay and
' reverse a line's bill, on the lines and payments it keeps (schema tigo).
<WebService(Namespace:="http://tempuri.org/")>
Public Class TigoPostPago
    Inherits WebService

    Private Shared ReadOnly Lines As New Ledger("tigo", "QN08-NO.-DE-TELEFONO", "QN10-VALOR", "Telefono")

    <WebMethod()>
    Public Function FncConsultaTigoPostPagoXML(ByVal StrXML As String, ByVal StrTipoTransaccion As String) As String
        Return Lines.Consult(New JTeller(StrXML))
    End Function

    <WebMethod()>
    Public Function FncPagoTigoPostPagoXML(ByVal StrXML As String, ByVal StrTipoTransaccion As String) As String
        Dim j As New JTeller(StrXML)
        Return Lines.Pay(j, j.Amount("QN10-VALOR"))
    End Function

    <WebMethod()>
    Public Function FncReversaTigoPostPagoXML(ByVal StrXML As String, ByVal StrTipoTransaccion As String) As String
        Return Lines.Reverse(New JTeller(StrXML))
    End Function
End Class
