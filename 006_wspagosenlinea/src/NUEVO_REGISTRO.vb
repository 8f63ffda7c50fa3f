' Registers a new payment session and records each web-service exchange for it in
' bv_pagos_igssprecapi. NUEVOREGISTRO runs a stored procedure for the session id and turns its
' reply row into a Respuesta. Solicitud_ws, Consulta_ws and Pago_ws each build a parameterized
' UPDATE keyed by SessionID from one of the nested structures and hand it to ConsultasBD, which
' attaches a connection and executes it. Those UPDATEs change nothing unless a row with that
' session id already exists. NUEVOREGISTRO reports failures through its return value, while the
' UPDATE methods let database errors propagate.
Imports Sybase.Data.AseClient
Public Class NUEVO_REGISTRO
    Inherits Base_Modelo

    ''' <summary>
    ''' Every failure path returns CODIGO 1000 with EXITO False, and the paths differ only by
    ''' message: M01 for an empty or too-narrow reply table, M02 when fewer than two result sets
    ''' come back, and M03 for any exception.
    ''' </summary>
    Public Overrides Function NUEVOREGISTRO(ByVal SessionID As String) As Respuesta
        ' Retorna un codigo de exito el modelo, en el catch retorna un codigo de error
        Dim sda As New AseDataAdapter
        Dim ResultadoRes As Respuesta
        ResultadoRes = Nothing
        Dim DS As New DataSet
        Dim dtbRetorno As New DataTable

        Try

            ' The connection is never opened here; the data adapter's Fill opens and closes it
            ' around the query.
            Dim sConexion As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("SybaseCxCA"))
            Dim scommand As New AseCommand("sp_igssprecapi_nuevopago", sConexion)

            scommand.CommandType = CommandType.StoredProcedure
            scommand.Parameters.Add("@i_sessionid", SessionID)

            sda.SelectCommand = scommand
            sda.Fill(DS)

            ' Only the second result set is read and the first is ignored, so a procedure that
            ' returns just one set takes the M02 path.
            If DS.Tables.Count > 1 Then
                dtbRetorno = DS.Tables(1) 'Tabla de de retorno sql

                ' Three columns are required because items 0, 1 and 2 of the first row are read;
                ' rows after the first are ignored.
                If dtbRetorno.Rows.Count > 0 And dtbRetorno.Columns.Count > 2 Then 'Validar retorno del SP  Si detecta cero

                    ' Column 0 is parsed through its text, so a non-integer code throws and ends
                    ' in M03. Example: a row (5, OK, 0) yields CODIGO 5, EXITO True and MENSAJE
                    ' OK.
                    ResultadoRes.CODIGO = Convert.ToInt32(dtbRetorno.Rows(0).Item(0).ToString)
                    ' Success depends only on column 2 being exactly the text 0; 00 or a NULL,
                    ' whose text is empty, gives EXITO False.
                    If dtbRetorno.Rows(0).Item(2).ToString = "0" Then
                        ResultadoRes.EXITO = True
                    Else
                        ResultadoRes.EXITO = False
                    End If
                    ResultadoRes.MENSAJE = dtbRetorno.Rows(0).Item(1).ToString
                    Return ResultadoRes

                Else 'SI retorna sin datos 
                    ResultadoRes.CODIGO = 1000
                    ResultadoRes.EXITO = False
                    ResultadoRes.MENSAJE = "ERROR: M01 SIN DATOS DE RETORNO"
                    Return ResultadoRes
                End If

            Else 'No existe o no se creo el DS.table retorno
                ResultadoRes.CODIGO = 1000
                ResultadoRes.EXITO = False
                ResultadoRes.MENSAJE = "ERROR: M02 SIN ESTRUCTURA DE RETORNO"
                Return ResultadoRes
            End If

        Catch ex As Exception

            ' The exception is discarded, so callers see only the fixed M03 message.
            ResultadoRes.CODIGO = CInt("1000")
            ResultadoRes.EXITO = False
            ResultadoRes.MENSAJE = "ERROR: M03 ERROR DE MODELO MANEJADO"
            Return ResultadoRes
        End Try

    End Function

    ''' <summary>
    ''' XmlIN and XmlOut must both be set, because reading OuterXml from Nothing throws before the
    ''' command reaches the database.
    ''' </summary>
    Public Sub Solicitud_ws(ByVal Datos As Solicitud)
        Dim sCommand As New AseCommand()
        sCommand.CommandType = CommandType.Text
        Dim strSQL As String
        strSQL = "UPDATE bv_pagos_igssprecapi SET SolicitudIn = @i_SolicitudIn, SolicitudOut = @i_SolicitudOut, Slctd_MsjRetorno = @i_Slctd_MsjRetorno, Slctd_CodigoRetorno = @i_Slctd_CodigoRetorno, estado = @i_estado " + _
        "WHERE SessionID = @i_SessionID "

        sCommand.CommandText = strSQL

        sCommand.Parameters.Add("@i_SolicitudIn", Datos.XmlIN.OuterXml)
        sCommand.Parameters.Add("@i_SolicitudOut", Datos.XmlOut.OuterXml)
        sCommand.Parameters.Add("@i_Slctd_MsjRetorno", Datos.MsjRetorno)
        sCommand.Parameters.Add("@i_Slctd_CodigoRetorno", Datos.CodigoRetorno)
        sCommand.Parameters.Add("@i_estado", Datos.estado)
        sCommand.Parameters.Add("@i_SessionID", Datos.SessionID)

        ' The affected-row count is not checked, so an unknown SessionID updates nothing and
        ' raises no error.
        ConsultasBD(sCommand)
    End Sub

    ''' <summary>
    ''' Follows the same pattern as Solicitud_ws for the query stage and also stores the operation
    ''' and sequence numbers.
    ''' </summary>
    Public Sub Consulta_ws(ByVal Datos As Consulta)
        Dim sCommand As New AseCommand()
        sCommand.CommandType = CommandType.Text
        Dim strSQL As String

        strSQL = "UPDATE bv_pagos_igssprecapi SET ConsultaIn = @i_ConsultaIn," + _
        "ConsultaOut = @i_ConsultaOut," + _
        "Cnslt_NoOperacion = @i_Cnslt_NoOperacion, Cnslt_NoSecuencial = @i_Cnslt_NoSecuencial, Cnslt_CodigoRetorno = @i_Cnslt_CodigoRetorno, Cnslt_MsjRetorno = @i_Cnslt_MsjRetorno, estado = @i_estado WHERE SessionID = @i_SessionID"

        sCommand.CommandText = strSQL

        sCommand.Parameters.Add("@i_ConsultaIn", Datos.XmlIN.OuterXml)
        sCommand.Parameters.Add("@i_ConsultaOut", Datos.XmlOut.OuterXml)
        sCommand.Parameters.Add("@i_Cnslt_NoOperacion", Datos.NoOperacion)
        sCommand.Parameters.Add("@i_Cnslt_NoSecuencial", Datos.NoSecuencial)
        sCommand.Parameters.Add("@i_Cnslt_CodigoRetorno", Datos.CodigoRetorno)
        sCommand.Parameters.Add("@i_Cnslt_MsjRetorno", Datos.MsjRetorno)
        sCommand.Parameters.Add("@i_estado", Datos.estado)
        sCommand.Parameters.Add("@i_SessionID", Datos.SessionID)

        ConsultasBD(sCommand)
    End Sub

    Public Sub Pago_ws(ByVal Datos As Pago)
        Dim sCommand As New AseCommand()
        sCommand.CommandType = CommandType.Text
        Dim strSQL As String

        strSQL = "UPDATE bv_pagos_igssprecapi SET " & _
                " PagoIn = @i_PagoIn," & _
                " PagoOut = @i_PagoOut," & _
                " Pago_MarcaCaja = @i_Pago_MarcaCaja," & _
                " Pago_Secuencial = @i_Pago_Secuencial," & _
                " Pago_NoOperacion = @i_Pago_NoOperacion," & _
                " Pago_CodigoRetorno = @i_Pago_CodigoRetorno," & _
                " Pago_MsjRetorno = @i_Pago_MsjRetorno," & _
                " estado = @i_estado" & _
                " WHERE SessionID = @i_SessionID "
        sCommand.CommandText = strSQL

        sCommand.Parameters.Add("@i_PagoIn", Datos.XmlIN.OuterXml)
        sCommand.Parameters.Add("@i_PagoOut", Datos.XmlOut.OuterXml)
        sCommand.Parameters.Add("@i_Pago_NoOperacion", Datos.NoOperacion)
        sCommand.Parameters.Add("@i_Pago_MarcaCaja", Datos.MarcadeCaja)
        sCommand.Parameters.Add("@i_Pago_Secuencial", Datos.NoSecuencial)
        sCommand.Parameters.Add("@i_Pago_CodigoRetorno", Datos.CodigoRetorno)
        sCommand.Parameters.Add("@i_Pago_MsjRetorno", Datos.MsjRetorno)
        sCommand.Parameters.Add("@i_estado", Datos.estado)
        sCommand.Parameters.Add("@i_SessionID", Datos.SessionID)

        ConsultasBD(sCommand)
    End Sub

    ''' <summary>
    ''' Uses a fresh connection for each command. Errors reach the caller.
    ''' </summary>
    Private Sub ConsultasBD(ByVal scommand As AseCommand)
        Try
            Using sConexion As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("SybaseCxCA"))
                ' The command builders carry no connection, so it is bound here, and the Using
                ' block disposes the connection even when ExecuteNonQuery throws.
                scommand.Connection = sConexion
                sConexion.Open()
                scommand.ExecuteNonQuery()
                sConexion.Close()
            End Using

        Catch ex As Exception
            ' Throw with no argument rethrows the exception with its original stack trace.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Holds the values that Consulta_ws writes; both XmlDocument fields are stored as their
    ''' OuterXml text.
    ''' </summary>
    Public Structure Consulta
        Public XmlIN As System.Xml.XmlDocument
        Public XmlOut As System.Xml.XmlDocument
        Public MsjRetorno As String
        Public CodigoRetorno As String
        Public NoOperacion As String
        Public NoSecuencial As String
        Public estado As String
        Public SessionID As String
    End Structure

    ''' <summary>
    ''' Holds the values that Pago_ws writes, each mapped to a Pago_ column of the same row.
    ''' </summary>
    Public Structure Pago
        Public XmlIN As System.Xml.XmlDocument
        Public XmlOut As System.Xml.XmlDocument
        Public MsjRetorno As String
        Public MarcadeCaja As String
        Public CodigoRetorno As String
        Public NoOperacion As String
        Public NoSecuencial As String
        Public estado As String
        Public SessionID As String
    End Structure

    ''' <summary>
    ''' Holds the values that Solicitud_ws writes: the XML pair, the return message and code, the
    ''' estado and the SessionID key.
    ''' </summary>
    Public Structure Solicitud
        Public XmlIN As System.Xml.XmlDocument
        Public XmlOut As System.Xml.XmlDocument
        Public MsjRetorno As String
        Public CodigoRetorno As String
        Public estado As String
        Public SessionID As String
    End Structure

End Class
