' Stand-in for the bank's message gateway to the card authorizer (proxy 006
' wsGestorTramas.wsProcesaTrama): it hands a message on to the authorizer over its socket (setting
' Autorizador, stubs/CardAuthorizer) and gives back the authorizer's answer as it came.
Imports System.Configuration
Imports System.Net.Sockets

<WebService(Namespace:="http://tempuri.org/")>
Public Class wsProcesaTrama
    Inherits WebService

    <WebMethod()>
    Public Function ProcesaTrama(ByVal sTramaIN As String) As String
        Dim address As String() = ConfigurationManager.AppSettings("Autorizador").Split(":"c)
        Using client As New TcpClient(address(0), CInt(address(1)))
            Dim stream As NetworkStream = client.GetStream()
            Dim message As Byte() = Text.Encoding.ASCII.GetBytes(sTramaIN)
            stream.Write(message, 0, message.Length)
            Dim buffer(1024) As Byte
            Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
            Return Text.Encoding.ASCII.GetString(buffer, 0, n)
        End Using
    End Function
End Class
