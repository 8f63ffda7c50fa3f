' Stand-in for the bank's ESB teller bus (proxy 006 wsESBCaja.BusServicios): the jTeller card
' payment transactions that wsESB hands over, done on the cards the ESB keeps (schema esb).
<WebService(Namespace:="http://tempuri.org/")>
Public Class BusServicios
    Inherits WebService

    Private Shared ReadOnly Cards As New Ledger("esb", "QN16-NO.-DE-RECIBO-TARJETA", "QN11-SALDO-ANTERIOR", "Tarjeta")

    <WebMethod()>
    Public Function XMLIn(ByVal XML As String) As String
        Dim j As New JTeller(XML)
        Select Case j.Attribute("code")
            Case "815", "819", "1815", "1819"
                Return Cards.Process(j, j.Amount("EFECTIVO") + j.Amount("CHEQUE-PROPIO") + j.Amount("CHEQUES-O-BANCOS") + j.Amount("CHEQUES-DEL-EXTERIOR"))
            Case Else
                Return j.Answer("1", "TRANSACCION NO ATENDIDA POR EL ESB", "N", "0")
        End Select
    End Function
End Class
