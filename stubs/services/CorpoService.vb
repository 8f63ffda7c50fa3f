' Stand-in for the partner bank DrameVan's corporate service (proxy 006 DrameVan.CorpoService,
' document/bare): it takes the teller's document with the partner's transaction code and answers
' it with SECUENCIA (0 refuses, with the reason in MENSAJE1). Consult codes give the account's
' movements as POSTEOS; every other code is recorded as an operation on the account (schema dramevan).
<WebService(Namespace:="http://talletra.ws.banca.meldero.com/jaws")>
Public Class CorpoService
    Inherits WebService

    Private Shared ReadOnly Consults As String() = {"3700", "3730", "3720", "3750", "3740", "3790", "3791", "3792", "3650", "3670"}

    <WebMethod(), SoapDocumentMethod("", ParameterStyle:=SoapParameterStyle.Bare)>
    Public Function transaction(<Serialization.XmlElement("transaction")> ByVal request As transaction) As <Serialization.XmlElement("transactionResponse")> transactionResponse
        Dim j As New JTeller(request.xml)
        Dim account As String = j.Field("QN10-NO.-DE-CUENTA")
        Dim code As String = j.Attribute("code")
        Dim row = Db.Row("select nombre, saldo from dramevan.cuenta where numero = @p0", account)
        If row Is Nothing Then
            j.SetField("SECUENCIA", "0")
            j.SetField("MENSAJE1", "CUENTA " & account & " NO EXISTE")
        ElseIf Consults.Contains(code) Then
            Dim postings As XmlNode = j.Root.AppendChild(j.Document.CreateElement("POSTEOS"))
            For Each movement In Db.Rows("select mnemonico as ""NMEMONICO"", to_char(fecha, 'DD/MM/YYYY') as ""FECHA"", monto as ""MONTO"", saldo as ""SALDO"", tipo as ""TIPO"" " &
                                         "from dramevan.movimiento where numero = @p0 order by id", account)
                Dim posting As XmlNode = postings.AppendChild(j.Document.CreateElement("POSTEO"))
                For Each field In movement
                    posting.AppendChild(j.Document.CreateElement(field.Key)).InnerText = Convert.ToString(field.Value, Globalization.CultureInfo.InvariantCulture)
                Next
            Next
            j.SetField("SECUENCIA", Db.Row("select nextval('dramevan.operacion_id_seq') as id")("id"))
            j.SetField("MENSAJE1", CStr(row("nombre")) & " SALDO: " & CDec(row("saldo")).ToString("0.00", Globalization.CultureInfo.InvariantCulture))
        Else
            Dim operation = Db.Row("insert into dramevan.operacion (codigo, numero, total, agencia) values (@p0, @p1, @p2, @p3) returning id",
                                   code, account, If(j.Field("TOTAL") = "", Nothing, CObj(j.Amount("TOTAL"))), j.Attribute("agencia"))
            j.SetField("SECUENCIA", operation("id"))
            j.SetField("MENSAJE1", "OPERACION " & CStr(operation("id")) & " REGISTRADA")
        End If
        Return New transactionResponse With {.result = j.Document.OuterXml}
    End Function
End Class

Public Class transaction
    Public xml As String
End Class

Public Class transactionResponse
    Public result As String
End Class
