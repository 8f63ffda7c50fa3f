' Stand-in for the card processor's early payments of extra-financing (proxy 006
' wsAdmEXVC.PagosanticipadosEXVC): what paying some quotas (Parcial) or all the balance (Total) comes
' to, with its surcharge when charged, the payment and its reversal by document (schema exvc). The
' licence text the bank sends is taken and not examined.
<WebService(Namespace:="http://tc.banco.example/extras")>
Public Class PagosAnticipadosEXVC
    Inherits WebService

    Public Enum Monedas
        Quetzales
        Dolares
    End Enum
    Public Enum TipoPagoExtra
        Parcial
        Total
    End Enum
    Public Enum CobraRecargo
        SI
        NO
    End Enum
    Public Enum CorreFechas
        SI
        NO
    End Enum
    Public Enum Medio
        Cajas
        Vianet
        Bamcel
    End Enum

    Public Class DatosExtra
        Public NoAuto As String, FechaInicio As String, FechaFinal As String, NoCuotas As Integer, MontoPago As Double, NuevoSaldo As Double
        Public FechaReinicioCFechas As String, FechaReinicioSFechas As String, ValorRecargo As Double
    End Class
    Public Class RespuestaExtra
        Public CodigoRes As Integer, Descripcion As String, NoAuto As String, Extra As DatosExtra
    End Class
    Public Class DatosRespuesta
        Public Codigo As Integer, Descripcion As String, ErrorInterno As String, NoAuto As String
    End Class

    ' What paying early comes to, or Nothing when the card has no such extra-financing.
    Private Shared Function Quote(ByVal tarjeta As String, ByVal moneda As Monedas, ByVal noAuto As String, ByVal tipo As TipoPagoExtra, ByVal cuotas As Integer, ByVal cobra As CobraRecargo) As DatosExtra
        Dim e = Db.Row("select cuotas - pagadas as pendientes, cuota, saldo, recargo, proximo from exvc.extra where tarjeta = @p0 and moneda = @p1 and noauto = @p2", tarjeta, CInt(moneda), noAuto)
        If e Is Nothing Then Return Nothing
        Dim pending As Integer = CInt(e("pendientes"))
        If tipo = TipoPagoExtra.Total OrElse cuotas > pending Then cuotas = pending
        Dim capital As Decimal = Math.Min(cuotas * CDec(e("cuota")), CDec(e("saldo")))
        Dim surcharge As Decimal = If(cobra = CobraRecargo.SI, Math.Round(capital * CDec(e("recargo")), 2), 0D)
        Dim nextDate As Date = CDate(e("proximo"))
        Return New DatosExtra With {.NoAuto = noAuto, .NoCuotas = cuotas, .MontoPago = capital, .ValorRecargo = surcharge, .NuevoSaldo = CDec(e("saldo")) - capital,
                                    .FechaReinicioCFechas = nextDate.AddMonths(cuotas).ToString("dd/MM/yyyy"), .FechaReinicioSFechas = nextDate.ToString("dd/MM/yyyy")}
    End Function

    <WebMethod()>
    Public Function ConsultaExtraEspecifico(ByVal Cuenta As String, ByVal Moneda As Monedas, ByVal NoAuto As String, ByVal TipoPago As TipoPagoExtra, ByVal NoCuotas As Integer, ByVal CobraRecargo As CobraRecargo, ByVal Licencia As String) As RespuestaExtra
        Dim extra As DatosExtra = Quote(Cuenta, Moneda, NoAuto, TipoPago, NoCuotas, CobraRecargo)
        If extra Is Nothing Then Return New RespuestaExtra With {.CodigoRes = 1, .Descripcion = "LA TARJETA NO TIENE EXTRAFINANCIAMIENTO " & NoAuto}
        Return New RespuestaExtra With {.CodigoRes = 0, .Descripcion = "", .NoAuto = NoAuto, .Extra = extra}
    End Function

    <WebMethod()>
    Public Function AnticipoPago(ByVal Medio As Medio, ByVal Tarjeta As String, ByVal Moneda As Monedas, ByVal Efectivo As Double, ByVal ChequeP As Double, ByVal ChequeL As Double, ByVal ChequeE As Double, ByVal NoAuto As String, ByVal TipoPago As TipoPagoExtra, ByVal CorreFec As CorreFechas, ByVal CobraRec As CobraRecargo, ByVal Licencia As String, ByVal Agencia As Integer, ByVal usuario As String) As DatosRespuesta()
        Dim e = Db.Row("select cuotas - pagadas as pendientes, cuota from exvc.extra where tarjeta = @p0 and moneda = @p1 and noauto = @p2", Tarjeta, CInt(Moneda), NoAuto)
        If e Is Nothing Then Return {New DatosRespuesta With {.Codigo = 1, .Descripcion = "LA TARJETA NO TIENE EXTRAFINANCIAMIENTO " & NoAuto}}
        Dim paid As Decimal = CDec(Efectivo + ChequeP + ChequeL + ChequeE)
        ' A partial payment pays the whole quotas the money covers.
        Dim quotas As Integer = If(TipoPago = TipoPagoExtra.Total, CInt(e("pendientes")), CInt(Math.Floor(paid / CDec(e("cuota")))))
        Dim extra As DatosExtra = Quote(Tarjeta, Moneda, NoAuto, TipoPago, quotas, CobraRec)
        If extra.NoCuotas = 0 OrElse paid <> CDec(extra.MontoPago + extra.ValorRecargo) Then Return {New DatosRespuesta With {.Codigo = 2, .Descripcion = "EL MONTO RECIBIDO NO CUBRE EL PAGO ANTICIPADO: " & CDec(extra.MontoPago + extra.ValorRecargo).ToString("0.00", Globalization.CultureInfo.InvariantCulture)}}
        Dim payment = Db.Row("insert into exvc.pago (tarjeta, moneda, noauto, cuotas, capital, recargo, agencia, usuario) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7) returning documento",
                             Tarjeta, CInt(Moneda), NoAuto, extra.NoCuotas, CDec(extra.MontoPago), CDec(extra.ValorRecargo), Agencia, usuario)
        Db.Execute("update exvc.extra set pagadas = pagadas + @p3, saldo = saldo - @p4 where tarjeta = @p0 and moneda = @p1 and noauto = @p2", Tarjeta, CInt(Moneda), NoAuto, extra.NoCuotas, CDec(extra.MontoPago))
        Return {New DatosRespuesta With {.Codigo = 0, .Descripcion = CStr(payment("documento")), .NoAuto = NoAuto & "-" & CStr(payment("documento"))}}
    End Function

    <WebMethod()>
    Public Function AnticipoPagoReversa(ByVal Tarjeta As String, ByVal Moneda As Monedas, ByVal MontoTotal As Double, ByVal Documento As String, ByVal Licencia As String) As DatosRespuesta()
        Dim reversed = Db.Row("update exvc.pago set estado = 'R' where documento::text = @p0 and tarjeta = @p1 and moneda = @p2 and capital + recargo = @p3 and estado = 'A' returning noauto, cuotas, capital",
                              Documento.Trim(), Tarjeta, CInt(Moneda), CDec(MontoTotal))
        If reversed Is Nothing Then Return {New DatosRespuesta With {.Codigo = 3, .Descripcion = "NO EXISTE EL PAGO " & Documento & " POR ESE MONTO"}}
        Db.Execute("update exvc.extra set pagadas = pagadas - @p3, saldo = saldo + @p4 where tarjeta = @p0 and moneda = @p1 and noauto = @p2", Tarjeta, CInt(Moneda), reversed("noauto"), reversed("cuotas"), reversed("capital"))
        Return {New DatosRespuesta With {.Codigo = 0, .Descripcion = "REVERSA DEL DOCUMENTO " & Documento.Trim()}}
    End Function
End Class
