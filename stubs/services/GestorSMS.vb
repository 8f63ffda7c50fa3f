' Stand-in for the bank's SMS/e-mail notification gateway (client: part 002's GestorSMS proxy,
' SOAP 1.1 document/literal wrapped). Of the gateway's operations it answers the one that proxy's
' 12-argument enviarMensaje sends on the wire, enviarMensaje1: it records the notification in
' gestor_sms.notificacion (it does not deliver it) and answers "OK <id>", the recorded notification's
' id; it refuses, recording nothing, with "ERROR: <reason>" when Destino is empty or TipoEnvio
' is not EMAIL or SMS.
<WebService(Namespace:="http://tempuri.org/")>
Public Class GestorSMS
    Inherits WebService

    ' Moneda (TipoMoneda) and TipoEnvio (TipoMensaje) are enums serialized by member name.
    <WebMethod()>
    Public Function enviarMensaje1(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String,
                                   ByVal Moneda As String, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String,
                                   ByVal TipoEnvio As String, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String) As String
        Dim tipo As String = If(TipoEnvio, "").Trim()
        Dim destination As String = If(Destino, "").Trim()
        If destination = "" Then Return "ERROR: DESTINO VACIO"
        If tipo <> "EMAIL" AndAlso tipo <> "SMS" Then Return "ERROR: TIPO DE ENVIO " & tipo & " NO VALIDO"
        Dim row = Db.Row("insert into gestor_sms.notificacion (codigo_cliente, producto, canal, cuenta, moneda, mensaje, monto_tran, oficina, tipo_envio, destino, fecha, secuencial) " &
                         "values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11) returning id",
                         CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, tipo, destination, fecha, secuencial)
        Return "OK " & CStr(row("id"))
    End Function
End Class
