''' <summary>
''' Runs a stored procedure through a web service and collects its result sets in SET_DATOS, and can
''' bind one table to a grid. Callers fill the global VRG_LISTA_VALORES with parameter rows and set
''' PROCEDIMIENTO, BASE_DATOS, SERVIDOR and the table indexes. They then call PL_MAPEO_LLENADO to
''' load data, or PL_EJECUTA_SP to run the procedure without loading. Both methods copy the same
''' settings into the shared vrlWSMap object before calling vrlWS, and both empty VRG_LISTA_VALORES
''' afterwards, so parameters must be queued again before each call. The first load replaces
''' SET_DATOS and later loads append rows to it, so one instance builds up data across repeated
''' calls.
''' </summary>
Public Class CLS_MAPEO
    Dim vrlEstadoBusqueda As Integer
    Dim vrlMensajeBusqueda As String
    Dim vrlProcedimiento As String
    Dim vrlBaseDatos As String
    Dim vrlUltimoValor
    ''' <summary>
    ''' Starts with no tables. PL_MAPEO_LLENADO treats a table count of zero as the first load and
    ''' replaces this DataSet with the service result.
    ''' </summary>
    Dim vrlTablaDatos As New DataSet("SetDatos")
    Dim vrlObjetoGrid = Nothing
    Dim vrlServidor = Nothing
    Dim vrlIndiceTabla As Integer
    Dim vrlIndiceTablaDestino As Integer
    ''' <summary>
    ''' Column index that PL_MAPEO_LLENADO reads from the last loaded row to set ULTIMO_VALOR. It
    ''' defaults to column 0 and is exposed as CAMPO_SIGUIENTE.
    ''' </summary>
    Dim vrlIndiceUltimoValor = 0
    '-------------------------------------------------------
    Public Property ESTADO_BUSQUEDA() As Integer
        Get
            Return vrlEstadoBusqueda
        End Get
        Set(ByVal pmValor As Integer)
            vrlEstadoBusqueda = pmValor
        End Set
    End Property
    '-------------------------------------------------------
    Public Property MENSAJE_BUSQUEDA() As String
        Get
            Return vrlMensajeBusqueda
        End Get
        Set(ByVal pmValor As String)
            vrlMensajeBusqueda = pmValor
        End Set
    End Property
    '-------------------------------------------------------
    Public Property PROCEDIMIENTO() As String
        Get
            Return vrlProcedimiento
        End Get
        Set(ByVal pmValor As String)
            vrlProcedimiento = pmValor
        End Set
    End Property
    '-------------------------------------------------------
    Public Property BASE_DATOS() As String
        Get
            Return vrlBaseDatos
        End Get
        Set(ByVal pmValor As String)
            vrlBaseDatos = pmValor
        End Set
    End Property
    '-------------------------------------------------------
    Public Property ULTIMO_VALOR()
        Get
            Return vrlUltimoValor
        End Get
        Set(ByVal pmValor)
            vrlUltimoValor = pmValor
        End Set
    End Property
    '-------------------------------------------------------
    Public Property SET_DATOS() As DataSet
        Get
            Return vrlTablaDatos
        End Get
        Set(ByVal pmValor As DataSet)
            vrlTablaDatos = pmValor
        End Set
    End Property
    '-------------------------------------------------------
    Public Property GRID()
        Get
            Return vrlObjetoGrid
        End Get
        Set(ByVal pmValor)
            vrlObjetoGrid = pmValor
        End Set
    End Property
    '-------------------------------------------------------
    Public Property SERVIDOR() As String
        Get
            Return vrlServidor
        End Get
        Set(ByVal pmValor As String)
            vrlServidor = pmValor
        End Set
    End Property
    '-------------------------------------------------------
    Public Property INDICE_TABLA() As Integer
        Get
            Return vrlIndiceTabla
        End Get
        Set(ByVal pmValor As Integer)
            vrlIndiceTabla = pmValor
        End Set
    End Property
    '-------------------------------------------------------
    Public Property CAMPO_SIGUIENTE()
        Get
            Return vrlIndiceUltimoValor
        End Get
        Set(ByVal pmValor)
            vrlIndiceUltimoValor = pmValor
        End Set
    End Property
    ''' <summary>
    ''' When above 0, only table INDICE_TABLA of the result is appended, into this table of
    ''' SET_DATOS. At 0, every result table is appended to the table with the same index, and
    ''' ULTIMO_VALOR is then read from table 0.
    ''' </summary>
    Public Property INDICE_TABLA_DESTINO() As Integer
        Get
            Return vrlIndiceTablaDestino
        End Get
        Set(ByVal pmValor As Integer)
            vrlIndiceTablaDestino = pmValor
        End Set
    End Property

    ''' <summary>
    ''' DataSet returned by the most recent service call made by either method.
    ''' </summary>
    Dim _vrl_tabla As DataSet

    ''' <summary>
    ''' Returns True once the service call has completed and the result is merged. Returns False
    ''' when no parameter rows are queued or the service check fails.
    ''' </summary>
    Function PL_MAPEO_LLENADO() As Boolean
        Try
            ' Builds a jagged array with one element per queued parameter row. With an empty list
            ' the upper bound is -1, which gives a zero-length array that the check below rejects.
            Dim pmparametros(VRG_LISTA_VALORES.Count - 1)() As Object
            Dim vlcontador As Integer
            For Each item In VRG_LISTA_VALORES
                pmparametros(vlcontador) = item
                vlcontador += 1
            Next
            vrlWSMap.PRT_BASE_DATOS = vrlBaseDatos
            vrlWSMap.PRT_ESTADO_BUSQUEDA = vrlEstadoBusqueda
            vrlWSMap.PRT_PROCEDIMIENTO = vrlProcedimiento
            vrlWSMap.PRT_SERVIDOR = vrlServidor
            vrlWSMap.PRT_TABLA_DATOS = vrlTablaDatos
            vrlWSMap.PRT_PARAMETROS_SYBASE = pmparametros
            If pmparametros.Count() <= 0 Then
                Return False
            End If
            ' When this check fails, nothing is loaded and False is returned.
            If FLValidaServicioWeb() Then
                _vrl_tabla = vrlWS.WMEjcutaProcedimiento(vrlWSMap, False)
            Else
                VRG_LISTA_VALORES.Clear()
                Return False
            End If

            ' An empty result clears ULTIMO_VALOR and leaves SET_DATOS as it was.
            If _vrl_tabla.Tables.Count <= 0 Then
                vrlUltimoValor = Nothing
            Else
                If _vrl_tabla.Tables(INDICE_TABLA).Rows.Count > 0 Then
                    ' On the first load the result DataSet is adopted whole. For example, a first
                    ' call returning 50 rows makes SET_DATOS that result. A second call returning
                    ' 20 rows with INDICE_TABLA_DESTINO 0 appends them, leaving 70 rows in table
                    ' 0.
                    If vrlTablaDatos.Tables.Count <= 0 Then
                        vrlTablaDatos = _vrl_tabla
                    Else
                        If INDICE_TABLA_DESTINO > 0 Then
                            Dim rows_array(_vrl_tabla.Tables(INDICE_TABLA).Rows.Count - 1) As DataRow
                            _vrl_tabla.Tables(INDICE_TABLA).Rows.CopyTo(rows_array, 0)
                            ' PreserveChanges loads each row into the existing table. Where that
                            ' table has a primary key, a row with a matching key updates the
                            ' existing row instead of adding another one.
                            rows_array.CopyToDataTable(vrlTablaDatos.Tables(INDICE_TABLA_DESTINO), LoadOption.PreserveChanges)
                        Else
                            Dim vlindice As Integer
                            ' Copies result table i into SET_DATOS table i, so SET_DATOS needs at
                            ' least as many tables as the result has.
                            For Each tblColeccion As DataTable In _vrl_tabla.Tables
                                Dim rows_array(_vrl_tabla.Tables(vlindice).Rows.Count - 1) As DataRow
                                _vrl_tabla.Tables(vlindice).Rows.CopyTo(rows_array, 0)

                                rows_array.CopyToDataTable(vrlTablaDatos.Tables(vlindice), LoadOption.PreserveChanges)
                                vlindice += 1
                            Next
                        End If
                    End If
                    ' Takes the last row of the destination table after appending and reads column
                    ' CAMPO_SIGUIENTE from it. With 70 rows this is row 69.
                    vrlUltimoValor = vrlTablaDatos.Tables(INDICE_TABLA_DESTINO).AsEnumerable(vrlTablaDatos.Tables(INDICE_TABLA_DESTINO).Rows.Count - 1).Item(vrlIndiceUltimoValor)
                Else

                    ' A result with no rows in INDICE_TABLA is adopted only on the first load,
                    ' which still gives the caller the table schema. ULTIMO_VALOR keeps its
                    ' previous value.
                    If vrlTablaDatos.Tables.Count <= 0 Then
                        vrlTablaDatos = _vrl_tabla
                    End If
                End If
            End If
            ' The grid is late bound, so any object with DataSource and Tag works here. It shows
            ' table INDICE_TABLA, and Tag carries that table's row count.
            If Not vrlObjetoGrid Is Nothing AndAlso vrlTablaDatos.Tables.Count > 0 Then
                vrlObjetoGrid.DataSource = vrlTablaDatos.Tables(INDICE_TABLA)
                vrlObjetoGrid.Tag = vrlTablaDatos.Tables(INDICE_TABLA).Rows.Count
            End If

            If vrlTablaDatos.Tables.Count > 0 Then
                vrgParametros.REGISTROS = vrlTablaDatos.Tables(INDICE_TABLA).Rows.Count
            Else
                vrgParametros.REGISTROS = 0

            End If

            VRG_LISTA_VALORES.Clear()
            Return True
        Catch ex As Exception
            VRG_LISTA_VALORES.Clear()
            ' Service errors carry "status|message". For example, "50001|Cliente no existe" sets
            ' ESTADO_BUSQUEDA to 50001 and MENSAJE_BUSQUEDA to the text, after the server prefix
            ' is removed from the status part. A message without "|" gives status 9999 and the
            ' full text.
            Dim _Split() As Object = Split(ex.Message, "|")
            If ex.Message.Contains("|") Then
                If _Split.Length > 0 Then
                    vrlEstadoBusqueda = _Split(0).ToString().Replace("Server was unable to process request. --->", "")
                    vrlMensajeBusqueda = _Split(1)
                Else
                    vrlEstadoBusqueda = 9999
                    vrlMensajeBusqueda = ex.Message
                End If
            Else
                vrlEstadoBusqueda = 9999
                vrlMensajeBusqueda = ex.Message
            End If
            ' Rethrows with only the message text, so callers read the status from
            ' ESTADO_BUSQUEDA.
            Throw New Exception(vrlMensajeBusqueda)
        End Try
    End Function


    ''' <summary>
    ''' Runs the procedure with the flag True and loads nothing into SET_DATOS or the grid.
    ''' VRG_LISTA_VALORES is cleared here on success and on failure.
    ''' </summary>
    Function PL_EJECUTA_SP() As Boolean
        Try
            ' No empty-parameter check is made here, so the procedure runs even when no rows are
            ' queued.
            Dim pmparametros(VRG_LISTA_VALORES.Count - 1)() As Object
            Dim vlcontador As Integer
            For Each item In VRG_LISTA_VALORES
                pmparametros(vlcontador) = item
                vlcontador += 1
            Next
            vrlWSMap.PRT_BASE_DATOS = vrlBaseDatos
            vrlWSMap.PRT_ESTADO_BUSQUEDA = vrlEstadoBusqueda
            vrlWSMap.PRT_PROCEDIMIENTO = vrlProcedimiento
            vrlWSMap.PRT_SERVIDOR = vrlServidor
            vrlWSMap.PRT_TABLA_DATOS = vrlTablaDatos
            vrlWSMap.PRT_PARAMETROS_SYBASE = pmparametros

            If FLValidaServicioWeb() Then
                ' The result is kept only in _vrl_tabla. SET_DATOS, ULTIMO_VALOR, the grid and
                ' REGISTROS stay unchanged.
                _vrl_tabla = vrlWS.WMEjcutaProcedimiento(vrlWSMap, True)
                VRG_LISTA_VALORES.Clear()
                Return True
            End If
            VRG_LISTA_VALORES.Clear()
            Return False
        Catch ex As Exception
            VRG_LISTA_VALORES.Clear()

            Dim _Split As Object = Split(ex.Message, "|")

            ' The status is split out only when the message has at least two parts. Otherwise the
            ' status is 9999 and the message is the full text.
            If _Split.Length > 1 Then
                vrlEstadoBusqueda = _Split(0).ToString().Replace("Server was unable to process request. --->", "")

                vrlMensajeBusqueda = _Split(1)
            Else
                vrlEstadoBusqueda = 9999
                vrlMensajeBusqueda = ex.Message
            End If
            Throw New Exception(vrlMensajeBusqueda)
        End Try
    End Function

End Class
