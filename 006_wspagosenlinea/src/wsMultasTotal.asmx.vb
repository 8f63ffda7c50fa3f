' Builds a plain-text report of fines for one vehicle plate by querying three sources in turn.
' These are the muniRemisiones table on the Emetra SQL Server, the Talvatix web service reached
' through an authenticated proxy, and the bv_multas_senecasa table on a second SQL Server. Each
' source adds a header line and its result to one growing string. Each sits in its own Try, so a
' failing source appends an error line, is logged with writeToBULog, and the next source is still
' queried.
Imports System.Web.Services
Imports wspagosenlinea.ClienteServicios
Imports System.Data.SqlClient
Imports System.Net
Imports System.Configuration

Public Class wsMultasTotal

    ''' <summary>
    ''' Read from application settings per instance. The Senecasa query reuses the Emetra command,
    ''' connection and reader variables with this second string.
    ''' </summary>
    Private StrConnEmetra As String = System.Configuration.ConfigurationSettings.AppSettings.Get("sqlServerEmetra")
    Private StrConnSenecasa As String = ConfigurationSettings.AppSettings("sqlServerSenecasa")

    Private Const strconsMensajeNoExistenRemisionesParaElVehiculo As String = "Este vehiculo no posee remisiones de Talvatix"
    Private Const strconsMensajeNoExistenRemisionesParaElVehiculoSenecasa As String = "Este vehiculo no posee remisiones de Senecasa"

    ''' <summary>
    ''' Returns the combined text for the given plate type and number, with a failing source
    ''' reported inline instead of thrown.
    ''' </summary>
    Public Function ObtieneMultasXPlaca(ByVal TipoPlaca As String, ByVal NoPlaca As String) As String
        Dim cmdSqlEmetra As SqlCommand

        Dim strCmdSqlEmetra As String
        Dim cnnSqlEmetra As SqlConnection
        Dim drSqlEmetra As SqlDataReader
        Dim strConsultaMultasTotal As String
        Dim usrWsTalvatix As String
        Dim passWsTalvatix As String
        Dim strSQLSenecasa As String

        strCmdSqlEmetra = "select montoTotal,estado" & _
                        " from muniRemisiones where tipoPlaca = @TipoPlaca" & _
                        " and noPlaca = @NoPlaca"

        strSQLSenecasa = "select montoInfracciones from bv_multas_senecasa where" & _
                            " rtrim(tipoPlaca) = @TipoPlaca" & _
                            " and rtrim(noPlaca) = @NoPlaca"

        strConsultaMultasTotal = ""
        usrWsTalvatix = ConfigurationSettings.AppSettings("usrWsTalvatix")
        passWsTalvatix = ConfigurationSettings.AppSettings("passWsTalvatix")

        'Consultando Emetra
        Try
            strConsultaMultasTotal = strConsultaMultasTotal & "*******Multas Emetra" & vbCrLf
            cnnSqlEmetra = New SqlConnection(StrConnEmetra)
            cnnSqlEmetra.Open()
            cmdSqlEmetra = New SqlCommand(strCmdSqlEmetra, cnnSqlEmetra)
            cmdSqlEmetra.Parameters.Clear()
            cmdSqlEmetra.Parameters.Add("@TipoPlaca", TipoPlaca)
            cmdSqlEmetra.Parameters.Add("@NoPlaca", NoPlaca)
            drSqlEmetra = cmdSqlEmetra.ExecuteReader
            ' Only the first matching row is read. An estado of "X" replaces the amount with an
            ' instruction to appear in person. Otherwise montoTotal is shown with two decimals,
            ' e.g. 1500 as "Q 1,500.00" under comma grouping.
            If drSqlEmetra.HasRows Then
                drSqlEmetra.Read()

                If drSqlEmetra.GetValue(1) = "X" Then
                    strConsultaMultasTotal = strConsultaMultasTotal & "El propietario del vehículo se debe presentar personalmente en EMETRA"
                Else
                    strConsultaMultasTotal = strConsultaMultasTotal & String.Format("El monto total de multas es el siguiente Q {0:n2}{1}", drSqlEmetra.GetValue(0), vbCrLf)
                End If

            Else
                strConsultaMultasTotal = strConsultaMultasTotal & "El vehículo ingresado no tiene multas en la municipalidad de Guatemala" & vbCrLf
            End If

            drSqlEmetra.Close()
            cnnSqlEmetra.Close()
            cmdSqlEmetra.Dispose()
            cnnSqlEmetra.Dispose()
            'Fin Emetra
        Catch ex As Exception
            'Catcheando Excepciones
            strConsultaMultasTotal = strConsultaMultasTotal & "Error en consulta de multas Emetra"
            writeToBULog("CONS_EMETRA|" & ex.Message & vbCrLf & ex.StackTrace)
        End Try

        'Consultando Talvatix
        Try
            Dim wsTalvatix As New wrTalvatix.WSTalvatix
            Dim consultaMultas, consultaMultasFormat As String
            Dim miscretienal As NetworkCredential
            Dim proxyTalvatix As WebProxy
            Dim total As Double
            Dim contador As Integer
            Dim outRem() As String
            Dim detRem() As String

            consultaMultasFormat = ""

            strConsultaMultasTotal = strConsultaMultasTotal & "**************Multas Talvatix" & vbCrLf
            ' The proxy uses its own user, password and domain, while the Talvatix user and
            ' password read earlier travel inside the call itself.
            miscretienal = New NetworkCredential(ConfigurationSettings.AppSettings("UserProxyTalvatix"), ConfigurationSettings.AppSettings("PassProxyTalvatix"), ConfigurationSettings.AppSettings("DomainProxyTalvatix"))
            proxyTalvatix = New WebProxy(ConfigurationSettings.AppSettings("ProxyTalvatix"))
            proxyTalvatix.Credentials = miscretienal
            wsTalvatix.Proxy = proxyTalvatix

            consultaMultas = wsTalvatix.consultaRemision(TipoPlaca, NoPlaca, usrWsTalvatix, passWsTalvatix)

            ' In Visual Basic, comparing a string with Nothing is also true for an empty string,
            ' so an empty reply counts as no records. Exit Try skips the formatting and moves on
            ' to Senecasa.
            If consultaMultas = Nothing Then
                strConsultaMultasTotal = strConsultaMultasTotal & strconsMensajeNoExistenRemisionesParaElVehiculo
                Exit Try
            End If

            consultaMultasFormat = ""
            ' Records are split on "@" and fields on "|". The loop visits indexes 0 to Length-2,
            ' so the piece after the last "@" is not formatted. Example: "a|b|R|7|Ana|F|90@" gives
            ' two pieces and one line, "Remision: R-7, fecha: F, nombre consignado: Ana, monto:
            ' Q90".
            outRem = Split(consultaMultas, "@")

            total = 0.0
            contador = 0

            ReDim detRem(2)

            For contador = 1 To outRem.Length() - 1
                detRem = Split(outRem.GetValue(contador - 1), "|")
                consultaMultasFormat = consultaMultasFormat & _
                                        "Remision: " & detRem.GetValue(2) & "-" & detRem.GetValue(3) & _
                                        ", fecha: " & detRem.GetValue(5) & _
                                        ", nombre consignado: " & Convert.ToString(detRem.GetValue(4)).Trim & _
                                        ", monto: Q" & String.Format("{0:n2}", detRem.GetValue(6)) & vbCrLf
            Next

            strConsultaMultasTotal = strConsultaMultasTotal & consultaMultasFormat
        Catch ex As Exception
            ' Error texts end without a line break, so the next header follows on the same line.
            strConsultaMultasTotal = strConsultaMultasTotal & "Error en consulta de multas Talvatix"
            writeToBULog("CONS_TALVATIX|" & ex.Message & vbCrLf & ex.StackTrace)
        End Try
        'Fin Talvatix

        'Consultando Senecasa
        Try
            strConsultaMultasTotal = strConsultaMultasTotal & "*******Multas Senecasa" & vbCrLf
            cnnSqlEmetra = New SqlConnection(StrConnSenecasa)
            cnnSqlEmetra.Open()
            cmdSqlEmetra = New SqlCommand(strSQLSenecasa, cnnSqlEmetra)
            cmdSqlEmetra.Parameters.Clear()
            cmdSqlEmetra.Parameters.Add("@TipoPlaca", TipoPlaca)
            cmdSqlEmetra.Parameters.Add("@NoPlaca", NoPlaca)
            drSqlEmetra = cmdSqlEmetra.ExecuteReader
            If drSqlEmetra.HasRows Then
                drSqlEmetra.Read()

                ' The amount is stored in whole cents, as wsSenecasa reads it.
                Dim montoSenecasa As String = CStr(drSqlEmetra.GetValue(0))
                ' The last two characters become the decimals, so "12345" gives "123.45" before
                ' FormatNumber. A one-character value makes the Mid length negative, and the error
                ' lands in the Catch.
                strConsultaMultasTotal = strConsultaMultasTotal & String.Format("El monto total de multas es el siguiente Q {0}{1}", FormatNumber(Mid(montoSenecasa, 1, montoSenecasa.Length - 2) + "." + Right(montoSenecasa, 2)), vbCrLf)
            Else
                strConsultaMultasTotal = strConsultaMultasTotal & "El vehículo ingresado no tiene multas en Senecasa" & vbCrLf
            End If

            drSqlEmetra.Close()
            cnnSqlEmetra.Close()
            cmdSqlEmetra.Dispose()
            cnnSqlEmetra.Dispose()
        Catch ex As Exception
            'Catcheando Excepciones
            strConsultaMultasTotal = strConsultaMultasTotal & "Error en consulta de multas Senecasa"
            writeToBULog("CONS_SENECASA|" & ex.Message & vbCrLf & ex.StackTrace)
        End Try

        ObtieneMultasXPlaca = strConsultaMultasTotal
    End Function
End Class
