' Stand-in for Oracle.DataAccess.Client and System.Data.OracleClient, whose real providers need
' Oracle's native client. Only the called types and members; each hands on to
' System.Data.SqlClient against the TDS stand-in (stubs/TdsServer), where a PKG.PROC call runs
' the function pkg.proc. The connection string uses keys SqlClient also reads (Data Source,
' User Id, Password, Database).
Namespace Oracle.DataAccess.Client

    ' Each value is the SqlDbType it maps to.
    Public Enum OracleDbType
        Varchar2 = SqlDbType.VarChar
        NVarchar2 = SqlDbType.NVarChar
        [Double] = SqlDbType.Float
        [Decimal] = SqlDbType.Decimal
        Int64 = SqlDbType.BigInt
        [Date] = SqlDbType.DateTime
    End Enum

    Public Class OracleConnection
        Implements IDisposable
        Friend ReadOnly Inner As SqlConnection

        Public Sub New()
            Inner = New SqlConnection()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Inner = New SqlConnection(connectionString & ";Encrypt=false")
        End Sub

        Public Property ConnectionString() As String
            Get
                Return Inner.ConnectionString
            End Get
            Set(ByVal value As String)
                ' The constructor and this setter both add ;Encrypt=false to the given string, so
                ' the getter returns it with that suffix, which ODP.NET's OracleConnection does
                ' not add.
                Inner.ConnectionString = value & ";Encrypt=false"
            End Set
        End Property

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
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub ChangeDatabase(ByVal database As String)
            Inner.ChangeDatabase(database)
        End Sub

        ''' <summary>
        ''' Returns the SqlClient transaction as an IDbTransaction, where ODP.NET's BeginTransaction
        ''' returns an OracleTransaction.
        ''' </summary>
        Public Function BeginTransaction() As IDbTransaction
            Return Inner.BeginTransaction()
        End Function

        Public Function BeginTransaction(ByVal isolationLevel As IsolationLevel) As IDbTransaction
            Return Inner.BeginTransaction(isolationLevel)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OracleCommand
        Implements IDisposable
        Private ReadOnly _inner As SqlCommand
        Private ReadOnly _parameters As OracleParameterCollection

        Public Sub New(ByVal commandText As String, ByVal connection As OracleConnection)
            _inner = New SqlCommand(commandText, connection.Inner)
            _parameters = New OracleParameterCollection(_inner.Parameters)
        End Sub

        Public Property CommandType() As CommandType
            Get
                Return _inner.CommandType
            End Get
            Set(ByVal value As CommandType)
                _inner.CommandType = value
            End Set
        End Property

        Public ReadOnly Property Parameters() As OracleParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return _inner.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _inner.Dispose()
        End Sub
    End Class

    Public Class OracleParameter
        Friend ReadOnly Inner As SqlParameter

        Private ReadOnly _type As OracleDbType

        Public Sub New(ByVal parameterName As String, ByVal type As OracleDbType, ByVal direction As ParameterDirection)
            Inner = New SqlParameter(parameterName, CType(type, SqlDbType))
            Inner.Direction = direction
            _type = type
            ' An Oracle NUMBER keeps its decimals.
            If type = OracleDbType.Decimal Then
                Inner.Precision = 28
                Inner.Scale = 8
            End If
        End Sub

        Public Sub New(ByVal parameterName As String, ByVal type As OracleDbType, ByVal size As Integer, ByVal value As Object, ByVal direction As ParameterDirection)
            Me.New(parameterName, type, direction)
            Inner.Size = size
            Inner.Value = value
        End Sub

        Public Property Size() As Integer
            Get
                Return Inner.Size
            End Get
            Set(ByVal value As Integer)
                Inner.Size = value
            End Set
        End Property

        ' What the procedure gave back comes as the Oracle type of the parameter (OracleString,
        ' OracleDecimal, OracleDate), as Oracle's provider gives it.
        Public Property Value() As Object
            Get
                If Inner.Direction = ParameterDirection.Input Then Return Inner.Value
                Dim v As Object = If(TypeOf Inner.Value Is DBNull, Nothing, Inner.Value)
                Select Case _type
                    Case OracleDbType.Varchar2, OracleDbType.NVarchar2 : Return New Types.OracleString(CStr(v))
                    Case OracleDbType.Date : Return New Types.OracleDate(If(v Is Nothing, CType(Nothing, Date?), CDate(v)))
                    Case Else : Return New Types.OracleDecimal(If(v Is Nothing, CType(Nothing, Decimal?), CDec(v)))
                End Select
            End Get
            Set(ByVal value As Object)
                Inner.Value = value
            End Set
        End Property
    End Class

    Public Class OracleParameterCollection
        Private ReadOnly _inner As SqlParameterCollection
        Private ReadOnly _items As New List(Of OracleParameter)

        Friend Sub New(ByVal inner As SqlParameterCollection)
            _inner = inner
        End Sub

        Public Function Add(ByVal parameter As OracleParameter) As OracleParameter
            _inner.Add(parameter.Inner)
            _items.Add(parameter)
            Return parameter
        End Function

        Default Public ReadOnly Property Item(ByVal parameterName As String) As OracleParameter
            Get
                Return _items(_inner.IndexOf(parameterName))
            End Get
        End Property
    End Class

End Namespace

' The Oracle types of the values procedures give back: Value is the .NET value (an error when null).
Namespace Oracle.DataAccess.Types

    Public Structure OracleString
        Private ReadOnly _value As String

        Public Sub New(ByVal value As String)
            _value = value
        End Sub

        Public ReadOnly Property IsNull() As Boolean
            Get
                Return _value Is Nothing
            End Get
        End Property

        Public ReadOnly Property Value() As String
            Get
                ' A null value throws InvalidOperationException here, where ODP.NET throws
                ' OracleNullValueException.
                If _value Is Nothing Then Throw New InvalidOperationException("OracleString is null")
                Return _value
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return If(_value, "null")
        End Function
    End Structure

    ' A value that may be null.
    Public MustInherit Class OracleValue(Of T As Structure)
        Protected ReadOnly _value As T?

        Protected Sub New(ByVal value As T?)
            _value = value
        End Sub

        Public ReadOnly Property IsNull() As Boolean
            Get
                Return Not _value.HasValue
            End Get
        End Property

        Public ReadOnly Property Value() As T
            Get
                ' Same exception as OracleString; ODP.NET's OracleDecimal and OracleDate throw
                ' OracleNullValueException.
                If Not _value.HasValue Then Throw New InvalidOperationException(Me.GetType().Name & " is null")
                Return _value.Value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A class here, where ODP.NET's OracleDecimal and OracleDate are structures, so a variable of
    ''' either can hold Nothing rather than a null Oracle value.
    ''' </summary>
    Public Class OracleDecimal
        Inherits OracleValue(Of Decimal)

        Public Sub New(ByVal value As Decimal?)
            MyBase.New(value)
        End Sub

        ''' <summary>
        ''' Gives a Boolean, False when the value is null, so &lt;&gt; then gives True; ODP.NET's
        ''' operators give an OracleBoolean that is null when either side is null.
        ''' </summary>
        Public Shared Operator =(ByVal a As OracleDecimal, ByVal b As Decimal) As Boolean
            Return a._value.HasValue AndAlso a._value.Value = b
        End Operator

        Public Shared Operator <>(ByVal a As OracleDecimal, ByVal b As Decimal) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return If(_value.HasValue, _value.Value.ToString("0.############################", Globalization.CultureInfo.InvariantCulture), "null")
        End Function
    End Class

    Public Class OracleDate
        Inherits OracleValue(Of Date)

        Public Sub New(ByVal value As Date?)
            MyBase.New(value)
        End Sub

        Public Overrides Function ToString() As String
            Return If(_value.HasValue, _value.Value.ToString(), "null")
        End Function
    End Class

End Namespace

Namespace System.Data.OracleClient

    ''' <summary>
    ''' Derives from the Oracle.DataAccess connection and shares its SqlClient forwarding, where the
    ''' real System.Data.OracleClient class is sealed and unrelated to ODP.NET's.
    ''' </summary>
    Public Class OracleConnection
        Inherits Global.Oracle.DataAccess.Client.OracleConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            MyBase.New(connectionString)
        End Sub
    End Class

End Namespace
