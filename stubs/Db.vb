' What the stand-ins that keep data in PostgreSQL share (linked into stubs/services,
' stubs/MqCounterparties and stubs/CardAuthorizer): queries on the database program, or on the
' one STANDIN_POSTGRES names.
Public Module Db
    Public ReadOnly Connection As String = If(Environment.GetEnvironmentVariable("STANDIN_POSTGRES"), "Host=127.0.0.1;Port=5432;Username=program;Password=program;Database=program")

    ' The rows of a query, each as name -> value; @p0, @p1, ... are args in order.
    Public Function Rows(ByVal sql As String, ByVal ParamArray args() As Object) As List(Of Dictionary(Of String, Object))
        Dim result As New List(Of Dictionary(Of String, Object))
        Using cn As New NpgsqlConnection(Connection)
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, If(args(i), DBNull.Value))
                Next
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For i As Integer = 0 To reader.FieldCount - 1
                            ' A date column comes as a Date.
                            values(reader.GetName(i)) = If(reader.IsDBNull(i), Nothing, If(reader.GetFieldType(i).Name = "DateOnly", reader.GetFieldValue(Of Date)(i), reader.GetValue(i)))
                        Next
                        result.Add(values)
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ' The first row, or Nothing.
    Public Function Row(ByVal sql As String, ByVal ParamArray args() As Object) As Dictionary(Of String, Object)
        Return Rows(sql, args).FirstOrDefault()
    End Function

    Public Sub Execute(ByVal sql As String, ByVal ParamArray args() As Object)
        Rows(sql, args)
    End Sub
End Module
