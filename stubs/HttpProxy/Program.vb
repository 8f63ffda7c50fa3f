' Stand-in for the bank's outbound web proxy, which some calls are forced through
' (wsMultasTotal's Talvatix consult): a plain HTTP forwarding proxy on 127.0.0.1 that passes each
' request on to the host its absolute URI names, on this machine only.
' Usage: HttpProxy [port]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 3128)
        Listen(port, "HttpProxy listening on 127.0.0.1:" & port, AddressOf Forward)
    End Sub

    ' Reads the request head, sends it to the target with an origin-form request line, then copies
    ' the rest both ways until either side closes.
    Private Sub Forward(ByVal client As TcpClient)
        Using client
            Try
                Dim inbound As NetworkStream = client.GetStream()
                Dim head As String = ReadHead(inbound)
                If head Is Nothing Then Return
                Dim lines As String() = head.Split({vbCrLf}, StringSplitOptions.None)
                Dim requestLine As String() = lines(0).Split(" "c)
                Dim target As New Uri(requestLine(1))
                If Not IPAddress.Parse(Dns.GetHostAddresses(target.Host)(0).ToString()).Equals(IPAddress.Loopback) Then
                    Dim refused As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 403 Forbidden" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                    inbound.Write(refused, 0, refused.Length)
                    Return
                End If
                Dim outHead As New StringBuilder(requestLine(0) & " " & target.PathAndQuery & " " & requestLine(2) & vbCrLf)
                For Each line As String In lines.Skip(1)
                    If Not line.StartsWith("Proxy-", StringComparison.OrdinalIgnoreCase) Then outHead.Append(line & vbCrLf)
                Next
                Using server As New TcpClient(IPAddress.Loopback.ToString(), target.Port)
                    Dim outbound As NetworkStream = server.GetStream()
                    Dim bytes As Byte() = Encoding.ASCII.GetBytes(outHead.ToString())
                    outbound.Write(bytes, 0, bytes.Length)
                    Dim upstream As New Thread(Sub() Copy(inbound, outbound)) With {.IsBackground = True}
                    upstream.Start()
                    Copy(outbound, inbound)
                End Using
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is UriFormatException
            End Try
        End Using
    End Sub

    ' The request line and headers, up to and including the blank line.
    Private Function ReadHead(ByVal s As Stream) As String
        Dim head As New StringBuilder()
        Do
            Dim b As Integer = s.ReadByte()
            If b < 0 Then Return Nothing
            head.Append(ChrW(b))
        Loop Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
        Return head.ToString()
    End Function

    Private Sub Copy(ByVal source As Stream, ByVal target As Stream)
        Try
            source.CopyTo(target)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub
End Module
