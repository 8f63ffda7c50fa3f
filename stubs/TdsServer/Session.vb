' Part of the database stand-in (see Program.vb): one client connection. Each bank database is a
' PostgreSQL schema; batches run statement by statement with their T-SQL variables, and a
' procedure call runs the PostgreSQL function of that schema and name.
Imports System.Net.Sockets

Friend Class Session
    Private ReadOnly _client As TcpClient
    Private ReadOnly _pg As NpgsqlConnection
    Private _database As String = "master"
    Private _loginDatabase As String = "master"
    Private ReadOnly _variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    ' DONE in a batch, DONEINPROC in sp_executesql.
    Private _doneToken As Integer = &HFD
    ' A transaction that the client began (TM_BEGIN_XACT) and has not yet ended.
    Private _inTransaction As Boolean

    Public Sub New(ByVal client As TcpClient, ByVal postgres As String)
        _client = client
        _pg = New NpgsqlConnection(postgres)
    End Sub

    Public Sub Run()
        Try
            Dim s As NetworkStream = _client.GetStream()
            Try
                Do
                    Dim type, status As Byte
                    Dim m As Byte() = ReadMessage(s, type, status)
                    If m Is Nothing Then Exit Do
                    Try
                        ' A reused pooled connection: the session is reset first, and what is open is
                        ' rolled back unless the client keeps its transaction.
                        If (status And (ResetConnection Or ResetConnectionSkipTran)) <> 0 Then ResetSession((status And ResetConnection) <> 0)
                        Dim w As New TokenWriter()
                        Select Case type
                            Case PreLogin : Send(s, PreLoginReply())
                            Case Login7 : Send(s, LoginReply(m))
                            Case SqlBatch
                                Dim headers As Integer = BitConverter.ToInt32(m, 0)
                                RunBatch(Encoding.Unicode.GetString(m, headers, m.Length - headers), New List(Of RpcParameter), w, &HFD)
                                w.Done(&HFD, TokenWriter.DoneFinal, 0, 0)
                                CommitOutsideClientTransaction(m)
                                Send(s, w.ToArray())
                            Case Rpc
                                RunRpc(m, w)
                                CommitOutsideClientTransaction(m)
                                Send(s, w.ToArray())
                            Case TransactionManager
                                Transaction(m, w)
                                Send(s, w.ToArray())
                            Case Attention
                                w.Done(&HFD, TokenWriter.DoneAttention, 0, 0)
                                Send(s, w.ToArray())
                        End Select
                    Catch ex As Exception When Not (TypeOf ex Is IOException OrElse TypeOf ex Is SocketException)
                        ' Whatever goes wrong in one request is that request's error, not the server's end.
                        Dim failure As New TokenWriter()
                        ' Every failure reaches the client as error 50000 at severity 16, carrying
                        ' the .NET or PostgreSQL text. The same holds for the failures written in
                        ' RunRpc and RunBatch. As a result, SqlError.Number and
                        ' AseError.MessageNumber are always 50000 here, unlike SQL Server, which
                        ' reports each error's own number.
                        failure.Message(&HAA, 50000, 16, ex.Message, "")
                        failure.Done(&HFD, TokenWriter.DoneError, 0, 0)
                        Send(s, failure.ToArray())
                    End Try
                Loop
            Catch ex As IOException
            Catch ex As SocketException
            End Try
        Finally
            _pg.Dispose()
            _client.Dispose()
        End Try
    End Sub

    Private Function PreLoginReply() As Byte()
        ' VERSION 15.0.2000, ENCRYPTION not supported, INSTOPT, THREADID (empty), MARS off.
        Dim options As Byte()() = {New Byte() {15, 0, &H7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim w As New TokenWriter()
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            w.U8(i) : w.U8(offset >> 8) : w.U8(offset) : w.U8(0) : w.U8(options(i).Length)
            offset += options(i).Length
        Next
        w.U8(&HFF)
        For Each o As Byte() In options
            w.Raw(o)
        Next
        Return w.ToArray()
    End Function

    Private Function LoginReply(ByVal m As Byte()) As Byte()
        ' The database name is the ninth offset/length pair of LOGIN7 (length in characters).
        Dim db As String = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), 2 * BitConverter.ToUInt16(m, 70))
        ' Any user name and password are accepted in this stub, since only the database name is
        ' read from LOGIN7. SQL Server rejects a login it cannot authenticate.
        _pg.Open()
        Dim w As New TokenWriter()
        If db <> "" Then _loginDatabase = db
        UseDatabase(_loginDatabase, w)
        w.EnvChange(7, TokenWriter.BVarByte({&H9, &H4, &HD0, &H0, &H34}), TokenWriter.BVarByte({}))
        w.EnvChange(2, TokenWriter.BVarCharBytes("us_english"), TokenWriter.BVarCharBytes(""))
        w.EnvChange(4, TokenWriter.BVarCharBytes("4096"), TokenWriter.BVarCharBytes("4096"))
        Dim ack As New TokenWriter()
        ack.U8(1)
        ack.Raw({&H74, 0, 0, 4})
        ack.BVarChar("TdsServer")
        ack.Raw({15, 0, &H7, &HD0})
        w.U8(&HAD) : w.U16(CInt(ack.Length)) : w.Raw(ack.ToArray())
        w.Done(&HFD, TokenWriter.DoneFinal, 0, 0)
        Return w.ToArray()
    End Function

    Private Sub UseDatabase(ByVal db As String, ByVal w As TokenWriter)
        Dim old As String = _database
        SetSearchPath(db.ToLowerInvariant())
        w.EnvChange(1, TokenWriter.BVarCharBytes(db), TokenWriter.BVarCharBytes(old))
    End Sub

    Private Sub SetSearchPath(ByVal schema As String)
        _database = schema
        Using cmd As New NpgsqlCommand("select set_config('search_path', @path, false)", _pg)
            cmd.Parameters.AddWithValue("path", """" & schema & """, public")
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' BEGIN, COMMIT or ROLLBACK of SqlTransaction.
    Private Sub Transaction(ByVal m As Byte(), ByVal w As TokenWriter)
        Dim headers As Integer = BitConverter.ToInt32(m, 0)
        Dim request As Integer = BitConverter.ToUInt16(m, headers)
        Dim descriptor As Byte() = TokenWriter.BVarByte({1, 0, 0, 0, 0, 0, 0, 0})
        Select Case request
            Case 5
                Execute("begin")
                _inTransaction = True
                w.EnvChange(8, descriptor, TokenWriter.BVarByte({}))
            Case 7
                Execute("commit")
                _inTransaction = False
                w.EnvChange(9, TokenWriter.BVarByte({}), descriptor)
            Case 8
                Execute("rollback")
                _inTransaction = False
                w.EnvChange(10, TokenWriter.BVarByte({}), descriptor)
        End Select
        ' Any other request type changes nothing in this stub and still gets a final DONE. SQL
        ' Server acts on other transaction-manager requests, such as a save point.
        w.Done(&HFD, TokenWriter.DoneFinal, 0, 0)
    End Sub

    ' As sp_reset_connection: the login database and no variables; rollback ends an open transaction.
    Private Sub ResetSession(ByVal rollback As Boolean)
        If rollback AndAlso _inTransaction Then
            Execute("rollback")
            _inTransaction = False
        End If
        _variables.Clear()
        If _database <> _loginDatabase.ToLowerInvariant() Then SetSearchPath(_loginDatabase.ToLowerInvariant())
    End Sub

    ' A request whose transaction descriptor (ALL_HEADERS type 2) is zero is not in the client's
    ' transaction: its work is committed by the time its reply is sent.
    Private Sub CommitOutsideClientTransaction(ByVal m As Byte())
        If Not _inTransaction Then Return
        Dim pos As Integer = 4
        While pos < BitConverter.ToInt32(m, 0)
            If BitConverter.ToUInt16(m, pos + 4) = 2 AndAlso BitConverter.ToInt64(m, pos + 6) <> 0 Then Return
            pos += BitConverter.ToInt32(m, pos)
        End While
        Execute("commit")
        _inTransaction = False
    End Sub

    Private Sub Execute(ByVal sql As String)
        Using cmd As New NpgsqlCommand(sql, _pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' An RPC request: sp_executesql (parameterized text) or a stored procedure.
    Private Sub RunRpc(ByVal m As Byte(), ByVal w As TokenWriter)
        Dim pos As Integer = BitConverter.ToInt32(m, 0)
        Dim nameLength As Integer = BitConverter.ToUInt16(m, pos) : pos += 2
        Dim procedure As String
        If nameLength = &HFFFF Then
            procedure = If(BitConverter.ToUInt16(m, pos) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(m, pos))
            pos += 2
        Else
            procedure = Encoding.Unicode.GetString(m, pos, nameLength * 2) : pos += nameLength * 2
        End If
        pos += 2
        Dim parameters As New List(Of RpcParameter)
        While pos < m.Length AndAlso m(pos) <> &HFF AndAlso m(pos) <> &H80
            Dim p As New RpcParameter()
            Dim length As Integer = m(pos) : pos += 1
            p.Name = Encoding.Unicode.GetString(m, pos, length * 2) : pos += length * 2
            p.IsOutput = (m(pos) And 1) = 1 : pos += 1
            p.Type = TdsType.Read(m, pos)
            p.Value = p.Type.ReadValue(m, pos)
            parameters.Add(p)
        End While

        If procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            RunBatch(CStr(parameters(0).Value), parameters.Skip(2).ToList(), w, &HFF)
            w.ReturnStatus(0)
            ReturnOutputs(parameters, 2, w)
            w.Done(&HFE, TokenWriter.DoneFinal, 0, 0)
            Return
        End If

        Dim args As List(Of ProcArgument) = parameters.Select(Function(p) New ProcArgument With {.Name = p.Name, .Value = p.Value}).ToList()
        Dim status As Integer
        Dim outputs As Dictionary(Of String, Object)
        Try
            outputs = CallProcedure(procedure, args, w, status)
        Catch ex As Exception
            w.Message(&HAA, 50000, 16, If(TryCast(ex, PostgresException)?.MessageText, ex.Message), procedure)
            w.Done(&HFE, TokenWriter.DoneError, 0, 0)
            Return
        End Try
        w.ReturnStatus(status)
        For i As Integer = 0 To parameters.Count - 1
            If parameters(i).IsOutput Then
                Dim key As String = parameters(i).Name.TrimStart("@"c)
                w.ReturnValue(i, parameters(i), If(outputs.ContainsKey(key), outputs(key), parameters(i).Value))
            End If
        Next
        w.Done(&HFE, TokenWriter.DoneFinal, 0, 0)
    End Sub

    ' Output parameters of sp_executesql take the batch's variables of the same name.
    Private Sub ReturnOutputs(ByVal parameters As List(Of RpcParameter), ByVal first As Integer, ByVal w As TokenWriter)
        For i As Integer = first To parameters.Count - 1
            If parameters(i).IsOutput Then
                Dim value As Object = Nothing
                _variables.TryGetValue(parameters(i).Name, value)
                w.ReturnValue(i, parameters(i), value)
            End If
        Next
    End Sub

    ' ---- batches

    Private Shared ReadOnly Starters As String() = {"declare", "select", "exec", "execute", "insert", "update", "delete", "set", "use", "return", "print", "truncate"}

    ' Runs a batch statement by statement. parameters are the sp_executesql ones.
    Private Sub RunBatch(ByVal sql As String, ByVal parameters As List(Of RpcParameter), ByVal w As TokenWriter, ByVal doneToken As Integer)
        _doneToken = doneToken
        _variables.Clear()
        For Each p As RpcParameter In parameters
            _variables(p.Name) = p.Value
        Next
        For Each statement As List(Of Tok) In Statements(Tokenize(sql))
            Try
                RunStatement(statement, w)
            Catch ex As Exception
                w.Message(&HAA, 50000, 16, If(TryCast(ex, PostgresException)?.MessageText, ex.Message), "")
                w.Done(_doneToken, TokenWriter.DoneError Or TokenWriter.DoneMore, 0, 0)
                ' The first failing statement ends the whole batch in this stub. SQL Server,
                ' without XACT_ABORT, goes on to the next statement after most statement-level
                ' errors.
                Exit For
            End Try
        Next
    End Sub

    ' Splits a batch where a statement keyword stands at depth 0 (insert ... select, without values,
    ' and update ... set stay whole).
    Private Shared Function Statements(ByVal toks As List(Of Tok)) As List(Of List(Of Tok))
        Dim result As New List(Of List(Of Tok))
        Dim current As New List(Of Tok)
        Dim depth As Integer = 0
        For Each t As Tok In toks
            If t.Is("(") Then depth += 1
            If t.Is(")") Then depth -= 1
            If depth = 0 AndAlso t.Is(";") Then
                result.Add(current) : current = New List(Of Tok) : Continue For
            End If
            If depth = 0 AndAlso t.Kind = TokKind.Word AndAlso Starters.Contains(t.Text.ToLowerInvariant()) AndAlso current.Any(Function(x) x.Kind <> TokKind.Space) Then
                Dim head As String = current.First(Function(x) x.Kind <> TokKind.Space).Text.ToLowerInvariant()
                Dim continues As Boolean = (head = "insert" AndAlso (t.Is("select") OrElse t.Is("exec") OrElse t.Is("execute")) AndAlso Not current.Any(Function(x) x.Is("values"))) OrElse
                                           (head = "update" AndAlso t.Is("set")) OrElse
                                           current.Last(Function(x) x.Kind <> TokKind.Space).Is("union") OrElse
                                           current.Last(Function(x) x.Kind <> TokKind.Space).Is("all")
                If Not continues Then result.Add(current) : current = New List(Of Tok)
            End If
            current.Add(t)
        Next
        result.Add(current)
        Return result.Where(Function(s) s.Any(Function(x) x.Kind <> TokKind.Space)).ToList()
    End Function

    Private Sub RunStatement(ByVal toks As List(Of Tok), ByVal w As TokenWriter)
        Dim first As Integer = NextSolid(toks, 0)
        Dim head As String = toks(first).Text.ToLowerInvariant()
        Dim second As Integer = NextSolid(toks, first + 1)
        Select Case head
            Case "declare"
                ' declare @a type [= value], @b type ...
                Dim items As List(Of List(Of Tok)) = SplitTopLevel(toks.Skip(first + 1).ToList())
                For Each item As List(Of Tok) In items
                    Dim v As Tok = item.FirstOrDefault(Function(x) x.Kind = TokKind.Var)
                    ' Any initial value after = is not evaluated in this stub, so each declared
                    ' variable starts as null. SQL Server assigns the value given in the declare.
                    If v IsNot Nothing Then _variables(v.Text) = Nothing
                Next
                Return
            Case "use"
                UseDatabase(toks(second).Text, w)
                w.Done(_doneToken, TokenWriter.DoneMore, 0, 0)
                Return
            Case "return", "print"
                ' A print sends nothing to the client here; in SQL Server its text arrives as an
                ' informational message through the InfoMessage event. A return ends only this
                ' statement, so the rest of the batch still runs, whereas SQL Server would stop
                ' the batch there.
                Return
            Case "set"
                ' Only set @variable is carried out in this stub; any other set, such as set
                ' nocount on, is skipped. Row counts therefore still go out in the DONE tokens,
                ' where SQL Server would stop reporting them after set nocount on.
                If second < toks.Count AndAlso toks(second).Kind = TokKind.Var Then
                    ' set @v = expr
                    Dim eq As Integer = NextSolid(toks, second + 1)
                    _variables(toks(second).Text) = Scalar("select " & Translate(toks.Skip(eq + 1).ToList()), toks)
                End If
                Return
            Case "exec", "execute"
                RunExec(toks, second, w)
                Return
            Case "select"
                Dim eq As Integer = NextSolid(toks, second + 1)
                If second < toks.Count AndAlso toks(second).Kind = TokKind.Var AndAlso eq < toks.Count AndAlso toks(eq).Is("=") Then
                    AssignSelect(toks, first + 1)
                    Return
                End If
            Case Else
                ' proc @a = ..., without exec.
                If toks(first).Kind = TokKind.Word AndAlso second < toks.Count AndAlso toks(second).Kind = TokKind.Var Then
                    RunExec(toks, first, w)
                    Return
                End If
        End Select
        Query(Translate(toks), toks, w)
    End Sub

    ' select @a = expr, @b = expr [from ...]: runs the select and keeps the first row.
    Private Sub AssignSelect(ByVal toks As List(Of Tok), ByVal start As Integer)
        Dim names As New List(Of String)
        Dim rest As New List(Of Tok) From {New Tok(TokKind.Word, "select")}
        Dim items As List(Of List(Of Tok)) = SplitTopLevel(toks.Skip(start).ToList())
        For k As Integer = 0 To items.Count - 1
            Dim item As List(Of Tok) = items(k)
            Dim v As Integer = NextSolid(item, 0)
            Dim eq As Integer = NextSolid(item, v + 1)
            names.Add(item(v).Text)
            If k > 0 Then rest.Add(New Tok(TokKind.Sym, ","))
            rest.Add(New Tok(TokKind.Space, " "))
            rest.AddRange(item.Skip(eq + 1))
        Next
        Using cmd As NpgsqlCommand = Command(Translate(rest), toks)
            Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                If reader.Read() Then
                    For k As Integer = 0 To names.Count - 1
                        _variables(names(k)) = If(reader.IsDBNull(k), Nothing, reader.GetValue(k))
                    Next
                End If
            End Using
        End Using
    End Sub

    ' Splits at the commas of depth 0.
    Private Shared Function SplitTopLevel(ByVal toks As List(Of Tok)) As List(Of List(Of Tok))
        Return Split(toks, 0, 0)
    End Function

    ' exec [@ret =] proc [@name =] value [out], ...
    Private Sub RunExec(ByVal toks As List(Of Tok), ByVal i As Integer, ByVal w As TokenWriter)
        Dim returnTo As String = Nothing
        If toks(i).Kind = TokKind.Var Then
            returnTo = toks(i).Text
            i = NextSolid(toks, NextSolid(toks, i + 1) + 1)
        End If
        ' The procedure name runs up to the first space after it.
        Dim name As New StringBuilder()
        While i < toks.Count AndAlso toks(i).Kind <> TokKind.Space
            name.Append(toks(i).Text) : i += 1
        End While
        Dim args As New List(Of ProcArgument)
        Dim outputsTo As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim rest As List(Of Tok) = toks.Skip(i).ToList()
        If rest.Any(Function(x) x.Kind <> TokKind.Space) Then
            For Each item As List(Of Tok) In SplitTopLevel(rest)
                Dim solid As List(Of Tok) = item.Where(Function(x) x.Kind <> TokKind.Space).ToList()
                Dim arg As New ProcArgument()
                If solid.Count >= 3 AndAlso solid(0).Kind = TokKind.Var AndAlso solid(1).Is("=") Then
                    arg.Name = solid(0).Text
                    solid = solid.Skip(2).ToList()
                End If
                If solid.Count > 1 AndAlso (solid.Last().Is("out") OrElse solid.Last().Is("output")) Then
                    solid.RemoveAt(solid.Count - 1)
                    If solid(0).Kind = TokKind.Var AndAlso arg.Name IsNot Nothing Then outputsTo(arg.Name.TrimStart("@"c)) = solid(0).Text
                End If
                arg.Value = ArgumentValue(solid, toks)
                args.Add(arg)
            Next
        End If
        Dim status As Integer
        Dim outputs As Dictionary(Of String, Object) = CallProcedure(name.ToString(), args, w, status)
        For Each o As KeyValuePair(Of String, String) In outputsTo
            If outputs.ContainsKey(o.Key) Then _variables(o.Value) = outputs(o.Key)
        Next
        If returnTo IsNot Nothing Then _variables(returnTo) = status
    End Sub

    Private Function ArgumentValue(ByVal solid As List(Of Tok), ByVal statement As List(Of Tok)) As Object
        If solid.Count = 1 Then
            Select Case solid(0).Kind
                Case TokKind.Var
                    Dim value As Object = Nothing
                    _variables.TryGetValue(solid(0).Text, value)
                    Return value
                Case TokKind.Str
                    Return solid(0).Text.Substring(1, solid(0).Text.Length - 2).Replace("''", "'")
                Case TokKind.Num
                    Return solid(0).Text
                Case TokKind.Word
                    If solid(0).Is("null") Then Return Nothing
                    Return solid(0).Text
            End Select
        End If
        Return Scalar("select " & Translate(solid), statement)
    End Function

    ' A command whose @names are the batch's variables, sent untyped so that PostgreSQL reads
    ' each as it would a quoted literal in that place (T-SQL converts implicitly).
    Private Function Command(ByVal sql As String, ByVal statement As List(Of Tok)) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand(sql, _pg)
        For Each name As String In statement.Where(Function(t) t.Kind = TokKind.Var).Select(Function(t) t.Text).Distinct(StringComparer.OrdinalIgnoreCase)
            If Not _variables.ContainsKey(name) Then Continue For
            cmd.Parameters.Add(Untyped(name.TrimStart("@"c), _variables(name)))
        Next
        Return cmd
    End Function

    Private Shared Function Untyped(ByVal name As String, ByVal value As Object) As NpgsqlParameter
        Dim p As New NpgsqlParameter(name, NpgsqlTypes.NpgsqlDbType.Unknown)
        p.Value = If(value Is Nothing, DBNull.Value, CObj(TdsType.ToText(value)))
        Return p
    End Function

    Private Function Scalar(ByVal sql As String, ByVal statement As List(Of Tok)) As Object
        Using cmd As NpgsqlCommand = Command(sql, statement)
            Dim value As Object = cmd.ExecuteScalar()
            Return If(TypeOf value Is DBNull, Nothing, value)
        End Using
    End Function

    ' Runs a statement and writes its result sets and row count.
    Private Sub Query(ByVal sql As String, ByVal statement As List(Of Tok), ByVal w As TokenWriter)
        Using cmd As NpgsqlCommand = Command(sql, statement)
            Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                WriteResults(reader, w, TokenWriter.DoneMore, _doneToken)
            End Using
        End Using
    End Sub

    Private Shared Sub WriteResults(ByVal reader As NpgsqlDataReader, ByVal w As TokenWriter, ByVal doneStatus As Integer, ByVal doneToken As Integer)
        Do
            If reader.FieldCount > 0 Then
                Dim rows As New List(Of Object())
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    rows.Add(values)
                End While
                Dim columns As New List(Of Column)
                Dim schema = reader.GetColumnSchema()
                For c As Integer = 0 To reader.FieldCount - 1
                    Dim index As Integer = c
                    Dim scale As Integer = If(schema(c).NumericScale, rows.Select(Function(r) If(TypeOf r(index) Is Decimal, DirectCast(r(index), Decimal).Scale, 0)).DefaultIfEmpty(0).Max())
                    Dim longest As Integer = rows.Select(Function(r) If(TypeOf r(index) Is String, DirectCast(r(index), String).Length, 0)).DefaultIfEmpty(0).Max()
                    columns.Add(New Column With {.Name = reader.GetName(c), .Type = TdsType.ForColumn(reader.GetFieldType(c), scale, longest)})
                Next
                w.ColumnMetadata(columns)
                For Each values As Object() In rows
                    w.Row(columns, values)
                Next
                w.Done(doneToken, doneStatus Or TokenWriter.DoneCount, TokenWriter.CmdSelect, rows.Count)
            End If
        Loop While reader.NextResult()
        If reader.RecordsAffected >= 0 Then w.Done(doneToken, doneStatus Or TokenWriter.DoneCount, TokenWriter.CmdOther, reader.RecordsAffected)
    End Sub

    ' ---- procedures

    ' Runs the function for a procedure name (db..proc, db.dbo.proc, pkg.proc or proc in the
    ' current database) and gives back its outputs by name. The function's OUT parameter
    ' return_status is the return status; a set-returning function sends its rows as a result set,
    ' one returning setof refcursor sends each cursor's rows.
    Private Function CallProcedure(ByVal procedure As String, ByVal args As List(Of ProcArgument), ByVal w As TokenWriter, ByRef status As Integer) As Dictionary(Of String, Object)
        Dim parts As String() = procedure.ToLowerInvariant().Split("."c).Where(Function(x) x <> "" AndAlso x <> "dbo").ToArray()
        Dim schema As String = If(parts.Length > 1, parts(0), _database)
        Dim name As String = parts(parts.Length - 1)
        Dim fn As FunctionInfo = FunctionInfo.Find(_pg, schema, name)
        ' The message text follows SQL Server's, but like every error here it goes out as number
        ' 50000 rather than SQL Server's 2812 for a missing procedure.
        If fn Is Nothing Then Throw New PostgresException("Could not find stored procedure '" & procedure & "'.", "ERROR", "ERROR", "42883")

        Dim arguments As New StringBuilder()
        Dim cmd As New NpgsqlCommand() With {.Connection = _pg}
        Dim k As Integer = 0
        For Each a As ProcArgument In args
            Dim argName As String = If(a.Name, "").TrimStart("@"c).ToLowerInvariant()
            If argName <> "" AndAlso Not fn.Inputs.Contains(argName) Then Continue For
            If arguments.Length > 0 Then arguments.Append(", ")
            If argName <> "" Then arguments.Append("""" & argName & """ => ")
            arguments.Append("@p" & k)
            cmd.Parameters.Add(Untyped("p" & k, a.Value))
            k += 1
        Next
        Dim target As String = """" & fn.Schema & """.""" & fn.Name & """(" & arguments.ToString() & ")"
        Dim outputs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        status = 0
        ' A procedure runs in its own database, whichever one the caller is in.
        Dim callerDatabase As String = _database
        If fn.Schema <> _database AndAlso fn.Schema <> "public" Then SetSearchPath(fn.Schema)
        Try
            RunFunction(fn, target, cmd, w, outputs, status)
        Finally
            If callerDatabase <> _database Then SetSearchPath(callerDatabase)
        End Try
        Return outputs
    End Function

    Private Sub RunFunction(ByVal fn As FunctionInfo, ByVal target As String, ByVal cmd As NpgsqlCommand, ByVal w As TokenWriter, ByVal outputs As Dictionary(Of String, Object), ByRef status As Integer)
        Using cmd
            If fn.ReturnsCursors Then
                Using tx As NpgsqlTransaction = _pg.BeginTransaction()
                    cmd.CommandText = "select * from " & target
                    Dim cursors As New List(Of String)
                    Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                        While reader.Read() : cursors.Add(reader.GetString(0)) : End While
                    End Using
                    For Each cursor As String In cursors
                        Using fetch As New NpgsqlCommand("fetch all from """ & cursor & """", _pg)
                            Using reader As NpgsqlDataReader = fetch.ExecuteReader()
                                WriteResults(reader, w, TokenWriter.DoneMore, &HFF)
                            End Using
                        End Using
                    Next
                    tx.Commit()
                End Using
            ElseIf fn.ReturnsSet Then
                cmd.CommandText = "select * from " & target
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    WriteResults(reader, w, TokenWriter.DoneMore, &HFF)
                End Using
            Else
                ' The rows the function changes are its rows affected, as a server reports them: the
                ' transaction's counts before and after the call, in one batch (one transaction).
                Const Changed As String = "select coalesce(sum(n_tup_ins + n_tup_upd + n_tup_del), 0)::int from pg_stat_xact_user_tables"
                cmd.CommandText = Changed & "; select * from " & target & "; " & Changed
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    reader.Read()
                    Dim before As Integer = reader.GetInt32(0)
                    reader.NextResult()
                    If reader.Read() Then
                        For c As Integer = 0 To reader.FieldCount - 1
                            Dim value As Object = If(reader.IsDBNull(c), Nothing, reader.GetValue(c))
                            If reader.GetName(c) = "return_status" OrElse (reader.FieldCount = 1 AndAlso reader.GetName(c) = fn.Name) Then
                                If value IsNot Nothing Then status = Convert.ToInt32(value)
                            Else
                                outputs(reader.GetName(c)) = value
                            End If
                        Next
                    End If
                    reader.NextResult()
                    reader.Read()
                    w.Done(&HFF, TokenWriter.DoneMore Or TokenWriter.DoneCount, TokenWriter.CmdOther, reader.GetInt32(0) - before)
                End Using
            End If
        End Using
    End Sub
End Class

Friend Class ProcArgument
    Public Name As String
    Public Value As Object
End Class

' What the catalog says of a function: its schema, name, input parameter names and kind of result.
Friend Class FunctionInfo
    Public Schema As String
    Public Name As String
    Public Inputs As New HashSet(Of String)
    Public ReturnsSet As Boolean
    Public ReturnsCursors As Boolean

    Public Shared Function Find(ByVal pg As NpgsqlConnection, ByVal schema As String, ByVal name As String) As FunctionInfo
        Const Sql As String = "select n.nspname, p.proname, p.proargnames, p.proargmodes::text[], p.proretset, p.prorettype::regtype::text " &
            "from pg_proc p join pg_namespace n on n.oid = p.pronamespace " &
            "where lower(p.proname) = @name and n.nspname in (@schema, 'public') order by n.nspname = 'public' limit 1"
        Using cmd As New NpgsqlCommand(Sql, pg)
            cmd.Parameters.AddWithValue("name", name)
            cmd.Parameters.AddWithValue("schema", schema)
            Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                Dim fn As New FunctionInfo With {.Schema = reader.GetString(0), .Name = reader.GetString(1), .ReturnsSet = reader.GetBoolean(4)}
                fn.ReturnsCursors = fn.ReturnsSet AndAlso reader.GetString(5) = "refcursor"
                Dim names As String() = If(reader.IsDBNull(2), New String() {}, reader.GetFieldValue(Of String())(2))
                Dim modes As String() = If(reader.IsDBNull(3), Nothing, reader.GetFieldValue(Of String())(3))
                For i As Integer = 0 To names.Length - 1
                    If modes Is Nothing OrElse modes(i) = "i" OrElse modes(i) = "b" Then fn.Inputs.Add(names(i).ToLowerInvariant())
                Next
                Return fn
            End Using
        End Using
    End Function
End Class
