Imports System.ServiceModel

' Job P3: part 001's WCF service on the host (/GanasGanas), through its contract, with the
' promotion's database (stubs/db/ganasganas.sql).
Public Class ParticipantTests

    <Fact>
    Public Sub P3_RegistersAParticipantOnce()
        Dim service As wsGanasGanas.IService1 = New ChannelFactory(Of wsGanasGanas.IService1)(New BasicHttpBinding(),
            New EndpointAddress(Url & "GanasGanas/Service1.svc")).CreateChannel()
        Dim dpi As String = Now.ToString("MMddHHmmssfff")
        Dim request As String = "<participante><dpi>" & dpi & "</dpi><nombre>MARTA ELENA SOLARES</nombre><telefono>55667788</telefono>" &
                                "<correo>marta.solares@correo.example</correo></participante>"
        Dim reply As String = service.Registra_Participante(request)
        Assert.Equal("Participante registrado con el numero " & CStr(Stored("ganasganas", "select participante from participante where dpi = '" & dpi & "'")), reply)
        Assert.StartsWith("ERROR", service.Registra_Participante(request))
        Assert.StartsWith("ERROR", service.Registra_Participante("<participante><nombre>SIN DPI</nombre></participante>"))
    End Sub

    ' Each answered registration is stored, also when several come at once and one follows a
    ' refused one on the same pooled connection.
    <Fact>
    Public Sub P3_StoresEveryAnsweredRegistration()
        ' A channel each, as Mono's channel takes one call at a time.
        Dim factory As New ChannelFactory(Of wsGanasGanas.IService1)(New BasicHttpBinding(), New EndpointAddress(Url & "GanasGanas/Service1.svc"))
        factory.Open()
        Dim prefix As String = Now.ToString("MMddHHmmss")
        Dim registra = Function(dpi As String) factory.CreateChannel().Registra_Participante("<participante><dpi>" & dpi & "</dpi><nombre>PARTICIPANTE " & dpi & "</nombre></participante>")
        Dim replies As New Concurrent.ConcurrentDictionary(Of String, String)
        Threading.Tasks.Parallel.For(0, 12, Sub(i) replies(prefix & "P" & i) = registra(prefix & "P" & i))
        For i As Integer = 0 To 3
            Assert.StartsWith("ERROR", registra(prefix & "P" & i))
            replies(prefix & "S" & i) = registra(prefix & "S" & i)
        Next
        For Each reply In replies
            Assert.Equal("Participante registrado con el numero " & CStr(Stored("ganasganas", "select participante from participante where dpi = '" & reply.Key & "'")), reply.Value)
        Next
    End Sub
End Class
