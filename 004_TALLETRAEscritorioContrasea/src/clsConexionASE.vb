Imports Sybase.Data.AseClient
''' <summary>
''' Wraps an AseConnection whose connection string FGCadenaConexion picks by tag and environment
''' name, as clsConexionSQL does for SQL Server. The inner connection exists only after Open.
''' </summary>
Public Class clsConexionASE

    Private _ObjConexion As AseConnection
    Private _vrlTagConexion As String
    Private _vrlAmbiente As String
    Private _vrldbName As String
    Private vrlMensaje As String = ""

    ''' <summary>
    ''' Sets the module-wide vrgTipoAmbiente, so the connection built last decides it for all code
    ''' that reads it. It starts as Desarrollo, which Cyvilix keeps; environments not listed leave
    ''' _vrlAmbiente Nothing when it is passed to FGCadenaConexion.
    ''' </summary>
    Public Sub New(ByVal pmTagConexion As String, ByVal pmAmbiente As Ambiente)
        _vrlTagConexion = pmTagConexion
        vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Desarrollo
        Select Case pmAmbiente
            Case Ambiente.B01, Ambiente.B02, Ambiente.B03, Ambiente.B04, Ambiente.B05, _
                 Ambiente.BCTS1, Ambiente.BCTS2, Ambiente.BCTS3, Ambiente.BCTS4
                _vrlAmbiente = pmAmbiente.ToString()
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.BCTS5
                _vrlAmbiente = "BCTS5"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.Daldevio
                _vrlAmbiente = "DALDEVIO"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.Produccion
            Case Ambiente.Cyvilix
                _vrlAmbiente = "CYVILIX"
            Case Ambiente.ELVIRIO
                _vrlAmbiente = "ELVIRIO"
                vrgTipoAmbiente = MODDECLAR.TipoAmbiente.QA
        End Select
    End Sub

    ''' <summary>
    ''' Each call disposes the previous inner connection and builds a new one from the tag and
    ''' environment name, so calling Open again replaces the connection rather than adding another.
    ''' </summary>
    Public Sub Open()
        Try
            If _ObjConexion IsNot Nothing Then
                _ObjConexion.Dispose()
            End If
            _ObjConexion = New AseConnection(FGCadenaConexion(_vrlTagConexion, _vrlAmbiente, TipoCadenaConexion.AseSQLServer))
            _ObjConexion.Open()
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

    Public Sub ChangeDatabase(ByVal databaseName As String)
        ' The name is saved before the attempt, so State and ConexionDB reapply it later even if
        ' this change fails.
        _vrldbName = databaseName
        vrlMensaje = "No es posible establecer conexion con el servidor,"
        vrlMensaje &= " favor de verificar el estado de la red. Si el problema persiste, comuniquese con el administrador del sistema."
        Try
            _ObjConexion.ChangeDatabase(databaseName)
        Catch ex As Exception
            vrlMensaje &= vbCrLf & "--" & vbCrLf & "Control de Excepción:" & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & "--"
            Throw New Exception(vrlMensaje, ex.InnerException)
        End Try
    End Sub

    Public Sub Close()
        _ObjConexion.Close()
    End Sub

    ''' <summary>
    ''' Checks whether the connection is alive by switching to the saved database, or to the current
    ''' one when none was saved. Any failure, including a connection never opened, is reported as
    ''' Broken instead of thrown.
    ''' </summary>
    Public ReadOnly Property State() As ConnectionState
        Get
            Try
                _ObjConexion.ChangeDatabase(If(_vrldbName, _ObjConexion.Database))
                Return _ObjConexion.State
            Catch ex As Exception
                Return ConnectionState.Broken
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Hands out a usable connection: it reopens a closed or broken one and reapplies the last
    ''' database name.
    ''' </summary>
    Public ReadOnly Property ConexionDB() As AseConnection
        Get
            If _ObjConexion Is Nothing Then
                Return Nothing
            End If
            ' For example, after the network drops, State answers Broken, Open builds a fresh
            ' connection on the default database, and ChangeDatabase moves it back to the saved
            ' one before it is handed out.
            Select Case State
                Case ConnectionState.Closed, ConnectionState.Broken
                    Open()
                    If _vrldbName IsNot Nothing Then
                        ChangeDatabase(_vrldbName)
                    End If
            End Select
            Return _ObjConexion
        End Get
    End Property

End Class
