' Wraps a System.Data.SqlClient connection behind IDbConnection, with its connection string built
' by FGCadenaConexion from a tag and, after the environment constructor, an environment name.
' Open, or Open with a database name, creates a fresh SqlConnection, replacing any earlier one.
' ConexionDB then hands out that connection after probing it, reopening it when closed or broken
' and switching back to the last database set through ChangeDatabase. These members share the
' stored database name, the constructor-chosen flag and the message text, and the environment
' constructor also updates the global vrgTipoAmbiente.
Imports System.Data.SqlClient
Public Class clsConexionSQL
    Implements IDbConnection

    Private _ObjConexion As SqlConnection
    ''' <summary>
    ''' Taken from the global vrgTipoServidor when the object is built; only the TipoAmbiente
    ''' property reads or changes it.
    ''' </summary>
    Private _vrlTipoServidor As TipoServidor
    Private _vrlTagConexion As String
    ''' <summary>
    ''' Filled only by the environment constructor and used by Open only when vrlDesconectado is
    ''' True.
    ''' </summary>
    Private _vrlAmbiente As String
    ''' <summary>
    ''' Remembers the last database requested through ChangeDatabase so that State and ConexionDB
    ''' can reapply it; Nothing until then.
    ''' </summary>
    Private _vrldbName As String
    ''' <summary>
    ''' False after the tag-only constructor and True after the environment constructor; Open picks
    ''' the FGCadenaConexion overload from it.
    ''' </summary>
    Private vrlDesconectado As Boolean
    ''' <summary>
    ''' Rebuilt from the network-error text by ChangeDatabase and ConexionDB and extended with the
    ''' caught exception's message before each throw.
    ''' </summary>
    Private vrlMensaje As String = ""


#Region "Initialize and Dispose"
    Public Sub New()
        ' Always throws, forcing callers to supply the tag that the connection string depends on.
        Throw New Exception("Utilize el metodo New con el paramtro de Tag para crear una nueva conexion")
    End Sub

    Public Sub New(ByVal pmTagConexion As String)
        _vrlTagConexion = pmTagConexion
        _vrlTipoServidor = vrgTipoServidor
        vrlDesconectado = False
    End Sub

    ''' <summary>
    ''' Sets the global vrgTipoAmbiente to Desarrollo, then overrides it per environment, so other
    ''' code reading that global is affected. A value with no matching case leaves _vrlAmbiente as
    ''' Nothing. For example, Ambiente.Cyvilix gives "CYVILIX" with Desarrollo, and Ambiente.BCTS2
    ''' gives "BCTS2" with Produccion.
    ''' </summary>
    Public Sub New(ByVal pmTagConexion As String, ByVal pmAmbiente As Ambiente)
        _vrlTagConexion = pmTagConexion
        _vrlTipoServidor = vrgTipoServidor
        vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Desarrollo
        Select Case pmAmbiente
            Case Ambiente.B01
                _vrlAmbiente = "B01"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.B02
                _vrlAmbiente = "B02"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.B03
                _vrlAmbiente = "B03"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.B04
                _vrlAmbiente = "B04"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.B05
                _vrlAmbiente = "B05"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.BCTS1
                _vrlAmbiente = "BCTS1"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.BCTS2
                _vrlAmbiente = "BCTS2"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.BCTS3
                _vrlAmbiente = "BCTS3"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.BCTS4
                _vrlAmbiente = "BCTS4"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.BCTS5
                _vrlAmbiente = "BCTS5"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.Daldevio
                _vrlAmbiente = "DALDEVIO"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.Cyvilix
                _vrlAmbiente = "CYVILIX"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Desarrollo
            Case Ambiente.ELVIRIO
                _vrlAmbiente = "ELVIRIO"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.QA
        End Select

        ' Routes Open to the overload that also takes the environment name.
        vrlDesconectado = True

    End Sub
#End Region

#Region "IDbConnection Members"

    Public Function BeginTransaction() As System.Data.IDbTransaction Implements System.Data.IDbConnection.BeginTransaction
        ' Needs Open to have run, since _ObjConexion stays Nothing until then.
        Return _ObjConexion.BeginTransaction
    End Function

    Public Function BeginTransaction(ByVal il As System.Data.IsolationLevel) As System.Data.IDbTransaction Implements System.Data.IDbConnection.BeginTransaction
        Return _ObjConexion.BeginTransaction(il)
    End Function

    Public Sub ChangeDatabase(ByVal databaseName As String) Implements System.Data.IDbConnection.ChangeDatabase
        ' Saved before trying the switch, so a failed name is still retried later by ConexionDB.
        _vrldbName = databaseName
        vrlMensaje = "No es posible establecer conexion con el servidor,"
        vrlMensaje &= " favor de verificar el estado de la red. Si el problema persiste, comuniquese con el administrador del sistema."
        Try
            _ObjConexion.ChangeDatabase(databaseName)
        Catch ex As Exception
            vrlMensaje &= vbCrLf & "--" & vbCrLf & "Control de Excepción:" & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & "--"
            ' Only the caught exception's InnerException is chained; its own message is kept
            ' inside the text of vrlMensaje.
            Throw New Exception(vrlMensaje, ex.InnerException)
        End Try
    End Sub

    Public Sub Close() Implements System.Data.IDbConnection.Close
        _ObjConexion.Close()
    End Sub

    Public Property ConnectionString() As String Implements System.Data.IDbConnection.ConnectionString
        Get
            Return ""
        End Get
        Set(ByVal value As String)
            _ObjConexion.ConnectionString = value
        End Set
    End Property

    Public ReadOnly Property ConnectionTimeout() As Integer Implements System.Data.IDbConnection.ConnectionTimeout
        Get
            Return 360
        End Get
    End Property

    Public Function CreateCommand() As System.Data.IDbCommand Implements System.Data.IDbConnection.CreateCommand
        Return Nothing
    End Function

    Public ReadOnly Property Database() As String Implements System.Data.IDbConnection.Database
        Get
            Return _ObjConexion.Database
        End Get
    End Property

    Public Sub Open() Implements System.Data.IDbConnection.Open
        Try
            If _ObjConexion IsNot Nothing Then
                ' A new SqlConnection replaces the old one on every call, so a reference taken
                ' earlier from ConexionDB points at a disposed object.
                _ObjConexion.Dispose()
            End If
            If Not vrlDesconectado Then
                _ObjConexion = New SqlConnection(FGCadenaConexion(_vrlTagConexion, TipoCadenaConexion.MicosoftSQLServer))
            Else
                _ObjConexion = New SqlConnection(FGCadenaConexion(_vrlTagConexion, _vrlAmbiente, TipoCadenaConexion.MicosoftSQLServer))
            End If
            _ObjConexion.Open()
        Catch ex As Exception
            ' Rethrows with the same message and the original's InnerException.
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a fresh connection and then switches databases, which also stores the name so that
    ''' ConexionDB reopens to it later.
    ''' </summary>
    Public Sub Open(ByVal databaseName As String)
        Open()
        ChangeDatabase(databaseName)
    End Sub

    Public ReadOnly Property State() As System.Data.ConnectionState Implements System.Data.IDbConnection.State
        Get
            ' Uses the stored name or, when none is stored, the connection's current database; any
            ' exception, including one from _ObjConexion being Nothing, yields Broken.
            Try
                'Realiza esta llamada para verificar si la conexión fue cerrada 
                'en lugar de comprobarla directamente
                _ObjConexion.ChangeDatabase(If(_vrldbName, _ObjConexion.Database))
                'Sino hubiera conexión se dispara la excepción en el Catch
                Return _ObjConexion.State
            Catch ex As Exception
                Return ConnectionState.Broken
            End Try
        End Get
    End Property
#End Region

#Region "Subs & Functions"
    Public ReadOnly Property ConexionDB() As SqlConnection
        Get
            Try
                Try
                    ' The ignored result serves as a probe; the stored name is passed back
                    ' unchanged, but vrlMensaje is overwritten, so it is reset right after.
                    ChangeDatabase(_vrldbName)
                Catch desc As Exception
                End Try
                vrlMensaje = "No es posible establecer conexion con el servidor,"
                vrlMensaje &= " favor de verificar el estado de la red. Si el problema persiste, comuniquese con el administrador del sistema."
                ' ConexionDB never creates the first connection; it returns Nothing until Open has
                ' been called.
                If _ObjConexion Is Nothing Then
                    Return Nothing
                End If
                ' Reopens and reapplies the remembered database when Closed or Broken, throws when
                ' Executing, and otherwise returns the current connection untouched.
                Select Case _ObjConexion.State
                    Case ConnectionState.Closed, ConnectionState.Broken
                        Try
                            Open()
                            If _vrldbName IsNot Nothing Then
                                ChangeDatabase(_vrldbName)
                            End If
                        Catch desc As Exception
                            Throw New Exception(vrlMensaje, desc.InnerException)
                        End Try
                    Case ConnectionState.Executing
                        Throw New Exception("El servidor esta demasiado ocupado para atender esta solicitud.")
                End Select
                Return _ObjConexion
            Catch ex As Exception
                vrlMensaje &= vbCrLf & "--" & vbCrLf & "Control de Excepción:" & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & "--"
                ' When the reopen fails, the inner exception's message is already vrlMensaje, so
                ' appending it here leaves the network text in the final message twice.
                Throw New Exception(vrlMensaje, ex.InnerException)
            End Try
        End Get
    End Property

#End Region

#Region "Properties"
#Region "Propiedad TipoAmbiente"
    ''' <summary>
    ''' Gives access to the TipoServidor copied at construction; it is unrelated to the global
    ''' vrgTipoAmbiente.
    ''' </summary>
    Public Property TipoAmbiente() As TipoServidor
        Get
            Return _vrlTipoServidor
        End Get
        Set(ByVal va As TipoServidor)
            _vrlTipoServidor = va
        End Set
    End Property
#End Region

#End Region

#Region "IDisposable Members"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private disposedValue As Boolean = False
    ''' <summary>
    ''' Closes and disposes any connection that Open created, on the first call only; disposedValue
    ''' makes later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If

            If _ObjConexion IsNot Nothing Then
                _ObjConexion.Close()
                _ObjConexion.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub
#End Region

End Class
