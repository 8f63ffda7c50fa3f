' Stand-in for the bank's mail server, which can't be had here: a plain SMTP sink on 127.0.0.1
' (no authentication, no TLS) that takes every message it is given and keeps it, without sending it
' on, as one file yyyyMMddHHmmssfff-<n>.eml in a folder: the message data as received (dots
' unstuffed), after two lines X-Envelope-From and X-Envelope-To that give its envelope.
' Usage: SmtpServer [port] [folder]
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    ' Latin-1 keeps every byte of the messages as it came.
    Private ReadOnly Raw As Encoding = Encoding.Latin1
    Private Folder As String
    Private Count As Integer = 0

    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 25)
        Folder = Path.GetFullPath(If(args.Length > 1, args(1), "mail"))
        Directory.CreateDirectory(Folder)
        Listen(port, "SmtpServer listening on 127.0.0.1:" & port & ", keeping the mail in " & Folder, AddressOf Serve)
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Try
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Raw)
                Dim writer As New StreamWriter(stream, Raw) With {.NewLine = vbCrLf, .AutoFlush = True}
                Dim from As String = Nothing
                Dim recipients As New List(Of String)
                writer.WriteLine("220 127.0.0.1 SMTP stand-in ready")
                Do
                    Dim line As String = reader.ReadLine()
                    If line Is Nothing Then Return
                    Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
                    Select Case verb
                        Case "EHLO"
                            writer.WriteLine("250-127.0.0.1 greets " & Mid(line, 6).Trim())
                            writer.WriteLine("250-8BITMIME")
                            ' SIZE is announced, but neither a SIZE parameter on MAIL FROM nor the
                            ' length of the data read below is checked against it.
                            writer.WriteLine("250 SIZE 52428800")
                        Case "HELO"
                            writer.WriteLine("250 127.0.0.1")
                        Case "MAIL"
                            If Not line.ToUpperInvariant().StartsWith("MAIL FROM:") Then writer.WriteLine("501 Syntax: MAIL FROM:<address>") : Continue Do
                            from = Address(line) : recipients.Clear()
                            writer.WriteLine("250 OK")
                        Case "RCPT"
                            If from Is Nothing Then writer.WriteLine("503 MAIL first") : Continue Do
                            If Not line.ToUpperInvariant().StartsWith("RCPT TO:") Then writer.WriteLine("501 Syntax: RCPT TO:<address>") : Continue Do
                            recipients.Add(Address(line))
                            writer.WriteLine("250 OK")
                        Case "DATA"
                            If recipients.Count = 0 Then writer.WriteLine("503 RCPT first") : Continue Do
                            writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                            Dim data As New StringBuilder()
                            Do
                                Dim d As String = reader.ReadLine()
                                If d Is Nothing Then Return
                                ' ReadLine also ends a line at a bare CR or LF, so a lone dot
                                ' after either one ends the data here, and bare line ends are
                                ' stored as CRLF; RFC 5321 ends data only at CRLF.CRLF.
                                If d = "." Then Exit Do
                                If d.StartsWith(".") Then d = d.Substring(1)
                                data.Append(d).Append(vbCrLf)
                            Loop
                            Dim name As String = Keep(from, recipients, data.ToString())
                            writer.WriteLine("250 OK queued as " & name)
                            from = Nothing : recipients.Clear()
                        Case "RSET"
                            from = Nothing : recipients.Clear()
                            writer.WriteLine("250 OK")
                        Case "NOOP"
                            writer.WriteLine("250 OK")
                        Case "QUIT"
                            writer.WriteLine("221 Bye")
                            Return
                        Case "VRFY", "EXPN", "HELP", "TURN", "STARTTLS", "AUTH"
                            writer.WriteLine("502 Command not implemented")
                        Case Else
                            writer.WriteLine("500 Command unrecognized")
                    End Select
                Loop
            Catch ex As IOException
                ' The client went away.
            Catch ex As Exception
                Console.WriteLine(ex)
            End Try
        End Using
    End Sub

    ' The address of "MAIL FROM:<a>" or "RCPT TO:<a>" (parameters after it left out).
    Private Function Address(ByVal line As String) As String
        Dim value As String = line.Substring(line.IndexOf(":"c) + 1).Trim()
        Dim open As Integer = value.IndexOf("<"c)
        Dim close As Integer = value.IndexOf(">"c, Math.Max(open, 0))
        If open >= 0 AndAlso close > open Then Return value.Substring(open + 1, close - open - 1)
        Return value.Split(" "c)(0)
    End Function

    ' Writes a message to its own file and gives the file's name.
    Private Function Keep(ByVal from As String, ByVal recipients As List(Of String), ByVal data As String) As String
        Dim name As String = Date.Now.ToString("yyyyMMddHHmmssfff") & "-" & Interlocked.Increment(Count) & ".eml"
        File.WriteAllText(Path.Combine(Folder, name), "X-Envelope-From: " & from & vbCrLf & "X-Envelope-To: " & String.Join(", ", recipients) & vbCrLf & data, Raw)
        Console.WriteLine(Date.Now.ToString("s") & " " & name & " from " & from & " to " & String.Join(", ", recipients))
        Return name
    End Function
End Module
