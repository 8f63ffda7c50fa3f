' Stand-in for the social-security institute's payment service for employer receipts (proxy 006
' wsPagoLORLETIX.Service): a payment is requested against a receipt it knows (online) or as the
' bank took it (offline), then confirmed or annulled (schema lorletix_ws).
<WebService(Namespace:="http://tempuri.org/")>
Public Class PagoLORLETIX
    Inherits WebService

    Public Enum Medio
        Cajas
        DrameRix
        TALLETRACel
    End Enum

    Public Class RespuestaSolicitudLORLETIX
        Public CodigoRespuesta As String, MensajeRespuesta As String, MensajeRespuestaUsuario As String
        Public NombrePatrono As String, NumeroOperacion As String, NoTransaccion As String
    End Class

    Public Class RespuestaPagoLORLETIX
        Public CodigoRespuesta As String, MensajeRespuesta As String, NumeroOperacion As String, FechaTransaccion As String, MarcaCaja As String
    End Class

    Public Class ReversaPagoLORLETIX
        Public CodigoRespuesta As String, MensajeRespuesta As String
    End Class

    Private Shared Function Refused(ByVal code As String, ByVal message As String) As RespuestaSolicitudLORLETIX
        Return New RespuestaSolicitudLORLETIX With {.CodigoRespuesta = code, .MensajeRespuesta = message, .MensajeRespuestaUsuario = message}
    End Function

    <WebMethod()>
    Public Function SolicitudPagoLORLETIX(ByVal MedioPago As Medio, ByVal Agencia As String, ByVal CodigoRecibo As String, ByVal NumeroRecibo As String, ByVal Efectivo As Double, ByVal ChequesE As Double, ByVal ChequesP As Double, ByVal MontoTotalPagar As Double, ByVal FechaVencimiento As String, ByVal FirmaElectronica As String, ByVal Usuario As String, ByVal OffLine As Boolean, ByVal Nombre_Patrono As String) As RespuestaSolicitudLORLETIX
        Dim receipt = Db.Row("select patrono, monto, vencimiento, firma, pagado from lorletix_ws.recibo where codigo = @p0 and numero = @p1", CodigoRecibo, NumeroRecibo)
        Dim name As String = Nombre_Patrono
        If receipt IsNot Nothing AndAlso CBool(receipt("pagado")) Then Return Refused("2", "EL RECIBO " & NumeroRecibo & " YA FUE PAGADO")
        If Not OffLine Then
            If receipt Is Nothing Then Return Refused("1", "EL RECIBO " & CodigoRecibo & "-" & NumeroRecibo & " NO EXISTE")
            If CStr(receipt("firma")) <> FirmaElectronica OrElse CStr(receipt("vencimiento")) <> FechaVencimiento Then Return Refused("3", "LA FIRMA ELECTRONICA NO CORRESPONDE AL RECIBO")
            If CDec(receipt("monto")) <> CDec(MontoTotalPagar) Then Return Refused("4", "EL MONTO A PAGAR NO ES EL DEL RECIBO: " & CDec(receipt("monto")).ToString("0.00", Globalization.CultureInfo.InvariantCulture))
            name = CStr(receipt("patrono"))
        End If
        If CDec(Efectivo + ChequesE + ChequesP) <> CDec(MontoTotalPagar) Then Return Refused("5", "LA FORMA DE PAGO NO SUMA EL MONTO A PAGAR")
        Dim operation = Db.Row("insert into lorletix_ws.operacion (no_transaccion, codigo, numero, patrono, monto, efectivo, cheques_p, cheques_e, agencia, usuario, offline) " &
                               "values (to_char(localtimestamp, 'YYYYMMDDHH24MISSMS'), @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9) returning id, no_transaccion",
                               CodigoRecibo, NumeroRecibo, name, CDec(MontoTotalPagar), CDec(Efectivo), CDec(ChequesP), CDec(ChequesE), Agencia, Usuario, OffLine)
        Return New RespuestaSolicitudLORLETIX With {.CodigoRespuesta = "0", .MensajeRespuesta = "", .MensajeRespuestaUsuario = "", .NombrePatrono = name,
                                                   .NumeroOperacion = CStr(operation("id")), .NoTransaccion = CStr(operation("no_transaccion"))}
    End Function

    <WebMethod()>
    Public Function ConfirmacionPagoLORLETIX(ByVal MedioPago As Medio, ByVal NoTransaccion As String, ByVal NoOperacion As String, ByVal Agencia As String, ByVal CodigoRecibo As String, ByVal NumeroRecibo As String, ByVal MontoTotalPagar As Double, ByVal Efectivo As Double, ByVal ChequesP As Double, ByVal ChequesE As Double, ByVal FechaVencimiento As String, ByVal FirmaElectronica As String, ByVal Usuario As String, ByVal TipoCheque As Integer, ByVal ChequeBanco As Integer, ByVal NumeroCheque As String, ByVal OffLine As Boolean, ByVal Nombre_Patrono As String) As RespuestaPagoLORLETIX
        Dim confirmed = Db.Row("update lorletix_ws.operacion set estado = 'C', marca_caja = 'MC' || lpad(id::text, 8, '0'), fecha = localtimestamp " &
                               "where id::text = @p0 and no_transaccion = @p1 and codigo = @p2 and numero = @p3 and monto = @p4 and estado = 'S' " &
                               "returning id, marca_caja, to_char(fecha, 'DD/MM/YYYY') as fecha", NoOperacion.Trim(), NoTransaccion.Trim(), CodigoRecibo, NumeroRecibo, CDec(MontoTotalPagar))
        If confirmed Is Nothing Then Return New RespuestaPagoLORLETIX With {.CodigoRespuesta = "6", .MensajeRespuesta = "NO HAY SOLICITUD DE PAGO " & NoOperacion & " PARA EL RECIBO"}
        Db.Execute("update lorletix_ws.recibo set pagado = true where codigo = @p0 and numero = @p1", CodigoRecibo, NumeroRecibo)
        Return New RespuestaPagoLORLETIX With {.CodigoRespuesta = "0", .MensajeRespuesta = "", .NumeroOperacion = CStr(confirmed("id")),
                                              .FechaTransaccion = CStr(confirmed("fecha")), .MarcaCaja = CStr(confirmed("marca_caja"))}
    End Function

    <WebMethod()>
    Public Function AnulacionPagoLORLETIX(ByVal MedioPago As Medio, ByVal NoTransaccion As String, ByVal Agencia As String, ByVal NoOperacion As String, ByVal MarcaCaja As String, ByVal FechaTransaccion As String, ByVal Usuario As String, ByVal Motivo As String, ByVal CodigoRecibo As String, ByVal NumeroRecibo As String, ByVal MontoTotalPagar As Double, ByVal Efectivo As Double, ByVal ChequesP As Double, ByVal ChequesE As Double, ByVal FechaVencimiento As String, ByVal FirmaElectronica As String, ByVal OffLine As Boolean) As ReversaPagoLORLETIX
        Dim annulled = Db.Row("update lorletix_ws.operacion set estado = 'A' where id::text = @p0 and no_transaccion = @p1 and marca_caja = @p2 and estado = 'C' returning codigo, numero",
                              NoOperacion, NoTransaccion, MarcaCaja)
        If annulled Is Nothing Then Return New ReversaPagoLORLETIX With {.CodigoRespuesta = "7", .MensajeRespuesta = "NO EXISTE EL PAGO " & NoOperacion & " CON MARCA " & MarcaCaja}
        Db.Execute("update lorletix_ws.recibo set pagado = false where codigo = @p0 and numero = @p1", annulled("codigo"), annulled("numero"))
        Return New ReversaPagoLORLETIX With {.CodigoRespuesta = "0", .MensajeRespuesta = ""}
    End Function
End Class
