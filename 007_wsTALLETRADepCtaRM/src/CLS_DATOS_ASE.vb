' Runs one Sybase ASE stored procedure per instance: the caller sets the procedure name and result
' mode, optionally overrides the connection tag, adds input and output parameters, and then calls
' FG_EjecutarProcedimiento once. After that call the getters return the captured output
' parameters, the filled DataSet and the server messages, and they refuse to answer before it. The
' connection tag, the parameter lists and the executed flag are instance state shared by these
' calls. FG_EjecutarQryASE runs a plain text query on its own connection and neither checks nor
' sets the executed flag.
Imports System.Configuration
Imports Sybase.Data.AseClient
Imports TALLETRA.Escritorio.Contraseña

Public Class CLS_DATOS_ASE
    ''' <summary>
    ''' Defaults from the AppSettings key "TagConexion". Its first three characters choose the
    ''' environment passed to clsConexionASE.
    ''' </summary>
    Dim VLCadenaConexionAuxiliar As String = ConfigurationManager.AppSettings.Get("TagConexion")
    Dim VLProcedimientoAlmacenado As String = ""
    Dim VLParametrosEntrada As New List(Of AseParameter)
    Dim VLParametrosSalida As New List(Of AseParameter)
    ''' <summary>
    ''' 0 means the mode was never set, and execution is refused. 1 fills a DataSet and -1 runs a
    ''' non-query. Only PG_EstablecerProcedimientoAlmacenado sets it to a non-zero value.
    ''' </summary>
    Dim VLDevuelveTabla As Short = 0
    ''' <summary>
    ''' Never reset, so an instance can run its procedure once; a new call needs a new instance.
    ''' </summary>
    Dim VLEjecutado As Boolean = False
    Dim VLResultadoTabla As DataSet
    ''' <summary>
    ''' Filled by PL_RecuperarCadenaConexion from the server's info messages raised while the
    ''' command runs.
    ''' </summary>
    Dim VLImpresiones As String = ""

    Public Sub PG_EstablecerCadenaDeConexion(pCadenaDeConexion As String)
        VLCadenaConexionAuxiliar = Trim(pCadenaDeConexion)
    End Sub

    Public Sub PG_EstablecerProcedimientoAlmacenado(ByVal pProcedimientoAlmacenado As String, Optional pDevuelveTabla As Boolean = False)
        VLProcedimientoAlmacenado = Trim(pProcedimientoAlmacenado)
        VLDevuelveTabla = IIf(pDevuelveTabla, 1, -1)
    End Sub

    Public Sub PG_AgregarParametroEntrada(pNombre As String, pTipo As AseDbType, pLongitud As Integer, pValor As Object)
        Dim VLNuevoParametro As AseParameter

        ' The name is reserved because FG_EjecutarProcedimiento adds its own return-value
        ' parameter as "@return" and reads the result back by that name.
        If pNombre.Trim = "@return" Then
            Throw New Exception("El nombre del parámetro no es admitido")
        End If

        ' A negative length selects the constructor without a size; the three-argument overload
        ' passes -1 for this.
        If pLongitud >= 0 Then
            VLNuevoParametro = New AseParameter(pNombre, pTipo, pLongitud)
        Else
            VLNuevoParametro = New AseParameter(pNombre, pTipo)
        End If
        VLNuevoParametro.Value = pValor
        VLParametrosEntrada.Add(VLNuevoParametro)
    End Sub

    Public Sub PG_AgregarParametroEntrada(pNombre As String, pTipo As AseDbType, pValor As Object)
        PG_AgregarParametroEntrada(pNombre, pTipo, -1, pValor)
    End Sub

    Public Sub PG_AgregarParametroSalida(pNombre As String, pTipo As AseDbType, pLongitud As Integer)
        Dim VLNuevoParametro As AseParameter

        If pNombre.Trim = "@return" Then
            Throw New Exception("El nombre del parámetro no es admitido")
        End If

        If pLongitud >= 0 Then
            VLNuevoParametro = New AseParameter(pNombre, pTipo, pLongitud)
        Else
            VLNuevoParametro = New AseParameter(pNombre, pTipo)
        End If
        ' No value is set; the parameter only receives a value when the procedure runs.
        VLNuevoParametro.Direction = ParameterDirection.Output
        VLParametrosSalida.Add(VLNuevoParametro)
    End Sub

    Public Sub PG_AgregarParametroSalida(pNombre As String, pTipo As AseDbType)
        PG_AgregarParametroSalida(pNombre, pTipo, -1)
    End Sub

    Public Function FG_EjecutarProcedimiento(ByVal db As String) As Integer
        If VLEjecutado Then
            Throw New Exception("El SP indicado ya ha sido ejecutado")
        End If
        If Trim(VLCadenaConexionAuxiliar).Length = 0 Then
            Throw New Exception("No se ha especificado una cadena de conexión adecuada")
        End If
        If Trim(VLProcedimientoAlmacenado).Length = 0 Then
            Throw New Exception("No se ha especificado un SP a ejecutar")
        End If
        If VLDevuelveTabla = 0 Then
            Throw New Exception("No ha indicado el tipo de ejecución del SP")
        End If

        Dim VLRegistros As Integer
        Dim VLConexion As clsConexionASE

        ' "DES..." maps to DESARROLLO and "PRD..." to PRODUCCION; any other tag also falls back to
        ' DESARROLLO.
        If VLCadenaConexionAuxiliar.StartsWith("DES") Then
            VLConexion = New clsConexionASE(VLCadenaConexionAuxiliar, MODDECLAR.Ambiente.DESARROLLO)
        ElseIf VLCadenaConexionAuxiliar.StartsWith("PRD") Then
            VLConexion = New clsConexionASE(VLCadenaConexionAuxiliar, MODDECLAR.Ambiente.PRODUCCION)
        Else
            VLConexion = New clsConexionASE(VLCadenaConexionAuxiliar, MODDECLAR.Ambiente.DESARROLLO)
        End If
        Try
            VLConexion.Open()
            VLConexion.ChangeDatabase(db)
        Catch ex As Exception
            ' Failures in Close are swallowed so that the exception from Open or ChangeDatabase is
            ' the one rethrown.
            Try
                VLConexion.Close()
            Catch
            End Try
            Throw
        End Try
        ' The handler is attached only after the connection opens, so it captures the messages
        ' raised by the command below.
        AddHandler VLConexion.ConexionDB.InfoMessage, AddressOf PL_RecuperarCadenaConexion

        Dim VLComando As New AseCommand(VLProcedimientoAlmacenado, VLConexion.ConexionDB)
        VLComando.CommandType = CommandType.StoredProcedure

        Dim VLParametroRetorno As AseParameter

        For Each VLParametro In VLParametrosEntrada
            VLComando.Parameters.Add(VLParametro)
        Next

        For Each VLParametro In VLParametrosSalida
            VLComando.Parameters.Add(VLParametro)
        Next
        ' Parameters go to the command in the order inputs, outputs, return value. The output list
        ' is emptied here and refilled only from the executed command, so it never holds the
        ' parameters as they were before the run.
        VLParametrosSalida = New List(Of AseParameter)

        VLParametroRetorno = New AseParameter("@return", AseDbType.Integer)
        VLParametroRetorno.Direction = ParameterDirection.ReturnValue
        VLComando.Parameters.Add(VLParametroRetorno)

        Dim adaptador As AseDataAdapter
        ' The value is in seconds, so 1200 allows twenty minutes.
        VLComando.CommandTimeout = 1200
        Try
        Select Case VLDevuelveTabla
            Case -1
                ' Rows affected is not used: it is -1 when no row count is reported, for
                ' example under SET NOCOUNT ON, and that is not an error.
                VLComando.ExecuteNonQuery()
            Case 1
                Dim VLDataSet As New DataSet
                adaptador = New AseDataAdapter(VLComando)
                VLRegistros = adaptador.Fill(VLDataSet)
                VLResultadoTabla = VLDataSet
        End Select


        ' A negative row count from the fill is returned in place of the procedure's return code,
        ' and the output list stays empty.
        If VLRegistros < 0 Then
            FG_EjecutarProcedimiento = VLRegistros
        Else
            For Each VLParametro As AseParameter In DirectCast(VLComando.Parameters, ArrayList)
                If VLParametro.Direction = ParameterDirection.Output Then
                    VLParametrosSalida.Add(VLParametro)
                End If
            Next
            ' For example, a procedure ending in "return 5" makes this function return 5. In the
            ' non-query mode VLRegistros keeps its default of 0, so this branch is always taken.
            FG_EjecutarProcedimiento = Convert.ToInt32(VLComando.Parameters("@return").Value)
        End If

        Finally
            ' The connection closes on success or failure. VLEjecutado is set only when no
            ' exception escapes, so after a failure the getters still refuse to answer.
            VLConexion.Close()
        End Try

        VLEjecutado = True
    End Function

    Public Function FG_EjecutarQryASE(ByVal db As String, ByVal query As String, Optional ByVal tagConexion As String = Nothing, Optional ByVal startRecord As Integer = 0, Optional ByVal maxRecords As Integer = 0, Optional ByVal srcTable As String = Nothing) As DataSet
        If Not tagConexion Is Nothing Then
            ' A supplied tag replaces the stored one for the rest of this instance's life,
            ' including later procedure calls.
            VLCadenaConexionAuxiliar = tagConexion
        End If

        Dim VLRegistros As Integer
        Dim VLConexion As clsConexionASE

        ' Unlike StartsWith above, Substring raises ArgumentOutOfRangeException for a tag shorter
        ' than three characters.
        If VLCadenaConexionAuxiliar.Substring(0, 3) = "DES" Then
            VLConexion = New clsConexionASE(VLCadenaConexionAuxiliar, MODDECLAR.Ambiente.DESARROLLO)
        ElseIf VLCadenaConexionAuxiliar.Substring(0, 3) = "PRD" Then
            VLConexion = New clsConexionASE(VLCadenaConexionAuxiliar, MODDECLAR.Ambiente.PRODUCCION)
        Else
            VLConexion = New clsConexionASE(VLCadenaConexionAuxiliar, MODDECLAR.Ambiente.DESARROLLO)
        End If


        If VLConexion.State <> ConnectionState.Open Then VLConexion.Open()
        VLConexion.ChangeDatabase(db)

        Dim command As New AseCommand(query, VLConexion.ConexionDB)
        command.CommandType = CommandType.Text
        Dim result As New DataSet
        Dim adaptador As New AseDataAdapter(command)
        Try
        ' When startRecord is 0, all rows are loaded and maxRecords and srcTable are ignored.
        ' Otherwise a paged fill applies; for example, startRecord 20 with maxRecords 10 loads
        ' rows 20 to 29 into srcTable.
        If startRecord = 0 Then
            VLRegistros = adaptador.Fill(result)
        Else
            VLRegistros = adaptador.Fill(result, startRecord, maxRecords, srcTable)
        End If
        FG_EjecutarQryASE = result
        Finally
            VLConexion.Close()
        End Try
    End Function

    Public Function FG_ObtenerParametrosSalida() As List(Of AseParameter)
        If Not VLEjecutado Then
            Throw New Exception("No se pueden obtener los datos solicitados ya que no se ha ejecutado el SP.")
        End If

        ' The list is the one rebuilt after execution, so it is empty when the fill reported a
        ' negative count.
        Return VLParametrosSalida
    End Function

    Public Function FG_ObtenerTablasSalida() As DataSet
        If Not VLEjecutado Then
            Throw New Exception("No se pueden obtener los datos solicitados ya que no se ha ejecutado el SP.")
        End If

        ' Stays Nothing when the procedure ran in non-query mode.
        Return VLResultadoTabla
    End Function

    Public Function FG_ObtenerValorParametroSalida(pNombre As String) As Object
        If Not VLEjecutado Then
            Throw New Exception("No se pueden obtener los datos solicitados ya que no se ha ejecutado el SP.")
        End If

        Dim VLParametroSolicitado As AseParameter = Nothing
        ' The first output parameter whose trimmed name equals the trimmed request wins. For
        ' example, " @total" matches "@total".
        For Each VLParametro As AseParameter In VLParametrosSalida
            If Trim(VLParametro.ParameterName) = Trim(pNombre) Then
                VLParametroSolicitado = VLParametro
                Exit For
            End If
        Next
        If VLParametroSolicitado Is Nothing Then
            Throw New Exception("El parámetro de salida indicado no existe")
        End If

        Return VLParametroSolicitado.Value
    End Function

    Public Function FG_ObtenerMensajeImpreso() As String
        If Not VLEjecutado Then
            Throw New Exception("No se pueden obtener los datos solicitados ya que no se ha ejecutado el SP.")
        End If

        Return VLImpresiones
    End Function

    Private Function PL_RecuperarCadenaConexion(ByVal sender As Object, ByVal e As AseInfoMessageEventArgs) As Boolean
        ' The first message is stored as is, and later ones follow after CR LF, so "A" then "B"
        ' gives "A" CR LF "B". While the stored text is blank, a new message replaces it.
        If VLImpresiones.Trim = "" Then
            VLImpresiones = e.Message
        Else
            VLImpresiones += Chr(13) & Chr(10) & e.Message
        End If
    End Function
End Class
