' Job W16 behind the licence check, which the card database never passes: the parts of wsVISA that
' the licensed operations run, called directly. The card authorizer stand-in and the database
' stand-in must be running (./start.sh).
Public Class VisaBehindTheLicenceTests

    Private Const Card As String = "4552100012345678"

    ' One exchange with the authorizer, as wsVISA's payment and its reversal make it.
    Private Shared Function Exchange(ByVal type As String, ByVal body As String) As String
        Dim message As String = "094777" & Now.ToString("HHmmss") & "BANCO DALDEVIO " & "0" & type & body.Length.ToString("000") & body & vbCrLf
        Assert.Equal(0, wspagosenlinea.wsVISA.Sockets.GetConnection())
        Try
            Return wspagosenlinea.wsVISA.Sockets.Connect(message)
        Finally
            wspagosenlinea.wsVISA.Sockets.CloseConn()
        End Try
    End Function

    <Fact>
    Public Sub PaysAndReversesThroughTheAuthorizer()
        Dim document As String = "1" & "778".PadLeft(16, "0"c)
        Dim paid As String = Exchange("6019", "094" & "000" & Card & "00000010000" & "00000000000" & "00000000000" & document)
        Assert.Equal(52, paid.Length)
        Assert.Equal("000", paid.Substring(0, 3))
        Assert.Equal(1150.5, CDbl(paid.Substring(38, 14).Trim() & "0"))
        Assert.Equal("000REVERSO APLICADO", Exchange("6020", "094" & "000" & Card & "00000010000" & document))
        Assert.Equal("025", Exchange("6020", "094" & "000" & Card & "00000010000" & document).Substring(0, 3))
        Assert.Equal("014", Exchange("6019", "094" & "000" & "4552109999999999" & "00000010000" & "00000000000" & "00000000000" & document).Substring(0, 3))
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
