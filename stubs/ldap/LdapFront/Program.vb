' Bind-name front for the LDAP stand-in of the bank directory that clsLDAP opens.
' Active Directory accepts a down-level logon name ("corp.example\usrServicioLdap") or a UPN
' ("usrServicioLdap@corp.example") as the name of a simple bind; slapd accepts only a DN there
' and answers invalidDNSyntax. This front listens on 127.0.0.1:<port>, passes every LDAP message
' to slapd unchanged, except a simple bind whose name is DOMAIN\user or user@domain: that one
' goes on as a SASL PLAIN bind for "user@domain" with the same password, which slapd maps to an
' entry (authz-regexp in stubs/ldap/slapd.conf) and checks against its userPassword.
' Usage: LdapFront <listen port> <slapd port>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks

Module Program
    Private slapdPort As Integer

    Sub Main(args As String())
        Dim listenPort = Integer.Parse(args(0))
        slapdPort = Integer.Parse(args(1))
        Listen(listenPort, $"LDAP bind-name front on 127.0.0.1:{listenPort} -> slapd on 127.0.0.1:{slapdPort}", AddressOf Serve)
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Using server As New TcpClient()
                Try
                    server.Connect(IPAddress.Loopback, slapdPort)
                Catch ex As SocketException
                    Console.WriteLine("slapd unreachable: " & ex.Message)
                    Return
                End Try
                Dim fromClient = client.GetStream(), toServer = server.GetStream()
                Dim answers = Task.Run(Sub()
                                           Try
                                               toServer.CopyTo(fromClient)
                                               client.Client.Shutdown(SocketShutdown.Send)
                                           Catch ex As Exception
                                           End Try
                                       End Sub)
                Try
                    Do
                        Dim message = ReadMessage(fromClient)
                        If message Is Nothing Then Exit Do
                        message = RewriteBind(message)
                        toServer.Write(message, 0, message.Length)
                    Loop
                    server.Client.Shutdown(SocketShutdown.Send)
                Catch ex As Exception
                End Try
                answers.Wait()
            End Using
        End Using
    End Sub

    ' One BER element (an LDAPMessage) read whole, or Nothing at the end of the stream.
    Private Function ReadMessage(s As Stream) As Byte()
        Dim head As New MemoryStream()
        Dim tag = s.ReadByte()
        If tag < 0 Then Return Nothing
        head.WriteByte(CByte(tag))
        Dim first = ReadByteOrFail(s)
        head.WriteByte(first)
        Dim length As Long = first
        If first >= &H80 Then
            length = 0
            For i = 1 To first And &H7F
                Dim b = ReadByteOrFail(s)
                head.WriteByte(b)
                length = (length << 8) Or b
            Next
        End If
        Dim body(CInt(length) - 1) As Byte
        s.ReadExactly(body, 0, body.Length)
        head.Write(body, 0, body.Length)
        Return head.ToArray()
    End Function

    Private Function ReadByteOrFail(s As Stream) As Byte
        Dim b = s.ReadByte()
        If b < 0 Then Throw New EndOfStreamException()
        Return CByte(b)
    End Function

    ' Reads the tag and length at pos; returns the content's start and sets length.
    Private Function Header(buf As Byte(), pos As Integer, ByRef length As Integer) As Integer
        Dim first = buf(pos + 1)
        If first < &H80 Then
            length = first
            Return pos + 2
        End If
        length = 0
        For i = 0 To (first And &H7F) - 1
            length = (length << 8) Or buf(pos + 2 + i)
        Next
        Return pos + 2 + (first And &H7F)
    End Function

    Private Function Tlv(tag As Byte, ParamArray parts As Byte()()) As Byte()
        Dim content As New MemoryStream()
        For Each p In parts
            content.Write(p, 0, p.Length)
        Next
        Dim n = CInt(content.Length)
        Dim out As New MemoryStream()
        out.WriteByte(tag)
        If n < &H80 Then
            out.WriteByte(CByte(n))
        Else
            Dim lenBytes As New List(Of Byte)
            Do While n > 0
                lenBytes.Insert(0, CByte(n And &HFF))
                n >>= 8
            Loop
            out.WriteByte(CByte(&H80 Or lenBytes.Count))
            out.Write(lenBytes.ToArray(), 0, lenBytes.Count)
        End If
        content.WriteTo(out)
        Return out.ToArray()
    End Function

    Private Function Slice(buf As Byte(), start As Integer, count As Integer) As Byte()
        Dim r(count - 1) As Byte
        Array.Copy(buf, start, r, 0, count)
        Return r
    End Function

    Private Function RewriteBind(message As Byte()) As Byte()
        Try
            Dim len As Integer
            Dim pos = Header(message, 0, len)                  ' LDAPMessage SEQUENCE
            Dim idStart = pos
            pos = Header(message, pos, len) + len              ' messageID
            Dim messageId = Slice(message, idStart, pos - idStart)
            If message(pos) <> &H60 Then Return message        ' not a BindRequest
            Dim opLen As Integer
            Dim opStart = pos
            Dim p = Header(message, pos, opLen)
            Dim opEnd = p + opLen
            Dim versionStart = p
            p = Header(message, p, len) + len
            Dim version = Slice(message, versionStart, p - versionStart)
            If message(p) <> &H4 Then Return message
            p = Header(message, p, len)
            Dim name = Encoding.UTF8.GetString(message, p, len)
            p += len
            If message(p) <> &H80 Then Return message          ' not a simple bind
            p = Header(message, p, len)
            Dim password = Slice(message, p, len)
            Dim user As String, domain As String
            If name.Length = 0 OrElse name.Contains("=") OrElse password.Length = 0 Then
                Return message                                 ' a DN, anonymous or no password
            ElseIf name.Contains("\") Then
                domain = name.Substring(0, name.IndexOf("\"c))
                user = name.Substring(name.IndexOf("\"c) + 1)
            ElseIf name.Contains("@") Then
                user = name.Substring(0, name.LastIndexOf("@"c))
                domain = name.Substring(name.LastIndexOf("@"c) + 1)
            Else
                Return message
            End If
            Dim authcid = user & "@" & domain
            Console.WriteLine($"bind ""{name}"" -> SASL PLAIN ""{authcid}""")
            Dim creds As New MemoryStream()
            creds.WriteByte(0)
            Dim a = Encoding.UTF8.GetBytes(authcid)
            creds.Write(a, 0, a.Length)
            creds.WriteByte(0)
            creds.Write(password, 0, password.Length)
            Dim sasl = Tlv(&HA3, Tlv(&H4, Encoding.ASCII.GetBytes("PLAIN")), Tlv(&H4, creds.ToArray()))
            Dim op = Tlv(&H60, version, Tlv(&H4), sasl)
            Dim controls = Slice(message, opEnd, message.Length - opEnd)
            Return Tlv(&H30, messageId, op, controls)
        Catch ex As IndexOutOfRangeException
            Return message                                     ' malformed: slapd will say so
        End Try
    End Function
End Module
