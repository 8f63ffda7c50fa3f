' What the socket stand-ins share (linked into stubs/CardAuthorizer,
' stubs/SmtpServer and stubs/ldap/LdapFront): accept connections on 127.0.0.1 and serve each on a
' thread of its own.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Listener
    ' Never returns; banner is the line written once it listens.
    Public Sub Listen(ByVal port As Integer, ByVal banner As String, ByVal serve As Action(Of TcpClient))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine(banner)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub
End Module
