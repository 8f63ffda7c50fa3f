''' <summary>
''' Holds the session context that is shared through the global vrgParametros: company, branch,
''' role, user, terminal and server settings. clsModConect reads SERVIDOR, SERVIDOR_DOMINIO and
''' TERMINAL to decide which environment to load connection strings for and whether a desktop
''' session has started. CLS_MAPEO writes REGISTROS after each load. Setting TIPO_SERVIDOR also
''' updates the global vrgTipoServidor, which the connection loader reads. Apart from that setter,
''' the properties only store and return their fields, with implicit conversions in REGISTROS and
''' SUBROL.
''' </summary>
Public Class CLS_PARAMETROS

    Dim _Codigoempresa As String
    Dim _Nombreempresa As String
    Dim _Mascaraempresa As String
    Dim _Sinonimoempresa As String
    Dim _Moneda As String
    Dim _Filial As String
    Dim _FilialDescripcion As String
    Dim _Dependencia As String
    Dim _DependenciaDescripcion As String
    Dim _Rol As Integer
    Dim _RolDescripcion As String
    Dim _Servidor As String
    Dim _Usuario As String
    Dim _Estacion As String
    ''' <summary>
    ''' DEBUG reads "N" until it is set.
    ''' </summary>
    Dim _DEBUG As String = "N"
    Dim _registros As Integer
    Dim _Modulo As Integer
    Dim _servercomponentes As String
    Dim _serverreportes As String
    Dim _tiposerver As TipoServidor
    Dim _userdominio As String = My.User.Name
    Dim _MonedaModulo As Integer
    Dim _objmap321 As Object
    ''' <summary>
    ''' Both lists are Nothing until assigned, so callers must set them before adding items.
    ''' </summary>
    Dim _listaroles As List(Of String())
    Dim _listaparametros As List(Of String)
    Dim _OpcionMenu As String
    Dim _ServidorDominio As String
    Dim _SubRol As String

    Public Property CODIGO_EMPRESA() As String
        Get
            Return _Codigoempresa
        End Get
        Set(ByVal pcodigoempresa As String)
            _Codigoempresa = pcodigoempresa
        End Set
    End Property

    Public Property CODIGO_MENU() As String
        Get
            Return _OpcionMenu
        End Get
        Set(ByVal pvalor As String)
            _OpcionMenu = pvalor
        End Set
    End Property

    Public Property NOMBRE_EMPRESA() As String
        Get
            Return _Nombreempresa
        End Get
        Set(ByVal pnombreempresa As String)
            _Nombreempresa = pnombreempresa
        End Set
    End Property

    Public Property MASCARA_EMPRESA() As String
        Get
            Return _Mascaraempresa
        End Get
        Set(ByVal pmascaraempresa As String)
            _Mascaraempresa = pmascaraempresa
        End Set
    End Property
    Public Property SINONIMO_EMPRESA() As String
        Get
            Return _Sinonimoempresa
        End Get
        Set(ByVal psinonimoempresa As String)
            _Sinonimoempresa = psinonimoempresa
        End Set
    End Property
    Public Property MONEDA_EMPRESA() As String
        Get
            Return _Moneda
        End Get
        Set(ByVal pmonedaempresa As String)
            _Moneda = pmonedaempresa
        End Set
    End Property
    Public Property FILIAL() As String
        Get
            Return _Filial
        End Get
        Set(ByVal pvalor As String)
            _Filial = pvalor
        End Set
    End Property


    ''' <summary>
    ''' Backed by _Dependencia; DESC_AGENCIA holds the matching description.
    ''' </summary>
    Public Property AGENCIA() As String
        Get
            Return _Dependencia
        End Get
        Set(ByVal pvalor As String)
            _Dependencia = pvalor
        End Set
    End Property

    Public Property ROL() As Integer
        Get
            Return _Rol
        End Get
        Set(ByVal pvalor As Integer)
            _Rol = pvalor
        End Set
    End Property

    ''' <summary>
    ''' The value is stored in a String field, so it goes through implicit Integer and String
    ''' conversion on each set and get.
    ''' </summary>
    Public Property SUBROL() As Integer
        Get
            Return _SubRol
        End Get
        Set(ByVal pvalor As Integer)
            _SubRol = pvalor
        End Set
    End Property

    ''' <summary>
    ''' Used as the environment when the server type is Lantano. Connection lookup fails only when
    ''' both this and SERVIDOR_DOMINIO are empty.
    ''' </summary>
    Public Property SERVIDOR() As String
        Get
            Return _Servidor
        End Get
        Set(ByVal pvalor As String)
            _Servidor = pvalor
        End Set
    End Property

    ''' <summary>
    ''' Environment name used when the server type is Dominio, or when the type is MultiSesion with
    ''' a Dominio module.
    ''' </summary>
    Public Property SERVIDOR_DOMINIO() As String
        Get
            Return _ServidorDominio
        End Get
        Set(ByVal pvalor As String)
            _ServidorDominio = pvalor
        End Set
    End Property

    Public Property USUARIO() As String
        Get
            Return _Usuario
        End Get
        Set(ByVal pvalor As String)
            _Usuario = pvalor
        End Set
    End Property
    Public Property [DEBUG]() As String
        Get
            Return _DEBUG
        End Get
        Set(ByVal pvalor As String)
            _DEBUG = pvalor
        End Set
    End Property

    Public Property DESC_FILIAL() As String
        Get
            Return _FilialDescripcion
        End Get
        Set(ByVal pvalor As String)
            _FilialDescripcion = pvalor
        End Set
    End Property

    Public Property DESC_AGENCIA() As String
        Get
            Return _DependenciaDescripcion
        End Get
        Set(ByVal pvalor As String)
            _DependenciaDescripcion = pvalor
        End Set
    End Property

    Public Property DESC_ROL() As String
        Get
            Return _RolDescripcion
        End Get
        Set(ByVal pvalor As String)
            _RolDescripcion = pvalor
        End Set
    End Property

    ''' <summary>
    ''' The standalone FGCadenaConexion overload refuses to run while this is not Nothing, so
    ''' setting it marks the desktop session as started.
    ''' </summary>
    Public Property TERMINAL() As String
        Get
            Return _Estacion
        End Get
        Set(ByVal pvalor As String)
            _Estacion = pvalor
        End Set
    End Property

    ''' <summary>
    ''' Exposed as String over an Integer field. CLS_MAPEO assigns row counts here, and a
    ''' non-numeric string would fail the conversion on set.
    ''' </summary>
    Public Property REGISTROS() As String
        Get
            Return _registros
        End Get
        Set(ByVal pvalor As String)
            _registros = pvalor
        End Set
    End Property

    Public Property MODULO() As Integer
        Get
            Return _Modulo
        End Get
        Set(ByVal pvalor As Integer)
            _Modulo = pvalor
        End Set
    End Property

    Public Property SERVIDOR_BRAHCH() As String
        Get
            Return _servercomponentes
        End Get
        Set(ByVal pvalor As String)
            _servercomponentes = pvalor
        End Set
    End Property

    Public Property SERVIDOR_REPORTES() As String
        Get
            Return _serverreportes
        End Get
        Set(ByVal pvalor As String)
            _serverreportes = pvalor
        End Set
    End Property

    ''' <summary>
    ''' The setter also copies the value to vrgTipoServidor, so PLObtieneDatosConexion picks the
    ''' matching environment. Writing vrgTipoServidor directly, as the standalone FGCadenaConexion
    ''' does, leaves this field unchanged.
    ''' </summary>
    Public Property TIPO_SERVIDOR() As TipoServidor
        Get
            Return _tiposerver
        End Get
        Set(ByVal pvalor As TipoServidor)
            _tiposerver = pvalor
            vrgTipoServidor = pvalor
        End Set
    End Property

    ''' <summary>
    ''' Untyped, like MAP321, so any object can be stored here.
    ''' </summary>
    Public Property USUARIO_DOMINIO
        Get
            Return _userdominio
        End Get
        Set(pvalor)
            _userdominio = pvalor
        End Set
    End Property

    Public Property MONEDA_MODULO() As Integer
        Get
            Return _MonedaModulo
        End Get
        Set(ByVal pvalor As Integer)
            _MonedaModulo = pvalor
        End Set
    End Property


    Public Property MAP321
        Get
            Return _objmap321
        End Get
        Set(pvalor)
            _objmap321 = pvalor
        End Set
    End Property

    ''' <summary>
    ''' Each entry is a string array whose layout is decided by the code that fills the list.
    ''' </summary>
    Public Property LISTADO_ROLES() As List(Of String())
        Get
            Return _listaroles
        End Get
        Set(ByVal pvalor As List(Of String()))
            _listaroles = pvalor
        End Set
    End Property

    Public Property LISTADO_PARAMETROS() As List(Of String)
        Get
            Return _listaparametros
        End Get
        Set(ByVal pvalor As List(Of String))
            _listaparametros = pvalor
        End Set
    End Property

End Class
