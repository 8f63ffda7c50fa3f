''' <summary>
''' Single-use wrapper around one stored procedure call. Set the connection, procedure and
''' parameters first, then execute once. Outputs, tables and printed messages can only be read after
''' a successful execution.
''' </summary>
Public Class CLS_DATOS

#Region "DECLARACIONES"
    ''' <summary>
    ''' Defaults to the "TagConexionSQL" app setting. PG_EstablecerCadenaDeConexion replaces it.
    ''' </summary>
    Private VLCadenaConexionAuxiliar As String = System.Configuration.ConfigurationManager.AppSettings.Get("TagConexionSQL")  'almacena la cadena de conexión auxiliar que se creará para ejecutar el procedimiento almacenado
    Private VLProcedimientoAlmacenado As String = ""  'almacena el nombre del procedimiento almacenado que se va a ejecutar
    Private VLParametrosEntrada As New List(Of SqlClient.SqlParameter)  'almacena los parámetros de entrada que se van a usar con el procedimiento almacenado
    Private VLParametrosSalida As New List(Of SqlClient.SqlParameter)  'almacena los parámetros de salida que se van a usar con el procedimiento almacenado
    Private VLDevuelveTabla As Short = 0  '0=no se ha especificado el tipo, 1=va a devolver una tabla, -1=NO va a devolver una tabla
    Private VLEjecutado As Boolean = False ' variable para saber si ya se ejecutó el procedimiento almacenado
    Private VLResultadoTabla As DataSet  'almacena el resultado (tabla) del procedimiento almacenado
    Private VLImpresiones As String = "" 'almacena los mensajes impresos del procedimiento almacenado

    ' ********************************************************
    Public Sub PG_EstablecerCadenaDeConexion(pCadenaDeConexion As String)
        VLCadenaConexionAuxiliar = Trim(pCadenaDeConexion)
    End Sub
    ' ********************************************************
    Public Sub PG_EstablecerProcedimientoAlmacenado(pProcedimientoAlmacenado As String, Optional pDevuelveTabla As Boolean = False)
        VLProcedimientoAlmacenado = Trim(pProcedimientoAlmacenado)
        ' This always stores 1 or -1, so the "no execution type" check only fails when this method
        ' was never called.
        VLDevuelveTabla = IIf(pDevuelveTabla, 1, -1)
    End Sub
    ' ********************************************************
    Public Sub PG_AgregarParametroEntrada(pNombre As String, pTipo As SqlDbType, pLongitud As Integer, pValor As Object)
        Dim varSqlParam As SqlClient.SqlParameter
        ' Reserved because execution adds its own ReturnValue parameter with this name and reads
        ' the result code through it.
        If pNombre.Trim = "@return" Then
            Throw New Exception("El nombre del parámetro no es admitido")
        End If
        ' A negative length, as the shorter overload passes, creates the parameter without a size.
        If pLongitud >= 0 Then
            varSqlParam = New SqlClient.SqlParameter(pNombre, pTipo, pLongitud)
        Else
            varSqlParam = New SqlClient.SqlParameter(pNombre, pTipo)
        End If
        varSqlParam.Value = pValor
        VLParametrosEntrada.Add(varSqlParam)
    End Sub
    ' ********************************************************
    Public Sub PG_AgregarParametroEntrada(pNombre As String, pTipo As SqlDbType, pValor As Object)
        PG_AgregarParametroEntrada(pNombre, pTipo, -1, pValor)
    End Sub
    ' ********************************************************
    Public Sub PG_AgregarParametroSalida(pNombre As String, pTipo As SqlDbType, pLongitud As Integer)
        Dim varSqlParam As SqlClient.SqlParameter
        If pNombre.Trim = "@return" Then
            Throw New Exception("El nombre del parámetro no es admitido")
        End If
        If pLongitud >= 0 Then
            varSqlParam = New SqlClient.SqlParameter(pNombre, pTipo, pLongitud)
        Else
            varSqlParam = New SqlClient.SqlParameter(pNombre, pTipo)
        End If
        ' Output parameters carry no value in. They are read back from the command after
        ' execution.
        varSqlParam.Direction = ParameterDirection.Output
        VLParametrosSalida.Add(varSqlParam)
    End Sub
    ' ********************************************************
    Public Sub PG_AgregarParametroSalida(pNombre As String, pTipo As SqlDbType)
        PG_AgregarParametroSalida(pNombre, pTipo, -1)
    End Sub
    ' ********************************************************
    Public Function FG_EjecutarProcedimiento() As Integer
        ' Every exception thrown in this block, including the validations below, is passed on to
        ' the caller, and the connection is closed on the way out.
        Dim varConexionSQL As TALLETRA.Escritorio.Contraseña.clsConexionSQL = Nothing
        Try
            Dim varCodigoSQL As Integer
            Dim varResultado As Integer
            Dim varSqlAdapt As SqlClient.SqlDataAdapter
            Dim varSqlCmd As SqlClient.SqlCommand
            Dim varParamRetorno As SqlClient.SqlParameter
            Dim varResultadoFinal As Integer
            'Valido que no se haya ejecutado el procedimiento almacenado:
            If VLEjecutado Then
                Throw New Exception("El SP indicado ya ha sido ejecutado")
            End If
            'Valido que exista una cadena de conexión
            If Trim(VLCadenaConexionAuxiliar).Length = 0 Then
                Throw New Exception("No se ha especificado una cadena de conexión adecuada")
            End If
            'Valido que se haya especificado un procedimiento almacenado:
            If Trim(VLProcedimientoAlmacenado).Length = 0 Then
                Throw New Exception("No se ha especificado un SP a ejecutar")
            End If
            'Valido que se haya especificado el tipo de ejecución del SP
            If VLDevuelveTabla = 0 Then
                Throw New Exception("No ha indicado el tipo de ejecución del SP")
            End If
            'Creo una conexión a la BD:
            varConexionSQL = New TALLETRA.Escritorio.Contraseña.clsConexionSQL(VLCadenaConexionAuxiliar, TALLETRA.Escritorio.Contraseña.MODDECLAR.Ambiente.PruebasDAC)
            varConexionSQL.Open("BD_WU")
            ' With this set, SQL errors of low severity arrive as InfoMessage events instead of
            ' exceptions. They end up in VLImpresiones and execution continues.
            varConexionSQL.ConexionDB.FireInfoMessageEventOnUserErrors = True
            ' Collects PRINT and informational messages for FG_ObtenerMensajeImpreso.
            AddHandler varConexionSQL.ConexionDB.InfoMessage, AddressOf PL_RecuperarCadenaConexion
            'creo un objeto de Sql Command para llevar a cabo la ejecución Del SP
            varSqlCmd = New SqlClient.SqlCommand(VLProcedimientoAlmacenado, varConexionSQL.ConexionDB)
            varSqlCmd.CommandType = CommandType.StoredProcedure
            ' Value is in seconds: 500000 s is about 5.8 days.
            varSqlCmd.CommandTimeout = 500000  'Default is 30 seconds
            'Afego los parámetros de entrada:
            For Each varSqlParam As SqlClient.SqlParameter In VLParametrosEntrada
                varSqlCmd.Parameters.Add(varSqlParam)
            Next
            'Afego los parámetros de salida:
            For Each varSqlParam As SqlClient.SqlParameter In VLParametrosSalida
                varSqlCmd.Parameters.Add(varSqlParam)
            Next
            'Borro las colecciones de seguridad:
            VLParametrosSalida = New List(Of SqlClient.SqlParameter)
            'Ahora creo un parámetro de retorno:
            varParamRetorno = New SqlClient.SqlParameter("@return", SqlDbType.Int)
            ' Added after inputs and outputs. It holds the procedure's RETURN code, which becomes
            ' this function's result.
            varParamRetorno.Direction = ParameterDirection.ReturnValue
            varSqlCmd.Parameters.Add(varParamRetorno)

            'Ahora procedo a ejecutar el procedimiento almacenado:
            Select Case VLDevuelveTabla
                Case -1 'NO va a devolver un resultset
                    ' Rows affected is not used: it is -1 when no row count is reported, for
                    ' example under SET NOCOUNT ON, and that is not an error.
                    varSqlCmd.ExecuteNonQuery()
                Case 1 'VA a devolver un resultset
                    Dim dtsTablas As New DataSet
                    varSqlAdapt = New SqlClient.SqlDataAdapter(varSqlCmd)
                    varCodigoSQL = varSqlAdapt.Fill(dtsTablas)
                    VLResultadoTabla = dtsTablas
            End Select

            'Si el resultado obtenido es menor a cero, se sale la función
            '( porque implica un error en la ejecución );
            If varCodigoSQL < 0 Then
                ' On this path outputs are not collected and the return code is not read, so
                ' FG_ObtenerValorParametroSalida reports every name as missing.
                varResultadoFinal = varCodigoSQL
            Else
                'Procedo a recuperar los parámetros de salida:
                For Each varSqlParam As Data.SqlClient.SqlParameter In varSqlCmd.Parameters
                    ' Only Output direction is kept, which leaves out inputs and the @return
                    ' parameter.
                    If varSqlParam.Direction = ParameterDirection.Output Then
                        VLParametrosSalida.Add(varSqlParam)
                    End If
                Next
                varResultadoFinal = Convert.ToInt32(varSqlCmd.Parameters("@return").Value)
            End If
            varConexionSQL.Close()
            VLEjecutado = True
            Return varResultadoFinal
        Finally
            If varConexionSQL IsNot Nothing Then varConexionSQL.Dispose()
        End Try
    End Function
    ' ********************************************************
    Public Function FG_ObtenerParametrosSalida() As List(Of SqlClient.SqlParameter)
        If Not VLEjecutado Then
            Throw New Exception("No se pueden obtener los datos solicitados ya que no se ha ejecutado el SP.")
        End If
        ' Returns the internal list itself, not a copy.
        Return VLParametrosSalida
    End Function
    ' ********************************************************
    Public Function FG_ObtenerTablasSalida() As DataSet
        If Not VLEjecutado Then
            Throw New Exception("No se pueden obtener los datos solicitados ya que no se ha ejecutado el SP.")
        End If
        Return VLResultadoTabla
    End Function
    ' ********************************************************
    Public Function FG_ObtenerValorParametroSalida(ByVal pNombre As String) As Object
        Dim varParamSalida As SqlClient.SqlParameter = Nothing
        If Not VLEjecutado Then
            Throw New Exception("No se pueden obtener los datos solicitados ya que no se ha ejecutado el SP.")
        End If
        For Each varParam As SqlClient.SqlParameter In VLParametrosSalida
            ' Names are compared after trimming but with case sensitivity. The first match wins.
            If Trim(varParam.ParameterName) = Trim(pNombre) Then
                varParamSalida = varParam
                Exit For
            End If
        Next
        If varParamSalida Is Nothing Then
            Throw New Exception("El parámetro de salida indicado no existe")
        Else
            ' A NULL left by the procedure comes back as DBNull.Value, not Nothing.
            Return varParamSalida.Value
        End If
    End Function
    ' ********************************************************
    Public Function FG_ObtenerMensajeImpreso() As String
        If Not VLEjecutado Then
            Throw New Exception("No se pueden obtener los datos solicitados ya que no se ha ejecutado el SP.")
        Else
            Return VLImpresiones
        End If
    End Function
    '********************************************************
    Private Function PL_RecuperarCadenaConexion(ByVal sender As Object, ByVal e As SqlClient.SqlInfoMessageEventArgs) As Boolean
        ' The first message is stored alone. Later ones are appended on new lines, in arrival
        ' order.
        If VLImpresiones.Trim = "" Then
            VLImpresiones = (e.Message)
        Else
            VLImpresiones &= vbNewLine & (e.Message)
        End If
    End Function
#End Region

End Class

Public Class clsConsultaCuenta


End Class
