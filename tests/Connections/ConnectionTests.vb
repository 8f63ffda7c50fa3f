' Part 004 keeps its connection table and queued parameters module-wide, so its tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Part 004 as 007 and 002 use it, without the desktop environment: connection strings by tag
' from the connection table that the procedure service answers (stubs/db/lantano.sql).
Public Class ConnectionTests

    <Fact>
    Public Sub C1_SqlServerOracleAndAseConnectionsOpenByTag()
        ' Each connection class is built from a tag and an environment; the SQL one then opens on
        ' a named database.
        Using sql As New clsConexionSQL("DES_BD_WU", MODDECLAR.Ambiente.PruebasDAC)
            sql.Open("BD_WU")
            Assert.Equal(ConnectionState.Open, sql.State)
            Using command As New SqlClient.SqlCommand("select count(*) from lantano..cadenas_conexion", sql.ConexionDB)
                Assert.True(CInt(command.ExecuteScalar()) >= 4)
            End Using
        End Using
        Using oracle As New clsConexionOracle("DES_ACSEL", MODDECLAR.Ambiente.DESARROLLO)
            oracle.Open()
            ' The Oracle connection opens on its tag first and only then switches database.
            oracle.ChangeDatabase("ACSEL")
            Assert.Equal(ConnectionState.Open, oracle.State)
        End Using
        Dim ase As New clsConexionASE("DES_REMESAS", MODDECLAR.Ambiente.DESARROLLO)
        ase.Open()
        ase.ChangeDatabase("cob_remesas")
        Assert.Equal(ConnectionState.Open, ase.ConexionDB.State)
        ase.Close()
    End Sub

    <Fact>
    Public Sub C1_UnknownTagHasNoConnection()
        Using sql As New clsConexionSQL("DES_NO_EXISTE", MODDECLAR.Ambiente.DESARROLLO)
            ' An unknown tag is accepted by the constructor and fails only at Open.
            Dim failure As Exception = Assert.ThrowsAny(Of Exception)(Sub() sql.Open())
            Assert.Equal("No existe el registro de conexión.", failure.Message)
        End Using
    End Sub

    <Fact>
    Public Sub C2_ProcedureRowsComeBackThroughTheService()
        Dim mapeo As New CLS_MAPEO With {.PROCEDIMIENTO = "sp_cons_cliente_dpi", .BASE_DATOS = "lantano"}
        ' Parameters are queued module-wide, each with its name and value, before the call that
        ' takes them.
        PMPasoValoresWS(SqlConn, "@i_proceso", 0, 47, "N", False)
        PMPasoValoresWS(SqlConn, "@i_apellido1", 0, 39, "RAMIREZ", False)
        Assert.True(mapeo.PL_MAPEO_LLENADO())
        Assert.Equal(1, mapeo.SET_DATOS.Tables(0).Rows.Count)
        Assert.Equal("JORGE ALBERTO RAMIREZ CASTILLO", mapeo.ULTIMO_VALOR)
        ' vrgParametros.REGISTROS holds the row count as text.
        Assert.Equal("1", vrgParametros.REGISTROS)
        ' A call that succeeds consumes its queued parameters too.
        PMPasoValoresWS(SqlConn, "@i_proceso", 0, 47, "N", False)
        PMPasoValoresWS(SqlConn, "@i_apellido1", 0, 39, "RAMIREZ", False)
        Assert.True(mapeo.PL_EJECUTA_SP())
        ' The queue is empty afterwards, so a later call does not pick up these parameters.
        Assert.Equal(0, VRG_LISTA_VALORES.Count)
    End Sub

    ' A procedure's error reaches the caller as its code and message, from either method.
    <Fact>
    Public Sub C2_ServerErrorGivesItsCode()
        Dim mapeo As New CLS_MAPEO With {.PROCEDIMIENTO = "sp_inf_complemento", .BASE_DATOS = "lantano"}
        ' Both methods run in turn on the same mapeo, and the parameters are queued again each
        ' time because a failing call also empties the queue.
        For Each ejecuta As Func(Of Boolean) In New Func(Of Boolean)() {AddressOf mapeo.PL_EJECUTA_SP, AddressOf mapeo.PL_MAPEO_LLENADO}
            PMPasoValoresWS(SqlConn, "@t_trn", 0, 56, 7301, False)
            PMPasoValoresWS(SqlConn, "@i_operacion", 0, 47, "C", False)
            PMPasoValoresWS(SqlConn, "@i_prestamo", 0, 39, "PR-0000", False)
            Assert.ThrowsAny(Of Exception)(Function() ejecuta())
            ' The procedure's error code 50000 and its message, prefixed with the bracketed
            ' procedure name and two spaces, are left on the mapeo after the throw.
            Assert.Equal(50000, mapeo.ESTADO_BUSQUEDA)
            Assert.Contains("[sp_inf_complemento]  No existe el prestamo PR-0000", mapeo.MENSAJE_BUSQUEDA)
            Assert.Equal(0, VRG_LISTA_VALORES.Count)
        Next
    End Sub

    <Fact>
    Public Sub C3_DirectoryEntryOpens()
        Dim ldap As New clsLDAP()
        ldap.Open()
        ' RefreshCache loads the entry's properties from the directory, so the entry is actually
        ' bound here rather than only constructed.
        ldap.ConexionLDAP.RefreshCache()
        Assert.Equal("dc=corp", ldap.ConexionLDAP.Name)
    End Sub
End Class
