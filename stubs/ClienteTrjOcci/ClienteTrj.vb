' Stand-in for the card issuer's client library ClienteTrjOcci (a COM component, which this
' platform lacks): the three calls wsTarjetaOccidente makes, each answering its XML through the
' last, ByRef argument. The issuer's work (cards, balances, authorizations) comes with the
' card-authorizer stand-in; until then each call says it has no issuer to reach.
Public Class ClienteTrj

    Public Sub ConsultaTarjetaXML(ByVal usuario As String, ByVal clave As String, ByVal tarjeta As String, ByRef respuesta As String)
        Throw New NotSupportedException("ClienteTrjOcci: no card issuer configured")
    End Sub

    Public Sub PagarTarjetaXML(ByVal usuario As String, ByVal clave As String, ByVal tarjeta As String, ByVal moneda As Integer, ByVal efectivo As String, ByVal chequesOtros As String, ByVal fecha As Date, ByVal agencia As String, ByVal boleta As String, ByRef respuesta As String)
        Throw New NotSupportedException("ClienteTrjOcci: no card issuer configured")
    End Sub

    Public Sub ReversarPagoTarjetaXML(ByVal usuario As String, ByVal clave As String, ByVal tarjeta As String, ByVal moneda As Integer, ByVal efectivo As String, ByVal chequesOtros As String, ByVal fecha As Date, ByVal agencia As String, ByVal autorizacion As String, ByVal boleta As String, ByRef respuesta As String)
        Throw New NotSupportedException("ClienteTrjOcci: no card issuer configured")
    End Sub
End Class
