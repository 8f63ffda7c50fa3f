' Job W01: the XMLIn dispatcher of PAGOSENLINEA (006 WebService1.asmx.vb) on the running host.
Public Class DispatcherTests

    <Fact>
    Public Sub AnswersTheEchoCode8000()
        ' An echo request carries no fields, only the code, an empty VALIDACION and SECUENCIA 0.
        Dim reply = Host.XMLIn(Host.Request("8000", "", "0"))
        Assert.Equal("0", Host.Field(reply, "retorno"))
        Assert.Equal("S", Host.Field(reply, "VALIDACION"))
        ' The reply's root is its second child, after the XML declaration. The host must stamp
        ' time-senwsbco, which the request sends empty.
        Assert.NotEqual("", reply.ChildNodes(1).Attributes("time-senwsbco").Value)
    End Sub

    <Fact>
    Public Sub RefusesACodeThatNothingHandles()
        Dim reply = Host.XMLIn(Host.Request("7777", "", "0"))
        Assert.Equal("1", Host.Field(reply, "retorno"))
        Assert.Equal("N", Host.Field(reply, "VALIDACION"))
        Assert.Equal("Transacción no válida para llamar al web service", Host.Field(reply, "texto_error"))
        ' A handled code whose branch gives no answer gets the same refusal.
        Assert.Equal("Transacción no válida para llamar al web service", Host.Field(Host.XMLIn(Host.Request("111", "", "0")), "texto_error"))
    End Sub

    <Fact>
    Public Sub DescribesItsWebMethods()
        ' Each WebMethod named here must appear as an operation in the service description the
        ' host serves at ?wsdl.
        Dim wsdl As String = Host.Fetch("WebService1.asmx?wsdl")
        For Each method As String In {"XMLIn", "PagoTarjeta", "IsGood", "ConsultaTelefonica", "strConsultaSegurosDaldevio", "ConsultaMultas"}
            Assert.Contains("<wsdl:operation name=""" & method & """>", wsdl)
        Next
        ' A second service on the same host is described the same way.
        Assert.Contains("<wsdl:operation name=""Transaccion"">", Host.Fetch("wsJALRAVO.asmx?wsdl"))
    End Sub
End Class
