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
End Class
