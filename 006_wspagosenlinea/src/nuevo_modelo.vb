' Draws transaction numbers from a counter table and stores the XML exchanged at each stage of a
' payment or reversal in one row per transaction. ConsultaPrevia_S creates the row under a number
' from Secuencial. SolicitudRec_S, SolicitudRec_R and both reversal methods find that row by
' pi_notransaccion, while PagoForm_S and PagoRec_S find it by pi_sessionid, which only
' SolicitudRec_R writes, so SolicitudRec_R must run before them. SecuencialPago maps a session id
' back to its transaction number. No method checks the current pi_estado, so calls made out of
' order simply overwrite it.
Imports Sybase.Data.AseClient

''' <summary>
''' Records each payment stage in bv_pagos_lorletix_nv. Every method opens its own connection. Each
''' stage sets a lower pi_estado than the one before: 13, 12, 10, 9, 8 for a payment and 7, 6 for a
''' reversal.
''' </summary>
Public Class nuevo_modelo

    ''' <summary>
    ''' Returns the current value of the single 'unico' counter row and stores that value plus one.
    ''' It returns 0 when the row is missing, when the counter changed after the read, or when any
    ''' step throws, so 0 never marks a real number.
    ''' </summary>
    Public Function Secuencial(ByVal Formulario As String) As String
        Dim SecuencialBV As Int32

        Dim sda As New AseDataAdapter
        Dim dtbVersion As New DataTable
        Dim DS As New DataSet
        Dim sConexion As AseConnection
        Dim scommand As AseCommand

        Dim scommand_Secuencial As AseCommand

        sConexion = New AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("SybaseCxCA"))

        scommand = New AseCommand("SELECT si_actual FROM bv_secuenciales_lorletix WHERE si_formulario = 'unico'", sConexion)
        ' The condition si_actual = @i_si_anterior lets the write succeed only while the counter
        ' still holds the value just read. If two callers read the same value, only the first
        ' update matches a row, so they cannot both receive that value.
        scommand_Secuencial = New AseCommand("UPDATE bv_secuenciales_lorletix SET si_actual = @i_si_actual WHERE si_formulario = 'unico' AND si_actual = @i_si_anterior", sConexion)

        Dim si_actual As Integer

        Try
            sConexion.Open()

            scommand.CommandType = CommandType.Text

            sda.SelectCommand = scommand
            sda.Fill(DS)

            If DS.Tables.Count >= 1 Then
                dtbVersion = DS.Tables(0)

                If dtbVersion.Rows.Count > 0 And dtbVersion.Columns.Count > 0 Then
                    ' The value is read through its text, so a NULL counter gives empty text,
                    ' fails to convert and ends in the Catch.
                    SecuencialBV = Convert.ToInt32(dtbVersion.Rows(0).Item(0).ToString)
                Else
                    Return 0
                End If
            Else
                Return 0
            End If

            ' Closing the connection between the read and the write means the two statements are
            ' not one transaction; the conditional UPDATE is what guards that gap.
            sConexion.Close()

            ' Example: a stored 41 makes si_actual 42, so the method returns 41 and leaves 42 for
            ' the next caller.
            si_actual = SecuencialBV + 1

            sConexion.Open()

            scommand_Secuencial.CommandType = CommandType.Text

            scommand_Secuencial.Parameters.Add("@i_si_actual", si_actual)
            scommand_Secuencial.Parameters.Add("@i_si_anterior", SecuencialBV)

            ' Zero affected rows means another caller moved the counter first; the call is not
            ' retried, so the caller must handle 0.
            If scommand_Secuencial.ExecuteNonQuery() = 0 Then Return 0

            sConexion.Close()

            ' The Integer is returned through a String return type, so callers receive its text,
            ' such as 41.
            Return SecuencialBV

        Catch ex As Exception
            Return 0

        Finally
            ' The Finally block runs on every exit, including the early Return 0 paths.
            sConexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates the row for a transaction with estado 13. Every later stage updates this row, so
    ''' this call must come first. Any database error reaches the caller, as in PagoRec_S.
    ''' </summary>
    Public Sub ConsultaPrevia_S(ByVal notran As Int32, ByVal xmlin As String, ByVal trxjt As Int32)

        Try
            Dim strSQL As String

            ' pi_estado 13 is fixed in the SQL text, and trxjt is stored in pi_xml_trn_jt next to
            ' the consultation XML.
            strSQL = "INSERT INTO bv_pagos_lorletix_nv (pi_notransaccion, pi_estado, pi_xml_in_consultap, pi_xml_trn_jt) VALUES (@i_pi_notransaccion, 13, @i_pi_xml_in_consultap, @i_pi_trxjt)"

            Using sConexion As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("SybaseCxCA"))
            Dim scommand As New AseCommand(strSQL, sConexion)

            sConexion.Open()

            scommand.CommandType = CommandType.Text
            scommand.Parameters.Add("@i_pi_notransaccion", notran)
            scommand.Parameters.Add("@i_pi_trxjt", trxjt)
            scommand.Parameters.Add("@i_pi_xml_in_consultap", xmlin)

            scommand.ExecuteNonQuery()

            sConexion.Close()
            End Using

        Catch Ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sets estado 12 by transaction number. An unknown notran or a failed write leaves no trace,
    ''' because errors are swallowed and the affected-row count is ignored.
    ''' </summary>
    Public Sub SolicitudRec_S(ByVal notran As Int32, ByVal xmlin As String)

        Try
            Dim strSQL As String

            strSQL = "UPDATE bv_pagos_lorletix_nv SET pi_xml_in_solicitar = @i_pi_xml_in_solicitar, pi_estado = 12 WHERE pi_notransaccion = @i_pi_notransaccion"

            Using sConexion As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("SybaseCxCA"))
            Dim scommand As New AseCommand(strSQL, sConexion)

            sConexion.Open()

            scommand.CommandType = CommandType.Text
            scommand.Parameters.Add("@i_pi_notransaccion", notran)
            scommand.Parameters.Add("@i_pi_xml_in_solicitar", xmlin)

            scommand.ExecuteNonQuery()

            sConexion.Close()
            End Using

        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stores the consultation XML pair and the reply sent back, and sets estado 10. Because it
    ''' writes pi_sessionid, the session-keyed methods can find this row only after this call.
    ''' Errors are swallowed.
    ''' </summary>
    Public Sub SolicitudRec_R(ByVal notran As Int32, ByVal xmlin As String, ByVal xmlout As String, ByVal xmlreturn As String, ByVal sessionid As String)
        Try
            Dim strSQL As String

            strSQL = "UPDATE bv_pagos_lorletix_nv SET pi_xml_in_consultar = @i_pi_xml_in_consultar, pi_xml_out_consultar = @i_pi_xml_out_consultar, pi_xml_out_consultap = @i_pi_xml_out_consultap, pi_estado = 10, pi_sessionid = @i_pi_sessionid "
            strSQL = strSQL + "WHERE pi_notransaccion = @i_pi_notransaccion"

            Using sConexion As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("SybaseCxCA"))
            Dim scommand As New AseCommand(strSQL, sConexion)

            sConexion.Open()

            scommand.CommandType = CommandType.Text
            scommand.Parameters.Add("@i_pi_sessionid", sessionid)
            scommand.Parameters.Add("@i_pi_notransaccion", notran)
            scommand.Parameters.Add("@i_pi_xml_in_consultar", xmlin)
            scommand.Parameters.Add("@i_pi_xml_out_consultar", xmlout)
            scommand.Parameters.Add("@i_pi_xml_out_consultap", xmlreturn)

            scommand.ExecuteNonQuery()

            sConexion.Close()
            End Using

        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Matches on pi_sessionid, so every row that carries that session id is updated; errors are
    ''' swallowed.
    ''' </summary>
    Public Sub PagoForm_S(ByVal session As String, ByVal xmlin As String)

        Try

            Dim strSQL As String

            strSQL = "UPDATE bv_pagos_lorletix_nv SET pi_xml_in_pago = @i_pi_xml_in_pago, pi_estado = 9 "
            strSQL = strSQL + "WHERE pi_sessionid = @i_pi_sessionid"

            Using sConexion As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("SybaseCxCA"))
            Dim scommand As New AseCommand(strSQL, sConexion)

            sConexion.Open()

            scommand.CommandType = CommandType.Text
            scommand.Parameters.Add("@i_pi_sessionid", session)
            scommand.Parameters.Add("@i_pi_xml_in_pago", xmlin)

            scommand.ExecuteNonQuery()

            sConexion.Close()
            End Using

        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets estado 8. Unlike PagoForm_S it rethrows, so a failed write reaches the caller.
    ''' </summary>
    Public Sub PagoRec_S(ByVal session As String, ByVal xmlin As String, ByVal xmlout As String, ByVal xmlReturn As String)
        Try
            Dim strSQL As String

            strSQL = "UPDATE bv_pagos_lorletix_nv SET pi_xml_in_pagor = @i_pi_xml_in_pagor, pi_xml_out_pagor = @i_pi_xml_out_pagor, pi_xml_out_pago = @i_pi_xml_out_pago, pi_estado = 8 "
            strSQL = strSQL + "WHERE pi_sessionid = @i_pi_sessionid"

            Using sConexion As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("SybaseCxCA"))
            Dim scommand As New AseCommand(strSQL, sConexion)

            sConexion.Open()

            scommand.CommandType = CommandType.Text
            scommand.Parameters.Add("@i_pi_sessionid", session)
            scommand.Parameters.Add("@i_pi_xml_in_pagor", xmlin)
            scommand.Parameters.Add("@i_pi_xml_out_pagor", xmlout)
            scommand.Parameters.Add("@i_pi_xml_out_pago", xmlReturn)

            scommand.ExecuteNonQuery()

            sConexion.Close()
            End Using

        Catch Ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sets estado 6 by transaction number and swallows errors. Because pi_estado is not checked, a
    ''' later ReversaForm_S call would set the row back to 7.
    ''' </summary>
    Public Sub ReversaRec_S(ByVal notran As Int32, ByVal xmlin As String, ByVal xmlout As String, ByVal xmlReturn As String)
        Try
            Dim strSQL As String

            strSQL = "UPDATE bv_pagos_lorletix_nv SET pi_xml_in_reversar = @i_pi_xml_in_reversar, pi_xml_out_reversar = @i_pi_xml_out_reversar, pi_xml_out_reversa = @i_pi_xml_out_reversa, pi_estado = 6 "
            strSQL = strSQL + "WHERE pi_notransaccion = @i_pi_notransaccion"

            Using sConexion As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("SybaseCxCA"))
            Dim scommand As New AseCommand(strSQL, sConexion)

            sConexion.Open()

            scommand.CommandType = CommandType.Text
            scommand.Parameters.Add("@i_pi_notransaccion", notran)
            scommand.Parameters.Add("@i_pi_xml_in_reversar", xmlin)
            scommand.Parameters.Add("@i_pi_xml_out_reversar", xmlout)
            scommand.Parameters.Add("@i_pi_xml_out_reversa", xmlReturn)

            scommand.ExecuteNonQuery()

            sConexion.Close()
            End Using

        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes pi_xml_in_reversa, a different column from the pi_xml_out_reversa that ReversaRec_S
    ''' writes, and sets estado 7. Errors are swallowed.
    ''' </summary>
    Public Sub ReversaForm_S(ByVal notran As Int32, ByVal xmlin As String)

        Try

            Dim strSQL As String

            strSQL = "UPDATE bv_pagos_lorletix_nv SET pi_xml_in_reversa = @i_pi_xml_in_reversa, pi_estado = 7 "
            strSQL = strSQL + "WHERE pi_notransaccion = @i_pi_notransaccion"

            Using sConexion As New AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("SybaseCxCA"))
            Dim scommand As New AseCommand(strSQL, sConexion)

            sConexion.Open()

            scommand.CommandType = CommandType.Text
            scommand.Parameters.Add("@i_pi_notransaccion", notran)
            scommand.Parameters.Add("@i_pi_xml_in_reversa", xmlin)

            scommand.ExecuteNonQuery()

            sConexion.Close()
            End Using

        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The argument is matched against pi_sessionid. The method returns the first matching
    ''' pi_notransaccion as text, or 0 when no row matches, when the value is NULL or not numeric,
    ''' or when the query throws.
    ''' </summary>
    Public Function SecuencialPago(ByVal Secuencial As String) As String
        Dim sda As New AseDataAdapter
        Dim dtbSecuencial As New DataTable
        Dim DS As New DataSet
        Dim sConexion As AseConnection
        Dim scommand As AseCommand

        Dim strSQL As String
        strSQL = "Select pi_notransaccion from bv_pagos_lorletix_nv "
        strSQL = strSQL + "WHERE pi_sessionid = @i_pi_sessionid"

        sConexion = New AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("SybaseCxCA"))
        scommand = New AseCommand(strSQL, sConexion)

        Dim retorno As Int32

        Try
            sConexion.Open()

            scommand.CommandType = CommandType.Text
            scommand.Parameters.Add("@i_pi_sessionid", Secuencial)

            sda.SelectCommand = scommand
            sda.Fill(DS)

            If DS.Tables.Count >= 1 Then
                dtbSecuencial = DS.Tables(0) 'Tabla de Secuenciales

                If dtbSecuencial.Rows.Count > 0 And dtbSecuencial.Columns.Count > 0 Then
                    ' There is no ORDER BY, so if several rows share the session id, the one
                    ' returned depends on the server's row order.
                    retorno = Convert.ToInt32(dtbSecuencial.Rows(0).Item(0).ToString)
                Else
                    Return 0
                End If
            Else
                Return 0
            End If

            Return retorno

        Catch Ex As Exception
            Return 0

        Finally
            sConexion.Close()
        End Try
    End Function

End Class
