' Supplies database connection strings by key. A key/value table of Base64-encoded strings is
' fetched through a web-service procedure call into the global vrgTablaConexiones. The value for a
' key is decoded as ASCII and returned only after a test connection with the matching provider
' opens. The first FGCadenaConexion overload serves a started desktop session and expects the
' table to be loaded already. The second serves standalone callers: it forces the Lantano server
' type and loads the table itself when it is empty.
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports Sybase.Data.AseClient
Imports MySql.Data.MySqlClient
Imports System.Security.Cryptography
Imports System.Windows.Forms

Module clsModConect
	''' <summary>
	''' Environment name last chosen by PLObtieneDatosConexion or by the standalone overload, shared
	''' by both.
	''' </summary>
	Private _vrlAmbiente As String

    ''' <summary>
    ''' Scans the rows in order, comparing each row's Llave to the key, and returns the Valor of the
    ''' first match. A missing key and an empty table both throw the same error.
    ''' </summary>
    Private Function PLBuscaCandenaConexion(ByVal pmLlave As String) As String
        Dim vrlFila As DataRow

        If vrgTablaConexiones.Rows.Count > 0 Then
            For Each vrlFila In vrgTablaConexiones.Rows
                If vrlFila.Item("Llave") = pmLlave Then
                    Return vrlFila.Item("Valor")
                End If
            Next
            Throw New Exception("No existe el registro de conexión.")

        Else
            Throw New Exception("No existe el registro de conexión.")
        End If
    End Function

    Public Function FGCadenaConexion(ByVal pmTagConexion As String, _
                                     ByRef pmTipo As TipoCadenaConexion) As String
        ' Returns the decoded string when the test connection succeeds. Returns Nothing when
        ' FLTestSQLServer returns False, which happens only when pmTipo matches none of its cases.
        Try
            If (vrgParametros Is Nothing) Then
                Throw New Exception("Ambiente de Escritorio TALLETRA no iniciado, favor de utilizar funciones de ambiente desconectado.")
            End If

            ' In Visual Basic, comparing Nothing with "" gives True, so the equality test alone
            ' already covers a Nothing value.
            If (vrgParametros.SERVIDOR = "" Or vrgParametros.SERVIDOR Is Nothing) Then
                If (vrgParametros.SERVIDOR_DOMINIO = "" Or vrgParametros.SERVIDOR_DOMINIO Is Nothing) Then
                    Throw New Exception("Favor de seleccionar un servidor para iniciar la conexión.")
                End If
            End If

            If vrgTablaConexiones.Rows.Count > 0 Then

                ' The key is looked up and decoded twice, once to test and once to return. A value
                ' that is not valid Base64 throws here, and the catch rewraps it.
                If FLTestSQLServer( _
                    Encoding.ASCII.GetString( _
                    Convert.FromBase64String( _
                    PLBuscaCandenaConexion(pmTagConexion))), pmTipo) = True Then

                    Return Encoding.ASCII.GetString( _
                    Convert.FromBase64String( _
                     PLBuscaCandenaConexion(pmTagConexion)))
                End If

            Else
                Throw New Exception("No existe el registro de conexión.")
            End If
            Return Nothing
        Catch ex As Exception
            ' Rewrapping keeps only the message text and drops the original exception type.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Standalone overload. It refuses to run when TERMINAL is set, forces the Lantano server type,
    ''' uses pmAmbiente as SERVIDOR, and loads the table on first use.
    ''' </summary>
    Public Function FGCadenaConexion(ByVal pmTagConexion As String, _
                                    ByVal pmAmbiente As String, _
                                    ByRef pmTipo As TipoCadenaConexion) As String
        Try
            If Not (vrgParametros.TERMINAL Is Nothing) Then
                Throw New Exception("Ambiente de Escritorio TALLETRA iniciado, favor de utilizar funciones de ambiente con Escritorio TALLETRA.")
            End If

            _vrlAmbiente = pmAmbiente
            vrgTipoServidor = TipoServidor.Lantano
            vrgParametros.SERVIDOR = _vrlAmbiente
            ' The table is loaded only when it is empty, so rows loaded earlier for another
            ' environment are reused as they are.
            If Not vrgTablaConexiones.Rows.Count > 0 Then
                PLObtieneDatosConexion()
            End If

            If vrgTablaConexiones.Rows.Count > 0 Then

                If FLTestSQLServer( _
                    Encoding.ASCII.GetString( _
                    Convert.FromBase64String( _
                   PLBuscaCandenaConexion(pmTagConexion))), pmTipo) = True Then

                    Return Encoding.ASCII.GetString( _
                    Convert.FromBase64String( _
                    PLBuscaCandenaConexion(pmTagConexion)))

                End If

            Else

                Throw New Exception("No existe el registro de conexión.")
            End If
            ' Dispose runs when the test returns False or when anything throws. The successful
            ' return skips it.
            vrgTablaConexiones.Dispose()
            Return Nothing
        Catch ex As Exception
            vrgTablaConexiones.Dispose()
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The optional pmParametros replaces the global vrgParametros before the environment is
    ''' chosen. The optional pmAmbiente overrides the chosen environment name.
    ''' </summary>
    Public Sub PLObtieneDatosConexion(Optional ByVal pmAmbiente As String = Nothing, Optional ByVal pmParametros As CLS_PARAMETROS = Nothing)

        Dim dtsResultado As New CLS_MAPEO

        Cursor.Current = Cursors.WaitCursor

        If pmParametros IsNot Nothing Then
            vrgParametros = pmParametros
        End If

        ' Lantano uses SERVIDOR and Dominio uses SERVIDOR_DOMINIO. MultiSesion decides by
        ' vrgTipoModulo. For domain, the table is emptied when vrgMiembroDe is empty, or in
        ' MultiSesion also when it is absent.
        If vrgTipoServidor = TipoServidor.Lantano Then
            _vrlAmbiente = vrgParametros.SERVIDOR
        ElseIf vrgTipoServidor = TipoServidor.Dominio Then
            _vrlAmbiente = vrgParametros.SERVIDOR_DOMINIO

            If vrgMiembroDe IsNot Nothing Then
                If vrgMiembroDe.Count = 0 Then
                    vrgTablaConexiones.Rows.Clear()
                End If
            End If

        ElseIf vrgTipoServidor = TipoServidor.MultiSesion Then

            If vrgTipoModulo = TipoModulo.Lantano Then
                _vrlAmbiente = vrgParametros.SERVIDOR
            ElseIf vrgTipoModulo = TipoModulo.Dominio Then
                _vrlAmbiente = vrgParametros.SERVIDOR_DOMINIO

                If vrgMiembroDe IsNot Nothing Then
                    If vrgMiembroDe.Count = 0 Then
                        vrgTablaConexiones.Rows.Clear()
                    End If
                Else
                    vrgTablaConexiones.Rows.Clear()
                End If

            End If
        End If

        If pmAmbiente Is Nothing Then : pmAmbiente = _vrlAmbiente : End If


        ' Queues three parameters in order for the menu procedure: the transaction, operation
        ' "CL", and the environment name as @i_servidor.
        PMPasoValoresWS(SqlConn, "@t_trn", 0, 56, VRG_TRANSACCION_MENU, False)
        PMPasoValoresWS(SqlConn, "@i_operacion", 0, 47, "CL", False)
        PMPasoValoresWS(SqlConn, "@i_servidor", 0, 47, pmAmbiente, False)
        ' dtsResultado is a new CLS_MAPEO, so its SET_DATOS holds only this call's result.
        If FMTransmitirWS(SqlConn, "", dbsybase.lantano, VRG_PROCEDIMIENTO_MENU, dtsResultado) Then
            ' On the first load the result table itself becomes vrgTablaConexiones. The merge loop
            ' below then finds every key already present and adds nothing.
            If vrgTablaConexiones.Columns.Count <= 0 Then
                vrgTablaConexiones = dtsResultado.SET_DATOS.Tables(0)
            End If

            ' Rows.Find needs a primary key on Llave, so it is set the first time only.
            If vrgTablaConexiones.PrimaryKey.Length <= 0 Then
                Dim vltColumnas(0) As DataColumn
                vltColumnas(0) = vrgTablaConexiones.Columns("Llave")
                vrgTablaConexiones.PrimaryKey = vltColumnas
                vrgTablaConexiones.DefaultView.Sort = "Llave"
            End If

            ' Adds only keys that are not in the table yet and keeps existing values. For example,
            ' if the table holds A and B and the result holds A and C, then C is added and A keeps
            ' its old value.
            For Each vlrFila As DataRow In dtsResultado.SET_DATOS.Tables(0).Rows
                Dim vlrBuscadorFila As DataRow = vrgTablaConexiones.Rows.Find(vlrFila("Llave"))
                If (vlrBuscadorFila Is Nothing) Then
                    Dim rowtemp(1) As String
                    rowtemp(0) = vlrFila("Llave")
                    rowtemp(1) = vlrFila("Valor")
                    vrgTablaConexiones.Rows.Add(rowtemp)
                End If
            Next
            VRG_LISTA_VALORES.Clear()
        End If
    End Sub

    Private Function FLTestSQLServer(ByVal pmCandena As String, ByVal pmTipo As TipoCadenaConexion) As Boolean

        Cursor.Current = Cursors.WaitCursor

        ' Only the exact text "Connect Timeout=360" is shortened to 2 seconds for the test. Any
        ' other timeout is left unchanged.
        pmCandena = pmCandena.Replace("Connect Timeout=360", "Connect Timeout=2")

        Try
            ' Each provider opens the connection and switches to a fixed database, so the string
            ' must also allow access to that database. Using closes the connection before
            ' returning. A pmTipo with no matching case falls through, and the function returns
            ' False.
            Select Case pmTipo
                Case TipoCadenaConexion.MicosoftSQLServer
                    Using vrlConeccion As New SqlConnection(pmCandena)
                        vrlConeccion.Open()
                        vrlConeccion.ChangeDatabase("master")
                        Cursor.Current = Cursors.Default
                        Return True
                    End Using

                Case TipoCadenaConexion.AseSQLServer
                    Using vrlConeccion As New AseConnection(pmCandena)
                        vrlConeccion.Open()
                        vrlConeccion.ChangeDatabase("master")
                        Cursor.Current = Cursors.Default
                        Return True
                    End Using

                Case TipoCadenaConexion.MySQLServer
                    Using vrlConeccion As New MySqlConnection(pmCandena)
                        vrlConeccion.Open()
                        vrlConeccion.ChangeDatabase("FIRMDAT")
                        Cursor.Current = Cursors.Default
                        Return True
                    End Using
                Case TipoCadenaConexion.Oracle
                    Using vrlConeccion As New System.Data.OracleClient.OracleConnection(pmCandena)
                        vrlConeccion.Open()
                        vrlConeccion.ChangeDatabase("ACSEL")
                        Cursor.Current = Cursors.Default
                        Return True
                    End Using
            End Select

        Catch ex As Exception
            Cursor.Current = Cursors.Default
            ' The cursor is reset before rethrowing, and the inner exception's message is used
            ' when one is present.
            If ex.InnerException IsNot Nothing Then
                Throw New Exception("No fue posible establecer una conexion con el servidor." & vbCrLf & vbCrLf & "Control de Excepción" & vbCrLf & vbCrLf & ex.InnerException.Message)
            Else
                Throw New Exception("No fue posible establecer una conexion con el servidor." & vbCrLf & vbCrLf & "Control de Excepción" & vbCrLf & vbCrLf & ex.Message)
            End If

        End Try

    End Function

End Module
