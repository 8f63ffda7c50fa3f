' Stand-in for the Citi card service (proxy 006 BrinoTia.Service_Transaction): verifies a card and
' applies or reverses a payment to it, on the cards and transactions it keeps (schema brinotia_ws).
' Only the DATA part of the messages is read and answered; the proxy reads nothing else.
<WebService(Namespace:="http://microsoft.com/webservices/")>
Public Class Service_Transaction
    Inherits WebService

    <WebMethod()>
    Public Function TC_VerifyCard(ByVal CARD_FILE As CardRequest) As <System.Xml.Serialization.XmlElement("CARD_FILE")> CardRequest
        Dim row = Db.Row("select nombre from brinotia_ws.tarjeta where numero = @p0", CARD_FILE.DATA.CARD_NUMBER)
        CARD_FILE.DATA.RSP_CODE = If(row Is Nothing, "14", "00")
        CARD_FILE.DATA.RETURN_MESSAGE = If(row Is Nothing, "TARJETA INVALIDA", CStr(row("nombre")))
        Return CARD_FILE
    End Function

    ' TRANSACCION 20 pays MONTO_ORIGEN under REFERENCE; 70 reverses the payment with that REFERENCE.
    <WebMethod()>
    Public Function TC_Transaction(ByVal CARD_FILE As PaymentRequest) As <System.Xml.Serialization.XmlElement("CARD_FILE")> PaymentResponse
        Dim d As PaymentData = CARD_FILE.DATA
        Dim answer As New PaymentResponse With {.DATA = New PaymentResult With {.REFERENCE = d.REFERENCE, .TRANSACCION = d.TRANSACCION, .FECHA = d.FECHA, .NUM_AUTOR = "000000"}}
        Dim result As PaymentResult = answer.DATA
        If Db.Row("select 1 from brinotia_ws.tarjeta where numero = @p0", d.PLASTICO) Is Nothing Then
            result.RSP_CODE = "14" : result.RETURN_MESSAGE = "TARJETA INVALIDA"
        ElseIf d.TRANSACCION = "20" Then
            Dim amount As Decimal = Decimal.Parse(d.MONTO_ORIGEN, Globalization.CultureInfo.InvariantCulture)
            Dim paid = Db.Row("insert into brinotia_ws.transaccion (referencia, plastico, monto) values (@p0, @p1, @p2) on conflict do nothing returning autorizacion", d.REFERENCE, d.PLASTICO, amount)
            If paid Is Nothing Then
                result.RSP_CODE = "94" : result.RETURN_MESSAGE = "Referencia duplicada"
            Else
                Db.Execute("update brinotia_ws.tarjeta set saldo = saldo - @p1 where numero = @p0", d.PLASTICO, amount)
                result.RSP_CODE = "00" : result.RETURN_MESSAGE = "Aprobada" : result.NUM_AUTOR = CStr(paid("autorizacion"))
            End If
        Else
            Dim payment = Db.Row("select estado, monto from brinotia_ws.transaccion where referencia = @p0 and plastico = @p1", d.REFERENCE, d.PLASTICO)
            If payment Is Nothing Then
                result.RSP_CODE = "25" : result.RETURN_MESSAGE = "Referencia no existe"
            ElseIf CStr(payment("estado")) = "R" Then
                result.RSP_CODE = "12" : result.RETURN_MESSAGE = "Transaccion ya fue reversada anteriomente"
            Else
                Db.Execute("update brinotia_ws.transaccion set estado = 'R' where referencia = @p0", d.REFERENCE)
                Db.Execute("update brinotia_ws.tarjeta set saldo = saldo + @p1 where numero = @p0", d.PLASTICO, payment("monto"))
                result.RSP_CODE = "00" : result.RETURN_MESSAGE = "Ok"
            End If
        End If
        Return answer
    End Function
End Class

<System.Xml.Serialization.XmlType([Namespace]:="http://microsoft.com/webservices/")>
Public Class CardRequest
    Public DATA As CardData
End Class

<System.Xml.Serialization.XmlType([Namespace]:="http://microsoft.com/webservices/")>
Public Class CardData
    Public CARD_NUMBER, RSP_CODE, NUM_AUTOR, RETURN_MESSAGE, FECHA As String
End Class

<System.Xml.Serialization.XmlType([Namespace]:="http://microsoft.com/webservices/")>
Public Class PaymentRequest
    Public DATA As PaymentData
End Class

<System.Xml.Serialization.XmlType([Namespace]:="http://microsoft.com/webservices/")>
Public Class PaymentData
    Public REFERENCE, TRANSACCION, PLASTICO, DOCUMENTO, MONEDA_ORIGEN, MONEDA_DESTINO, MONTO_ORIGEN, MONTO_DESTINO, TIPO_TRANSACCION,
           DESCRIPCION, SUCURSAL, USUARIO, NUM_CHEQUE, NUM_BANCO, NUM_CUENTA, CHQ_ORIGEN, NUM_AUTOR, FECHA As String
End Class

<System.Xml.Serialization.XmlType([Namespace]:="http://microsoft.com/webservices/")>
Public Class PaymentResponse
    Public DATA As PaymentResult
End Class

<System.Xml.Serialization.XmlType([Namespace]:="http://microsoft.com/webservices/")>
Public Class PaymentResult
    Public REFERENCE, TRANSACCION, RSP_CODE, NUM_AUTOR, RETURN_MESSAGE, FECHA As String
End Class
