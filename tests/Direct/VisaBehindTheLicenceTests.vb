Imports System.Reflection
Imports wspagosenlinea
Imports wspagosenlinea.wsVISA

' Job W16 behind the licence check, which the card database never passes: what each licensed
' operation of wsVISA runs after the check, in its order, through wsVISA's own members (the private
' ones through reflection) and with its frames as it builds them. The card authorizer stand-in and
' the database stand-in must be running (./start.sh).
Public Class VisaBehindTheLicenceTests

    Private Const Card As String = "4552100012345678"

    ' A member of wsVISA that a licensed operation runs after the check.
    Private Shared Function Behind(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(wsVISA).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static).Invoke(Nothing, args)
    End Function

    ' One exchange with the authorizer, as the operations make it: the header, the type with the
    ' body's length ("06019072"), the body and CRLF.
    Private Shared Function Exchange(ByVal type As String, ByVal body As String) As String
        Dim message As String = "094777" & Now.ToString("HHmmss") & "BANCO DALDEVIO " & "0" & type & body.Length.ToString("000") & body & vbCrLf
        Assert.Equal(0, Sockets.GetConnection())
        Try
            Return Sockets.Connect(message)
        Finally
            Sockets.CloseConn()
        End Try
    End Function

    Private Shared Function Authorizer(ByVal sql As String) As Object
        Return Stored("autorizador", sql)
    End Function

    ' PagoTarjeta: 6019, InsertaPago, fnObtieneNuevoSaldo and GetNewSaldo; RevPagoTarjeta: IsOnline,
    ' 6020 and ReversaPago, and the local-only path once nothing is online.
    <Fact>
    Public Sub PaysAndReversesACard()
        Dim documento As String = "1" & Now.ToString("HHmmssfff").PadLeft(16, "0"c)
        Dim before As Decimal = CDec(Authorizer("select saldo from tarjeta where numero = '" & Card & "' and organizacion = '094'"))
        Dim paid As String = Exchange("6019", "094" & "000" & Card & String.Format("{0:00000000000}", 100.0 * 100) & String.Format("{0:00000000000}", 0.0) & String.Format("{0:00000000000}", 0.0) & documento)
        Assert.Equal("000", paid.Substring(0, 3))
        Assert.Equal(before - 100D, CDec(paid.Substring(38, 14).Trim() & "0"))
        Dim pago = DirectCast(Behind("InsertaPago", VMoneda.Quetzales, VMedio.Cajas, Card, documento, 100.0, 0.0, 0.0, 0.0, 1, "1044", paid.Substring(3, 6), "A"), DatosRespuesta)
        Assert.Equal(0, pago.Codigo)
        Assert.Equal("A|100.00|" & paid.Substring(3, 6), Stored("visa", "select estado || '|' || monto || '|' || noauto from movimiento where clase = 'A' and documento = '" & documento & "'"))
        ' A payment taken offline (state D, as on a refused connection) lowers the new balance.
        Dim saldo As Double = CDbl(Behind("fnObtieneNuevoSaldo", VMoneda.Quetzales, Card))
        Behind("InsertaPago", VMoneda.Quetzales, VMedio.Cajas, Card, documento & "D", 40.0, 0.0, 0.0, 0.0, 1, "1044", "000000", "D")
        Assert.Equal(saldo - 40, CDbl(Behind("fnObtieneNuevoSaldo", VMoneda.Quetzales, Card)))
        Assert.StartsWith("Q. 150.25;Q. ", CStr(Behind("GetNewSaldo", Card, 94)))

        Assert.True(wsVISA.IsOnline(VMoneda.Quetzales, Card, documento, 100))
        Assert.Equal("000REVERSO APLICADO", Exchange("6020", "094" & "000" & Card & String.Format("{0:00000000000}", 100.0 * 100) & documento))
        Assert.Equal(0, DirectCast(Behind("ReversaPago", VMoneda.Quetzales, Card, documento, 100.0), DatosRespuesta).Codigo)
        Assert.Equal(before, CDec(Authorizer("select saldo from tarjeta where numero = '" & Card & "' and organizacion = '094'")))
        Assert.True(CBool(Authorizer("select reversada from transaccion where tipo = '6019' and documento = '" & documento & "'")))
        ' Reversed, it is no longer online: a second reversal is local only and finds nothing.
        Assert.False(wsVISA.IsOnline(VMoneda.Quetzales, Card, documento, 100))
        Assert.Equal(1, DirectCast(Behind("ReversaPago", VMoneda.Quetzales, Card, documento, 100.0), DatosRespuesta).Codigo)
        Assert.Equal("025", Exchange("6020", "094" & "000" & Card & String.Format("{0:00000000000}", 100.0 * 100) & documento).Substring(0, 3))
    End Sub

    ' AdelantoEfectivo: ValidaRetiro, 6022 and InsertaRetiro; RevAdelantoEfectivo: 6023 and ReversaRetiro.
    <Fact>
    Public Sub AdvancesCashAndReversesIt()
        Dim documento As String = "1" & Now.ToString("HHmmssfff").PadLeft(16, "0"c)
        ' The agency's code allows up to 2000 of this card.
        Assert.Equal(1, DirectCast(Behind("ValidaRetiro", "094", Card, 2500.0, 1, "1044", "RA-1001"), DatosRespuesta).Codigo)
        Assert.Equal(0, DirectCast(Behind("ValidaRetiro", "094", Card, 500.0, 1, "1044", "RA-1001"), DatosRespuesta).Codigo)
        Dim frame As String = "094" & "000" & Card & String.Format("{0:00000000000}", 500.0 * 100) & "0829" & "00002000000001" & documento
        Dim advanced As String = Exchange("6022", frame)
        Assert.Equal("000", advanced.Substring(0, 3))
        Assert.Equal(0, DirectCast(Behind("InsertaRetiro", VMoneda.Quetzales, Card, documento, 500.0, documento, 1, "1044", advanced.Substring(3, 6), "A", "RA-1001"), DatosRespuesta).Codigo)
        Assert.Equal("A|500.00|RA-1001", Stored("visa", "select estado || '|' || monto || '|' || codigo_agencia from movimiento where clase = 'R' and documento = '" & documento & "'"))
        ' A card's expiry other than the authorizer's is refused.
        Assert.Equal("054", Exchange("6022", frame.Replace("0829", "0130")).Substring(0, 3))

        Assert.Equal("000", Exchange("6023", "094" & "000" & Card & String.Format("{0:00000000000}", 500.0 * 100) & "000000001" & documento))
        Assert.Equal(0, DirectCast(Behind("ReversaRetiro", VMoneda.Quetzales, Card, documento, 500.0), DatosRespuesta).Codigo)
        Assert.True(CBool(Stored("visa", "select reversado from movimiento where clase = 'R' and documento = '" & documento & "'")))
        Assert.True(CBool(Authorizer("select reversada from transaccion where tipo = '6022' and documento = '" & documento & "'")))
    End Sub

    ' Extrafinanciamiento_001 (5003), 002 (5001 and Inserta_Retiro_Extra) and 003 (UltimoCorrExtraFin,
    ' 5002 and ReversaRetiroExtra), with the rate of ExtraPromTarjeta.
    <Fact>
    Public Sub FinancesAnExtraAndReversesIt()
        Dim noDoc As String = Now.ToString("HHmmssfff")
        Dim documento As String = "1" & noDoc.PadLeft(16, "0"c)
        Dim extra As New ExtraPromTarjeta(Card)
        Assert.Equal(0, extra.ValidaMontoxPlazo(5000, 12, 94).Codigo)
        Dim atributos As String = extra.CalcularExtra(5000, 12, Nothing, 94).Atributo
        Assert.Equal("120150", atributos)
        Dim standing As String = Exchange("5003", "094" & Card.PadLeft(19, "0"c))
        Assert.Equal(192, standing.Length)
        Dim available As Double = CDbl(standing.Substring(64, 15))

        Dim financed As String = Exchange("5001", "094" & Card.PadLeft(19, "0"c) & "000000001" & String.Format("{0:000}", 12) & "1" & CStr(Math.Round(5000.0, 2) * 100).PadLeft(11, "0"c) & atributos)
        Assert.Equal("000", financed.Substring(0, 3))
        Assert.Equal("PEREZ LOPEZ", financed.Substring(78, 30).Split("/"c)(0))
        Dim correlativo As Integer = CInt(financed.Substring(284, 2))
        Assert.Equal(0, DirectCast(Behind("Inserta_Retiro_Extra", 2, VMoneda.Quetzales, Card, documento, 5000.0, documento, 1, "1044", financed.Substring(3, 6), 12, "A", CLng(correlativo), "*", atributos), DatosRespuesta).Codigo)
        Assert.Equal(available - 5000, CDbl(Exchange("5003", "094" & Card.PadLeft(19, "0"c)).Substring(64, 15)))
        ' Beyond the extra-financing limit.
        Assert.Equal("051", Exchange("5001", "094" & Card.PadLeft(19, "0"c) & "000000001" & "012" & "1" & CStr(999999.0 * 100).PadLeft(11, "0"c) & atributos).Substring(0, 3))

        Dim ultimo As Integer = CInt(Behind("UltimoCorrExtraFin", 94, Card, 12, documento))
        Assert.Equal(correlativo, ultimo)
        Dim reversed As String = Exchange("5002", "094" & Card.PadLeft(19, "0"c) & "000000001" & String.Format("{0:000}", 12) & String.Format("{0:00}", ultimo))
        Assert.Equal("000", reversed.Substring(0, 3))
        Assert.Equal(0, DirectCast(Behind("ReversaRetiroExtra", 2, VMoneda.Quetzales, Card, documento, 0.0, CLng(CInt(reversed.Substring(0, 3))), 12), DatosRespuesta).Codigo)
        Assert.True(CBool(Stored("visa", "select reversado from movimiento where clase = 'E' and documento = '" & documento & "'")))
        Assert.Equal(available, CDbl(Exchange("5003", "094" & Card.PadLeft(19, "0"c)).Substring(64, 15)))
        Assert.Equal(0, CInt(Behind("UltimoCorrExtraFin", 94, Card, 12, documento)))
    End Sub

    ' The least amount of a term, and the rate of the card's BIN or of a promotion.
    <Fact>
    Public Sub RatesAnExtraFinancing()
        Dim extra As New wspagosenlinea.ExtraPromTarjeta(Card)
        Assert.Equal(0, extra.ValidaMontoxPlazo(5000, 12, 94).Codigo)
        Assert.Equal(-1, extra.ValidaMontoxPlazo(1500, 12, 94).Codigo)
        Assert.Equal("120150", extra.CalcularExtra(5000, 12, Nothing, 94).Atributo)
        Assert.Equal("No se encontro tasa, favor verifique plazo y numero de tarjeta", extra.CalcularExtra(5000, 18, Nothing, 94).Mensajes)
        Assert.Equal("La fecha esta fuera del rango permitido", extra.CalcularExtra(5000, 12, "VERANO2020", 94).Mensajes)
        Assert.Equal(0, extra.CalcularExtra(5000, 12, "CUOTAS", 94).Codigo)
    End Sub
End Class
