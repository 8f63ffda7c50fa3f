' Stand-in for Sybase.Data.AseClient (Sybase's ADO.NET provider, which no registry serves).
' Only the types and members the program calls; each hands on to System.Data.SqlClient, and the
' Ase connection string is turned into a SqlClient one for the TDS stand-in (stubs/TdsServer).
Namespace Sybase.Data.AseClient

    ' Each value is the SqlDbType it maps to.
    Public Enum AseDbType
        [Char] = SqlDbType.Char
        VarChar = SqlDbType.VarChar
        [Integer] = SqlDbType.Int
        BigInt = SqlDbType.BigInt
        SmallInt = SqlDbType.SmallInt
        TinyInt = SqlDbType.TinyInt
        Money = SqlDbType.Money
        [Decimal] = SqlDbType.Decimal
        DateTime = SqlDbType.DateTime
        SmallDateTime = SqlDbType.SmallDateTime
    End Enum

    Public Class AseConnection
        Implements IDisposable
        Friend ReadOnly Inner As SqlConnection
        Private _connectionString As String
        Public Event InfoMessage As AseInfoMessageEventHandler

        Public Sub New()
            Inner = New SqlConnection()
            AddHandler Inner.InfoMessage, Sub(sender, e) RaiseEvent InfoMessage(Me, New AseInfoMessageEventArgs(e.Message))
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.New()
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString() As String
            Get
                Return _connectionString
            End Get
            Set(ByVal value As String)
                _connectionString = value
                Inner.ConnectionString = ToSqlClient(value)
            End Set
        End Property

        ' Ase keys (Data Source, Port, Database, UID, PWD and their other spellings) to SqlClient's.
        Friend Shared Function ToSqlClient(ByVal aseConnectionString As String) As String
            Dim target As New SqlConnectionStringBuilder()
            Dim server As String = "", port As String = ""
            For Each pair As String In aseConnectionString.Split(";"c)
                Dim at As Integer = pair.IndexOf("="c)
                If at < 0 Then Continue For
                Dim value As String = pair.Substring(at + 1).Trim()
                Select Case pair.Substring(0, at).Trim().ToLowerInvariant().Replace(" ", "")
                    Case "datasource", "server", "host", "address" : server = value
                    Case "port" : port = value
                    Case "database", "db", "initialcatalog" : target.InitialCatalog = value
                    Case "uid", "userid", "user", "username" : target.UserID = value
                    Case "pwd", "password" : target.Password = value
                End Select
            Next
            target.DataSource = If(port = "", server, server & "," & port)
            target.Encrypt = False
            Return target.ConnectionString
        End Function

        Public ReadOnly Property State() As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public ReadOnly Property Database() As String
            Get
                Return Inner.Database
            End Get
        End Property

        Public Sub Open()
            Try
                Inner.Open()
            Catch ex As SqlException
                Throw New AseException(ex)
            End Try
        End Sub

        Public Sub Close()
            ' Errors raised here, in ChangeDatabase and BeginTransaction, in AseTransaction's
            ' Commit and Rollback, and in AseDataReader's Read and NextResult, come out as
            ' SqlException in this stub. Only Open, the Execute methods and Fill wrap them in
            ' AseException. The Sybase provider reports server errors as AseException.
            Inner.Close()
        End Sub

        Public Sub ChangeDatabase(ByVal database As String)
            Inner.ChangeDatabase(database)
        End Sub

        Public Function BeginTransaction() As AseTransaction
            Return New AseTransaction(Me, Inner.BeginTransaction())
        End Function

        Public Function CreateCommand() As AseCommand
            Return New AseCommand(String.Empty, Me)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class AseTransaction
        Implements IDisposable
        Friend ReadOnly Inner As SqlTransaction
        Private ReadOnly _connection As AseConnection

        Friend Sub New(ByVal connection As AseConnection, ByVal inner As SqlTransaction)
            _connection = connection
            Me.Inner = inner
        End Sub

        Public ReadOnly Property Connection() As AseConnection
            Get
                Return _connection
            End Get
        End Property

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class AseCommand
        Implements IDisposable
        Friend ReadOnly Inner As New SqlCommand()
        Private _connection As AseConnection
        Private _transaction As AseTransaction
        Private ReadOnly _parameters As New AseParameterCollection(Inner.Parameters)

        Public Sub New()
        End Sub

        Public Sub New(ByVal commandText As String)
            Inner.CommandText = commandText
        End Sub

        Public Sub New(ByVal commandText As String, ByVal connection As AseConnection)
            Inner.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Sub New(ByVal commandText As String, ByVal connection As AseConnection, ByVal transaction As AseTransaction)
            Me.New(commandText, connection)
            Me.Transaction = transaction
        End Sub

        Public Property CommandText() As String
            Get
                Return Inner.CommandText
            End Get
            Set(ByVal value As String)
                Inner.CommandText = value
            End Set
        End Property

        Public Property CommandType() As CommandType
            Get
                Return Inner.CommandType
            End Get
            Set(ByVal value As CommandType)
                Inner.CommandType = value
            End Set
        End Property

        Public Property CommandTimeout() As Integer
            Get
                Return Inner.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                Inner.CommandTimeout = value
            End Set
        End Property

        Public Property Connection() As AseConnection
            Get
                Return _connection
            End Get
            Set(ByVal value As AseConnection)
                _connection = value
                Inner.Connection = If(value Is Nothing, Nothing, value.Inner)
            End Set
        End Property

        Public Property Transaction() As AseTransaction
            Get
                Return _transaction
            End Get
            Set(ByVal value As AseTransaction)
                _transaction = value
                Inner.Transaction = If(value Is Nothing, Nothing, value.Inner)
            End Set
        End Property

        Public ReadOnly Property Parameters() As AseParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        ' SqlClient refuses a variable-length output parameter of size 0, which ASE takes as its
        ' longest varchar.
        Private Sub SizeOutputs()
            For Each p As SqlParameter In Inner.Parameters
                If p.Direction <> ParameterDirection.Input AndAlso p.Direction <> ParameterDirection.ReturnValue AndAlso p.Size = 0 AndAlso
                   (p.SqlDbType = SqlDbType.VarChar OrElse p.SqlDbType = SqlDbType.Char) Then p.Size = 8000
            Next
        End Sub

        Public Function ExecuteNonQuery() As Integer
            SizeOutputs()
            Try
                Return Inner.ExecuteNonQuery()
            Catch ex As SqlException
                Throw New AseException(ex)
            End Try
        End Function

        Public Function ExecuteScalar() As Object
            SizeOutputs()
            Try
                Return Inner.ExecuteScalar()
            Catch ex As SqlException
                Throw New AseException(ex)
            End Try
        End Function

        Public Function ExecuteReader() As AseDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As AseDataReader
            SizeOutputs()
            Try
                Return New AseDataReader(Inner.ExecuteReader(behavior))
            Catch ex As SqlException
                Throw New AseException(ex)
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class AseParameter
        Friend ReadOnly Inner As SqlParameter

        Public Sub New()
            Inner = New SqlParameter()
        End Sub

        Public Sub New(ByVal parameterName As String, ByVal value As Object)
            Inner = New SqlParameter(parameterName, value)
        End Sub

        Public Sub New(ByVal parameterName As String, ByVal dbType As AseDbType)
            Inner = New SqlParameter(parameterName, CType(dbType, SqlDbType))
        End Sub

        Public Sub New(ByVal parameterName As String, ByVal dbType As AseDbType, ByVal size As Integer)
            Inner = New SqlParameter(parameterName, CType(dbType, SqlDbType), size)
        End Sub

        Public Sub New(ByVal parameterName As String, ByVal dbType As AseDbType, ByVal size As Integer, ByVal sourceColumn As String)
            Inner = New SqlParameter(parameterName, CType(dbType, SqlDbType), size, sourceColumn)
        End Sub

        Public Property ParameterName() As String
            Get
                Return Inner.ParameterName
            End Get
            Set(ByVal value As String)
                Inner.ParameterName = value
            End Set
        End Property

        Public Property AseDbType() As AseDbType
            Get
                Return CType(Inner.SqlDbType, AseDbType)
            End Get
            Set(ByVal value As AseDbType)
                Inner.SqlDbType = CType(value, SqlDbType)
            End Set
        End Property

        Public Property Value() As Object
            Get
                Return Inner.Value
            End Get
            Set(ByVal value As Object)
                Inner.Value = value
            End Set
        End Property

        Public Property Direction() As ParameterDirection
            Get
                Return Inner.Direction
            End Get
            Set(ByVal value As ParameterDirection)
                Inner.Direction = value
            End Set
        End Property

        Public Property Size() As Integer
            Get
                Return Inner.Size
            End Get
            Set(ByVal value As Integer)
                Inner.Size = value
            End Set
        End Property

        Public Property Precision() As Byte
            Get
                Return Inner.Precision
            End Get
            Set(ByVal value As Byte)
                Inner.Precision = value
            End Set
        End Property

        Public Property Scale() As Byte
            Get
                Return Inner.Scale
            End Get
            Set(ByVal value As Byte)
                Inner.Scale = value
            End Set
        End Property
    End Class

    ' An ArrayList of the AseParameters, as the code reads it (CLS_DATOS_ASE casts it to one).
    Public Class AseParameterCollection
        Inherits ArrayList
        Private ReadOnly _inner As SqlParameterCollection

        Friend Sub New(ByVal inner As SqlParameterCollection)
            _inner = inner
        End Sub

        ''' <summary>
        ''' Only these Add overloads, AddWithValue, RemoveAt and Clear keep this list and the
        ''' SqlParameterCollection that the command sends in step. Insert, Remove and the
        ''' Add(Object) inherited from ArrayList change this list alone, so such a parameter is not
        ''' sent. In the Sybase provider, the parameters in the collection are the ones sent.
        ''' </summary>
        Public Overloads Function Add(ByVal parameter As AseParameter) As AseParameter
            _inner.Add(parameter.Inner)
            MyBase.Add(parameter)
            Return parameter
        End Function

        Public Overloads Function Add(ByVal parameterName As String, ByVal value As Object) As AseParameter
            Return Add(New AseParameter(parameterName, value))
        End Function

        Public Overloads Function Add(ByVal parameterName As String, ByVal dbType As AseDbType) As AseParameter
            Return Add(New AseParameter(parameterName, dbType))
        End Function

        Public Overloads Function Add(ByVal parameterName As String, ByVal dbType As AseDbType, ByVal size As Integer) As AseParameter
            Return Add(New AseParameter(parameterName, dbType, size))
        End Function

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As AseParameter
            Return Add(New AseParameter(parameterName, value))
        End Function

        Default Public Shadows ReadOnly Property Item(ByVal index As Integer) As AseParameter
            Get
                Return CType(MyBase.Item(index), AseParameter)
            End Get
        End Property

        Default Public Shadows ReadOnly Property Item(ByVal parameterName As String) As AseParameter
            Get
                Return CType(MyBase.Item(_inner.IndexOf(parameterName)), AseParameter)
            End Get
        End Property

        Public Overrides Sub RemoveAt(ByVal index As Integer)
            _inner.RemoveAt(index)
            MyBase.RemoveAt(index)
        End Sub

        Public Overrides Sub Clear()
            _inner.Clear()
            MyBase.Clear()
        End Sub
    End Class

    Public Class AseDataReader
        Implements IDisposable
        Private ReadOnly _inner As SqlDataReader

        Friend Sub New(ByVal inner As SqlDataReader)
            _inner = inner
        End Sub

        Public Function Read() As Boolean
            Return _inner.Read()
        End Function

        Public Function NextResult() As Boolean
            Return _inner.NextResult()
        End Function

        Public ReadOnly Property HasRows() As Boolean
            Get
                Return _inner.HasRows
            End Get
        End Property

        Public ReadOnly Property FieldCount() As Integer
            Get
                Return _inner.FieldCount
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return _inner(ordinal)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return _inner(name)
            End Get
        End Property

        Public Function GetValue(ByVal ordinal As Integer) As Object
            Return _inner.GetValue(ordinal)
        End Function

        Public Function GetString(ByVal ordinal As Integer) As String
            Return _inner.GetString(ordinal)
        End Function

        Public Function GetName(ByVal ordinal As Integer) As String
            Return _inner.GetName(ordinal)
        End Function

        Public Function IsDBNull(ByVal ordinal As Integer) As Boolean
            Return _inner.IsDBNull(ordinal)
        End Function

        Public Sub Close()
            _inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _inner.Dispose()
        End Sub
    End Class

    Public Class AseDataAdapter
        Implements IDisposable
        Private _selectCommand As AseCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommand As AseCommand)
            _selectCommand = selectCommand
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal connection As AseConnection)
            _selectCommand = New AseCommand(selectCommandText, connection)
        End Sub

        Public Property SelectCommand() As AseCommand
            Get
                Return _selectCommand
            End Get
            Set(ByVal value As AseCommand)
                _selectCommand = value
            End Set
        End Property

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Try
                Using adapter As New SqlDataAdapter(_selectCommand.Inner)
                    Return adapter.Fill(dataSet)
                End Using
            Catch ex As SqlException
                Throw New AseException(ex)
            End Try
        End Function

        Public Function Fill(ByVal dataSet As DataSet, ByVal startRecord As Integer, ByVal maxRecords As Integer, ByVal srcTable As String) As Integer
            Try
                Using adapter As New SqlDataAdapter(_selectCommand.Inner)
                    Return adapter.Fill(dataSet, startRecord, maxRecords, srcTable)
                End Using
            Catch ex As SqlException
                Throw New AseException(ex)
            End Try
        End Function

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Try
                Using adapter As New SqlDataAdapter(_selectCommand.Inner)
                    Return adapter.Fill(dataTable)
                End Using
            Catch ex As SqlException
                Throw New AseException(ex)
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class AseException
        Inherits Exception
        Private ReadOnly _errors As New AseErrorCollection()

        ' The message is that of its errors, one to a line (Mono's SqlException repeats them).
        Friend Sub New(ByVal cause As SqlException)
            MyBase.New(String.Join(Environment.NewLine, cause.Errors.Cast(Of SqlError)().Select(Function(e) e.Message)), cause)
            For Each e As SqlError In cause.Errors
                _errors.Add(New AseError(e))
            Next
        End Sub

        Public ReadOnly Property Errors() As AseErrorCollection
            Get
                Return _errors
            End Get
        End Property
    End Class

    Public Class AseErrorCollection
        Inherits List(Of AseError)
    End Class

    Public Class AseError
        Private ReadOnly _inner As SqlError

        Friend Sub New(ByVal inner As SqlError)
            _inner = inner
        End Sub

        Public ReadOnly Property Message() As String
            Get
                Return _inner.Message
            End Get
        End Property

        Public ReadOnly Property MessageNumber() As Integer
            Get
                Return _inner.Number
            End Get
        End Property

        Public ReadOnly Property ProcName() As String
            Get
                Return _inner.Procedure
            End Get
        End Property
    End Class

    Public Class AseInfoMessageEventArgs
        Inherits EventArgs
        Private ReadOnly _message As String

        Friend Sub New(ByVal message As String)
            _message = message
        End Sub

        Public ReadOnly Property Message() As String
            Get
                Return _message
            End Get
        End Property
    End Class

    Public Delegate Sub AseInfoMessageEventHandler(ByVal sender As Object, ByVal e As AseInfoMessageEventArgs)

End Namespace
