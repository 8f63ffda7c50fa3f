' Stand-in for the tax payment instructions service of the national financial system (proxy 006
' ConsultasLantano.PagosTALLETRA): consult, pay by card and reverse an instruction, on the
' instructions it keeps (schema sfn).
<WebService(Namespace:="http://tempuri.org/")>
Public Class PagosTALLETRA
    Inherits WebService

    Private Shared ReadOnly Instructions As New Ledger("sfn", "NUMERO-INSTRUCCION", "QN10-VALOR", "Instruccion")

    <WebMethod()>
    Public Function ProcesarTransaccion(ByVal xmlData As String) As String
        Dim j As New JTeller(xmlData)
        Return Instructions.Process(j, j.Amount("QN10-VALOR"))
    End Function
End Class
