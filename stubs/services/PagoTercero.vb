' Stand-in for the third-party payment service (proxy 006 PagoTALRERIO.PagoTercero): consult, pay
' and reverse what a card holder (CARNET) owes, on the accounts it keeps (schema pagotercero).
<WebService(Namespace:="http://tempuri.org/")>
Public Class PagoTercero
    Inherits WebService

    Private Shared ReadOnly Holders As New Ledger("pagotercero", "CARNET", "QN10-VALOR", "Carnet")

    <WebMethod()>
    Public Function ProcesarTransaccion(ByVal xmlData As String) As String
        Dim j As New JTeller(xmlData)
        Return Holders.Process(j, j.Amount("QN10-VALOR"))
    End Function
End Class
