Imports System.Configuration

''' <summary>
''' Declarations shared by the desktop environment and by the programs that use its connections
''' without it (the disconnected mode): environments, server and module types, the session settings,
''' the connection table and the queue of parameters for the procedure web service.
''' </summary>
Public Module MODDECLAR

    Public Enum Ambiente
        B01
        B02
        B03
        B04
        B05
        BCTS1
        BCTS2
        BCTS3
        BCTS4
        BCTS5
        Daldevio
        Cyvilix
        ELVIRIO
        ACTESA_PR
        DESARROLLO
        PRODUCCION
        PruebasDAC
    End Enum

    Public Enum TipoAmbiente
        Desarrollo
        Produccion
        QA
    End Enum

    Public vrgTipoServidor As TipoServidor = TipoServidor.Lantano
    Public vrgTipoAmbiente As TipoAmbiente = TipoAmbiente.Desarrollo
    Public vrgTipoModulo As TipoModulo = TipoModulo.Lantano
    Public vrgParametros As New CLS_PARAMETROS
    ' Llave and Valor (the connection string in Base64) of every connection tag, loaded once.
    Public vrgTablaConexiones As New DataTable
    Public vrgMiembroDe As List(Of String)
    ' Path of the directory that clsLDAP opens.
    Public vrgDominio As String = ConfigurationManager.AppSettings("DominioLDAP")
    ' Service account that clsLDAP binds with.
    Public vrgUsuarioLDAP As String = ConfigurationManager.AppSettings("UsuarioLDAP")
    Public vrgClaveLDAP As String = ConfigurationManager.AppSettings("ClaveLDAP")

    ' Transaction and procedure of the database lantano that answer the connection table.
    Public VRG_TRANSACCION_MENU As Integer = 15001
    Public VRG_PROCEDIMIENTO_MENU As String = "sp_cadenas_conexion"

    ' Parameters queued for the next procedure call, each as {name, direction, type, value}.
    Public VRG_LISTA_VALORES As New List(Of Object())
    Public SqlConn As Object

    ' The setting is read before the client is built: under Mono a SOAP client hides the
    ' application's settings once it exists.
    Friend vrlWS As New WSProcedimientos(ConfigurationManager.AppSettings("ServicioProcedimientos"))
    Friend vrlWSMap As New WSMapeo

    Friend Function FLValidaServicioWeb() As Boolean
        Return Not String.IsNullOrEmpty(vrlWS.Url)
    End Function

    ''' <summary>
    ''' Queues one parameter: pmSalida 1 marks an output parameter, pmTipo is the Sybase type code
    ''' (47 char, 39 varchar, 56 int) and pmNulo sends the value as null.
    ''' </summary>
    Public Sub PMPasoValoresWS(ByVal pmConexion As Object, ByVal pmNombre As String, ByVal pmSalida As Integer, _
                               ByVal pmTipo As Integer, ByVal pmValor As Object, ByVal pmNulo As Boolean)
        VRG_LISTA_VALORES.Add(New Object() {pmNombre, pmSalida, pmTipo, If(pmNulo, Nothing, pmValor)})
    End Sub

    ''' <summary>
    ''' Runs the procedure with the queued parameters on the server and database given, and loads
    ''' its rows into pmMapeo.
    ''' </summary>
    Public Function FMTransmitirWS(ByVal pmConexion As Object, ByVal pmServidor As String, ByVal pmBaseDatos As dbsybase, _
                                   ByVal pmProcedimiento As String, ByVal pmMapeo As CLS_MAPEO) As Boolean
        pmMapeo.SERVIDOR = pmServidor
        pmMapeo.BASE_DATOS = pmBaseDatos.ToString()
        pmMapeo.PROCEDIMIENTO = pmProcedimiento
        Return pmMapeo.PL_MAPEO_LLENADO()
    End Function

End Module

Public Enum TipoServidor
    Lantano
    Dominio
    MultiSesion
End Enum

Public Enum TipoModulo
    Lantano
    Dominio
End Enum

Public Enum TipoCadenaConexion
    MicosoftSQLServer
    AseSQLServer
    MySQLServer
    Oracle
End Enum

Public Enum dbsybase
    lantano
End Enum
