' Job L3: a request with fail-over between the switch servers (009 RequestDistributor, 008 messengers).
Public Class RequestDistributorTests

    <Fact>
    Public Sub SwitchesToTheNextServerWhenARequestFailsToConnect()
        Dim distributor As RequestDistributor = RequestDistributor.getInstance(TestFiles.Config())
        Dim ports As New List(Of Integer)
        For i As Integer = 1 To 3
            Dim messenger As New RetrieveMessenger()
            messenger.IOObject = New payment.RetrieveRequest()
            ' Each send throws because the port is closed, and the messenger keeps the address,
            ' port and timeout it was sent with.
            Assert.Throws(Of BelnoZoException)(Sub() distributor.sendMessage(messenger))
            Assert.Equal("127.0.0.1", messenger.IP)
            Assert.Equal(5000L, messenger.TimeOut)
            ports.Add(messenger.Port)
        Next
        ' The ports go 1, 9, 1: each failure moves to the next configured server and then wraps
        ' back to the first.
        Assert.Equal({TestFiles.ClosedPort1, TestFiles.ClosedPort2, TestFiles.ClosedPort1}, ports.ToArray())
    End Sub
End Class
