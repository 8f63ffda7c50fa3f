' Stand-in for the bank's ESB broker DrameRix (proxy 006 TALLETRA_ESB.DrameRix): it answers
' <Transaccion> messages. Codigo 4001 is the balance of an account (schema esb).
<WebService(Namespace:="http://www.bankservices.example/")>
Public Class DrameRix
    Inherits WebService

    <WebMethod()>
    Public Function XMLIn(ByVal istrXMLIn As String) As String
        Dim request As New XmlDocument()
        request.LoadXml(istrXMLIn)
        Dim transaction As XmlElement = request.DocumentElement
        Dim code As String = transaction.GetAttribute("Codigo")
        Dim reply As New XmlDocument()
        Dim root As XmlElement = reply.CreateElement("Transaccion")
        reply.AppendChild(root)
        root.SetAttribute("Codigo", code)
        root.SetAttribute("TipoMensaje", "OUT")
        Dim errorCode As String = "0", message As String = ""
        Select Case code
            Case "4001"
                Dim row = Db.Row("select nombre, saldo from esb.cuenta_banco where numero = @p0", transaction("NumeroCuenta")?.InnerText.Trim())
                If row Is Nothing Then
                    errorCode = "101" : message = "CUENTA NO EXISTE"
                Else
                    Dim account As XmlElement = reply.CreateElement("Cuenta")
                    account.AppendChild(reply.CreateElement("Nombre")).InnerText = CStr(row("nombre"))
                    account.AppendChild(reply.CreateElement("Saldo")).InnerText = CDec(row("saldo")).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
                    root.AppendChild(account)
                End If
            Case Else
                errorCode = "999" : message = "TRANSACCION " & code & " NO DEFINIDA"
        End Select
        root.PrependChild(reply.CreateElement("MensajeError")).InnerText = message
        root.PrependChild(reply.CreateElement("CodigoError")).InnerText = errorCode
        Return reply.OuterXml
    End Function
End Class
