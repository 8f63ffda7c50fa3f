' Stand-in for the bank's database servers (SQL Server, Sybase ASE, and Oracle through
' stubs/Oracle), which can't be had here: a TDS 7.4 server on 127.0.0.1 that runs each batch
' and each procedure call on PostgreSQL. A database name is a schema; a procedure is the
' PostgreSQL function of that schema and name (stubs/db holds them).
' Usage: TdsServer [port]; the PostgreSQL connection string comes from TDS_POSTGRES.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 14330)
        Dim postgres As String = If(Environment.GetEnvironmentVariable("TDS_POSTGRES"),
                                    "Host=127.0.0.1;Port=5432;Username=program;Password=program;Database=program")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("TdsServer listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Session(client, postgres)
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub
End Module
