' Part of the database stand-in (see Program.vb): reads the T-SQL the program sends and writes the
' PostgreSQL that does the same, for the idioms the program uses: db..name and db.dbo.name,
' isnull, getdate, len, datediff in days, case @v when <number>, name = <number>, convert with a style, top, select 'alias' = expr and
' expr [as] 'alias', @@identity, N'text' and [name]; + on strings is the operator of stubs/db/public.sql.
Friend Enum TokKind
    Space
    Word
    Var
    Str
    Num
    Sym
End Enum

Friend Class Tok
    Public Kind As TokKind
    Public Text As String

    Public Sub New(ByVal kind As TokKind, ByVal text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub

    Public Function [Is](ByVal word As String) As Boolean
        Return (Kind = TokKind.Word OrElse Kind = TokKind.Sym) AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

Friend Module TSql

    Public Function Tokenize(ByVal sql As String) As List(Of Tok)
        Dim toks As New List(Of Tok)
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            Dim start As Integer = i
            If Char.IsWhiteSpace(c) Then
                While i < sql.Length AndAlso Char.IsWhiteSpace(sql(i)) : i += 1 : End While
                toks.Add(New Tok(TokKind.Space, " "))
            ElseIf c = "-"c AndAlso At(sql, i + 1) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf : i += 1 : End While
                toks.Add(New Tok(TokKind.Space, " "))
            ElseIf c = "/"c AndAlso At(sql, i + 1) = "*"c Then
                Dim e As Integer = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, sql.Length, e + 2)
                toks.Add(New Tok(TokKind.Space, " "))
            ElseIf c = "'"c OrElse c = """"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso At(sql, i + 1) = "'"c) Then
                If c <> "'"c AndAlso c <> """"c Then i += 1
                Dim delimiter As Char = sql(i)
                Dim text As New StringBuilder()
                i += 1
                While i < sql.Length
                    If sql(i) = delimiter Then
                        If At(sql, i + 1) = delimiter Then
                            text.Append(delimiter) : i += 2 : Continue While
                        End If
                        Exit While
                    End If
                    text.Append(sql(i)) : i += 1
                End While
                i += 1
                toks.Add(New Tok(TokKind.Str, Quote(text.ToString())))
            ElseIf c = "["c Then
                ' A doubled ]] inside a bracketed name is not read as one ], as SQL Server reads
                ' it; the first ] always ends the name.
                Dim e As Integer = sql.IndexOf("]"c, i)
                If e < 0 Then e = sql.Length - 1
                toks.Add(New Tok(TokKind.Word, sql.Substring(i + 1, e - i - 1)))
                i = e + 1
            ElseIf c = "@"c Then
                i += 1
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_@#$".IndexOf(sql(i)) >= 0) : i += 1 : End While
                toks.Add(New Tok(TokKind.Var, sql.Substring(start, i - start)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(At(sql, i + 1))) Then
                While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                toks.Add(New Tok(TokKind.Num, sql.Substring(start, i - start)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_$#".IndexOf(sql(i)) >= 0) : i += 1 : End While
                toks.Add(New Tok(TokKind.Word, sql.Substring(start, i - start)))
            Else
                Dim two As String = If(i + 1 < sql.Length, sql.Substring(i, 2), "")
                If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "||" Then
                    toks.Add(New Tok(TokKind.Sym, two)) : i += 2
                Else
                    toks.Add(New Tok(TokKind.Sym, c.ToString())) : i += 1
                End If
            End If
        End While
        Return toks
    End Function

    Private Function At(ByVal s As String, ByVal i As Integer) As Char
        Return If(i < s.Length, s(i), ChrW(0))
    End Function

    Public Function Quote(ByVal text As String) As String
        Return "'" & text.Replace("'", "''") & "'"
    End Function

    ' Index of the next token that is not a space, from i on; toks.Count when there is none.
    Public Function NextSolid(ByVal toks As IList(Of Tok), ByVal i As Integer) As Integer
        While i < toks.Count AndAlso toks(i).Kind = TokKind.Space : i += 1 : End While
        Return i
    End Function

    ' The items separated by commas at depth 0, from toks(start) up to an unmatched ")", a word of
    ' stopWords at depth 0, or the end; finish is set to where they end.
    Public Function Split(ByVal toks As IList(Of Tok), ByVal start As Integer, ByRef finish As Integer, ByVal ParamArray stopWords() As String) As List(Of List(Of Tok))
        Dim items As New List(Of List(Of Tok)) From {New List(Of Tok)}
        Dim depth As Integer = 0
        finish = start
        While finish < toks.Count
            Dim t As Tok = toks(finish)
            If depth = 0 AndAlso (t.Is(")") OrElse (t.Kind = TokKind.Word AndAlso stopWords.Contains(t.Text.ToLowerInvariant()))) Then Exit While
            If t.Is("(") Then depth += 1
            If t.Is(")") Then depth -= 1
            If depth = 0 AndAlso t.Is(",") Then
                items.Add(New List(Of Tok))
            Else
                items(items.Count - 1).Add(t)
            End If
            finish += 1
        End While
        Return items
    End Function

    ' The arguments between the parentheses that open at toks(open); close is set to the index of
    ' the closing parenthesis.
    Public Function Arguments(ByVal toks As IList(Of Tok), ByVal open As Integer, ByRef close As Integer) As List(Of List(Of Tok))
        Return Split(toks, open + 1, close)
    End Function

    Public Function Join(ByVal toks As IEnumerable(Of Tok)) As String
        Return String.Concat(toks.Select(Function(t) t.Text)).Trim()
    End Function

    ' The PostgreSQL text of a T-SQL statement.
    Public Function Translate(ByVal toks As List(Of Tok)) As String
        Dim r As New List(Of Tok)
        Dim limit As String = Nothing
        Dim i As Integer = 0
        While i < toks.Count
            Dim t As Tok = toks(i)
            Dim n As Integer = NextSolid(toks, i + 1)
            Dim following As Tok = If(n < toks.Count, toks(n), Nothing)
            If t.Kind = TokKind.Word AndAlso following IsNot Nothing AndAlso following.Is("(") Then
                Select Case t.Text.ToLowerInvariant()
                    Case "isnull" : r.Add(New Tok(TokKind.Word, "coalesce")) : i += 1 : Continue While
                    ' Unlike SQL Server's len, which drops trailing spaces, PostgreSQL's length
                    ' counts them on text and varchar values.
                    Case "len" : r.Add(New Tok(TokKind.Word, "length")) : i += 1 : Continue While
                    Case "getdate"
                        Dim close As Integer
                        Arguments(toks, n, close)
                        ' PostgreSQL's localtimestamp stays fixed for the whole transaction, while
                        ' SQL Server's getdate gives the time of the statement that calls it.
                        r.Add(New Tok(TokKind.Word, "localtimestamp")) : i = close + 1 : Continue While
                    Case "convert"
                        Dim close As Integer
                        Dim args As List(Of List(Of Tok)) = Arguments(toks, n, close)
                        r.Add(New Tok(TokKind.Word, ConvertCall(args))) : i = close + 1 : Continue While
                    Case "datediff"
                        ' datediff(d, a, b): days from a to b.
                        Dim close As Integer
                        Dim args As List(Of List(Of Tok)) = Arguments(toks, n, close)
                        ' Only days are counted: the datepart in args(0) is never read, so
                        ' datediff(month, a, b) also gives days, unlike SQL Server, which counts
                        ' boundaries of the named part.
                        r.Add(New Tok(TokKind.Word, "(cast(" & Translate(args(2)) & " as date) - cast(" & Translate(args(1)) & " as date))")) : i = close + 1 : Continue While
                End Select
            End If
            If t.Kind = TokKind.Word AndAlso t.Is("dbo") AndAlso following IsNot Nothing AndAlso following.Is(".") Then
                ' db.dbo.name and dbo.name: the owner goes, the database stays as the schema.
                i = n + 1 : Continue While
            End If
            If t.Is(".") AndAlso following IsNot Nothing AndAlso following.Is(".") Then
                ' db..name
                r.Add(t) : i = n + 1 : Continue While
            End If
            If t.Kind = TokKind.Var AndAlso t.Text.Equals("@@identity", StringComparison.OrdinalIgnoreCase) Then
                r.Add(New Tok(TokKind.Word, "lastval()")) : i += 1 : Continue While
            End If
            If t.Is("case") AndAlso following IsNot Nothing AndAlso following.Kind = TokKind.Var Then
                ' case @v when 70: the variable is compared as the number it is.
                Dim w As Integer = NextSolid(toks, n + 1)
                Dim v As Integer = NextSolid(toks, w + 1)
                If w < toks.Count AndAlso toks(w).Is("when") AndAlso v < toks.Count AndAlso toks(v).Kind = TokKind.Num Then
                    r.Add(t) : r.Add(New Tok(TokKind.Space, " ")) : r.Add(New Tok(TokKind.Word, "cast(" & following.Text & " as numeric)"))
                    i = n + 1 : Continue While
                End If
            End If
            If t.Kind = TokKind.Word AndAlso following IsNot Nothing AndAlso following.Is("=") Then
                ' name = 70: T-SQL turns a string into the number it is compared with; the number goes
                ' as a literal of the column's own type, so a string column compares as text.
                Dim v As Integer = NextSolid(toks, n + 1)
                If v < toks.Count AndAlso toks(v).Kind = TokKind.Num AndAlso toks(v).Text.All(AddressOf Char.IsDigit) Then
                    r.Add(t) : r.Add(New Tok(TokKind.Sym, " = ")) : r.Add(New Tok(TokKind.Str, Quote(toks(v).Text)))
                    i = v + 1 : Continue While
                End If
            End If
            If t.Is("select") Then
                r.Add(t)
                i = SelectList(toks, i + 1, r, limit)
                Continue While
            End If
            r.Add(t)
            i += 1
        End While
        Dim text As String = Join(r)
        If limit IsNot Nothing Then text &= " limit " & limit
        Return text
    End Function

    ' Copies a select list from toks(i) on into r: drops "top n" (given back as limit) and turns
    ' 'alias' = expr and alias = expr into expr as "alias". Returns where the list ends.
    Private Function SelectList(ByVal toks As List(Of Tok), ByVal i As Integer, ByVal r As List(Of Tok), ByRef limit As String) As Integer
        Dim n As Integer = NextSolid(toks, i)
        If n < toks.Count AndAlso toks(n).Is("distinct") Then
            r.Add(New Tok(TokKind.Space, " ")) : r.Add(toks(n)) : i = n + 1 : n = NextSolid(toks, i)
        End If
        If n < toks.Count AndAlso toks(n).Is("top") Then
            Dim count As Integer = NextSolid(toks, n + 1)
            limit = toks(count).Text
            i = count + 1
        End If
        ' The list runs to the first from, into, where, union, order, group or the end, at depth 0.
        Dim items As List(Of List(Of Tok)) = Split(toks, i, i, "from", "into", "where", "union", "order", "group", "having")
        For k As Integer = 0 To items.Count - 1
            If k > 0 Then r.Add(New Tok(TokKind.Sym, ","))
            Dim item As List(Of Tok) = items(k)
            Dim first As Integer = NextSolid(item, 0)
            Dim eq As Integer = NextSolid(item, first + 1)
            If first < item.Count AndAlso (item(first).Kind = TokKind.Str OrElse item(first).Kind = TokKind.Word) AndAlso eq < item.Count AndAlso item(eq).Is("=") Then
                Dim aliasName As String = item(first).Text
                If item(first).Kind = TokKind.Str Then aliasName = aliasName.Substring(1, aliasName.Length - 2).Replace("''", "'")
                r.Add(New Tok(TokKind.Space, " "))
                r.Add(New Tok(TokKind.Word, Translate(item.Skip(eq + 1).ToList()) & " as """ & aliasName & """"))
                r.Add(New Tok(TokKind.Space, " "))
            Else
                ' expr 'alias' and expr as 'alias'.
                Dim last As Integer = item.FindLastIndex(Function(x) x.Kind <> TokKind.Space)
                Dim before As Integer = If(last > 0, item.FindLastIndex(last - 1, Function(x) x.Kind <> TokKind.Space), -1)
                Dim aliasName As String = Nothing
                If before >= 0 AndAlso item(last).Kind = TokKind.Str AndAlso (item(before).Kind <> TokKind.Sym OrElse item(before).Is(")")) Then
                    aliasName = item(last).Text.Substring(1, item(last).Text.Length - 2).Replace("''", "'")
                    item = item.Take(If(item(before).Is("as"), before, last)).ToList()
                End If
                r.Add(New Tok(TokKind.Space, " "))
                r.Add(New Tok(TokKind.Word, Translate(item) & If(aliasName Is Nothing, "", " as """ & aliasName & """")))
                r.Add(New Tok(TokKind.Space, " "))
            End If
        Next
        Return i
    End Function

    ' convert(type, expr[, style]).
    Private Function ConvertCall(ByVal args As List(Of List(Of Tok))) As String
        Dim target As String = PgType(Join(args(0)))
        Dim expr As String = Translate(args(1))
        If args.Count > 2 Then
            Dim format As String = DateFormat(CInt(Join(args(2))))
            If format IsNot Nothing Then
                ' As a date, 0 is 1900-01-01.
                expr = RegularExpressions.Regex.Replace(expr, ",\s*0\s*\)$", ", timestamp '1900-01-01')")
                If target = "timestamp" Then Return "to_timestamp(" & expr & ", '" & format & "')::timestamp"
                Return "cast(to_char(tsql_datetime(cast(" & expr & " as text)), '" & format & "') as " & target & ")"
            End If
        End If
        If target = "timestamp" Then Return "tsql_datetime(cast(" & expr & " as text))"
        Return "cast(" & expr & " as " & target & ")"
    End Function

    ' The PostgreSQL name of a T-SQL type.
    Public Function PgType(ByVal tsqlType As String) As String
        Dim t As String = tsqlType.ToLowerInvariant().Replace(" ", "")
        Dim size As String = If(t.Contains("("), t.Substring(t.IndexOf("("c)), "")
        Dim name As String = If(t.Contains("("), t.Substring(0, t.IndexOf("("c)), t)
        Select Case name
            Case "varchar", "nvarchar", "sysname" : Return "varchar" & size
            Case "char", "nchar" : Return If(size = "", "char(30)", "char" & size)
            Case "text", "ntext" : Return "text"
            Case "int", "integer" : Return "integer"
            Case "smallint", "tinyint" : Return "smallint"
            Case "bigint" : Return "bigint"
            Case "money" : Return "numeric(19,4)"
            Case "smallmoney" : Return "numeric(10,4)"
            Case "numeric", "decimal" : Return "numeric" & size
            Case "float" : Return "double precision"
            Case "real" : Return "real"
            Case "bit" : Return "smallint"
            Case "datetime", "smalldatetime", "date", "datetime2" : Return "timestamp"
            Case Else : Return name & size
        End Select
    End Function

    ' The to_char pattern of a convert style.
    Private Function DateFormat(ByVal style As Integer) As String
        Select Case style
            Case 1 : Return "MM/DD/YY"
            Case 3 : Return "DD/MM/YY"
            Case 8, 108 : Return "HH24:MI:SS"
            Case 12 : Return "YYMMDD"
            Case 23 : Return "YYYY-MM-DD"
            Case 101 : Return "MM/DD/YYYY"
            Case 102 : Return "YYYY.MM.DD"
            Case 103 : Return "DD/MM/YYYY"
            Case 104 : Return "DD.MM.YYYY"
            Case 105 : Return "DD-MM-YYYY"
            Case 106 : Return "DD Mon YYYY"
            Case 111 : Return "YYYY/MM/DD"
            Case 112 : Return "YYYYMMDD"
            Case 120 : Return "YYYY-MM-DD HH24:MI:SS"
            ' Styles not in this table give Nothing, so ConvertCall ignores the style and makes a
            ' plain cast, unlike SQL Server, which applies every style it defines.
            Case Else : Return Nothing
        End Select
    End Function
End Module
