' Computes the financing attribute for a card's installment purchase and checks minimum amounts
' per term, against a SQL Server database whose connection string comes from the SqlVISA setting.
' CalcularExtra chooses between two modes of the stored procedure sp_extra_prom_multitasa:
' ExtraMultitasa sends amount, term and currency in mode "M", and ExtraProm sends a promotion code
' in mode "P". Both return either "rate|interest type" or "Error|message", and CalcularExtra
' branches on that text to fill a DatosRespuesta. ValidaMontoxPlazo is independent of that path
' and reads a table of minimum amounts instead.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

Public Class ExtraPromTarjeta

    Private varTarjeta As String
    Private varStrConexion As String

    ''' <summary>
    ''' Result of the public methods; Codigo 0 means success and negative values mean failure. Only
    ''' Codigo, Atributo and Mensajes are set by this class, so the other fields keep their
    ''' defaults.
    ''' </summary>
    Public Structure DatosRespuesta
        Public Codigo As Integer
        Public Atributo As String
        Public Monto As Double
        Public Mensajes As String
        Public Pago_Minimo As Double
        Public Saldo_Anterior As Double
        Public tipo_documento As String
        Public no_documento As String
        Public Correlativo As Long
    End Structure

    ''' <summary>
    ''' The card number is sent to the procedure in both modes; ValidaMontoxPlazo does not use it.
    ''' </summary>
    Public Sub New(ByVal Tarjeta As String)
        varStrConexion = System.Configuration.ConfigurationSettings.AppSettings.Get("SqlVISA")
        varTarjeta = Tarjeta
    End Sub

    Private Function ExtraMultitasa(ByVal Monto As Double, ByVal Plazo As Integer, ByVal Moneda As Integer) As String

        Dim objConexion As New SqlConnection(varStrConexion)

        Try

            Dim objEjecuta As New SqlCommand("sp_extra_prom_multitasa", objConexion)

            objConexion.Open()
            objEjecuta.CommandType = CommandType.StoredProcedure
            objEjecuta.CommandTimeout = 60

            'Defino y creo los parametros
            objEjecuta.Parameters.Add("@i_tarjeta", SqlDbType.VarChar, 20).Direction = ParameterDirection.Input
            objEjecuta.Parameters.Add("@i_monto", SqlDbType.Float).Direction = ParameterDirection.Input
            objEjecuta.Parameters.Add("@i_plazo", SqlDbType.Int).Direction = ParameterDirection.Input
            objEjecuta.Parameters.Add("@i_modo", SqlDbType.Char, 1).Direction = ParameterDirection.Input
            objEjecuta.Parameters.Add("@i_moneda", SqlDbType.Int).Direction = ParameterDirection.Input

            'Defino parametros de retorno

            objEjecuta.Parameters.Add("@o_tasa", SqlDbType.Float).Direction = ParameterDirection.Output
            objEjecuta.Parameters.Add("@o_tipo_interes", SqlDbType.TinyInt).Direction = ParameterDirection.Output
            objEjecuta.Parameters.Add("@o_resultado", SqlDbType.Int).Direction = ParameterDirection.Output
            objEjecuta.Parameters.Add("@o_mensaje", SqlDbType.VarChar, 100).Direction = ParameterDirection.Output

            'Asigno Valores para los parametros de entrada
            objEjecuta.Parameters("@i_tarjeta").Value = varTarjeta
            objEjecuta.Parameters("@i_moneda").Value = Moneda
            objEjecuta.Parameters("@i_monto").Value = Monto
            objEjecuta.Parameters("@i_plazo").Value = Plazo
            objEjecuta.Parameters("@i_modo").Value = "M"
            objEjecuta.ExecuteNonQuery()


            ' Each branch closes the connection before returning, and the Finally block closes and
            ' disposes it again, which SqlConnection allows.
            If objEjecuta.Parameters("@o_resultado").Value = 0 Then
                objConexion.Close()
                Return objEjecuta.Parameters("@o_tasa").Value & "|" & objEjecuta.Parameters("@o_tipo_interes").Value
            ElseIf objEjecuta.Parameters("@o_resultado").Value = -1300 Then
                objConexion.Close()
                Return "Error|" & "No se encontro tasa, favor verifique plazo y numero de tarjeta"
            ElseIf objEjecuta.Parameters("@o_resultado").Value = -1200 Then
                objConexion.Close()
                Return "Error|" & "No existe parametrización activa para este BIN"
            Else
                objConexion.Close()
                Return "Error|" & objEjecuta.Parameters("@o_mensaje").Value
            End If

        Catch ex As Exception
            Return "Error|" & ex.Message
        Finally
            objConexion.Close()
            objConexion.Dispose()
            objConexion = Nothing
        End Try

    End Function

    Private Function ExtraProm(ByVal Codigo As String, ByVal moneda As Integer) As String

        Dim objConexion As New SqlConnection(varStrConexion)

        Try

            Dim objEjecuta As New SqlCommand("sp_extra_prom_multitasa", objConexion)

            objConexion.Open()
            objEjecuta.CommandType = CommandType.StoredProcedure
            objEjecuta.CommandTimeout = 60

            'Defino y creo los parametros
            objEjecuta.Parameters.Add("@i_tarjeta", SqlDbType.VarChar, 20).Direction = ParameterDirection.Input
            objEjecuta.Parameters.Add("@i_modo", SqlDbType.Char, 1).Direction = ParameterDirection.Input
            objEjecuta.Parameters.Add("@i_moneda", SqlDbType.Int).Direction = ParameterDirection.Input
            objEjecuta.Parameters.Add("@i_codigo_promocion", SqlDbType.VarChar, 20).Direction = ParameterDirection.Input

            'Defino parametros de retorno
            objEjecuta.Parameters.Add("@o_tasa", SqlDbType.Float).Direction = ParameterDirection.Output
            objEjecuta.Parameters.Add("@o_tipo_interes", SqlDbType.TinyInt).Direction = ParameterDirection.Output
            objEjecuta.Parameters.Add("@o_resultado", SqlDbType.Int).Direction = ParameterDirection.Output

            'Asigno Valores para los parametros de entrada
            objEjecuta.Parameters("@i_tarjeta").Value = varTarjeta
            objEjecuta.Parameters("@i_moneda").Value = moneda
            objEjecuta.Parameters("@i_modo").Value = "P"
            objEjecuta.Parameters("@i_codigo_promocion").Value = Trim(Codigo)

            objEjecuta.ExecuteNonQuery()

            If objEjecuta.Parameters("@o_resultado").Value = 0 Then
                objConexion.Close()
                Return objEjecuta.Parameters("@o_tasa").Value & "|" & objEjecuta.Parameters("@o_tipo_interes").Value
            ElseIf objEjecuta.Parameters("@o_resultado").Value = -1000 Then
                objConexion.Close()
                Return "Error|" & "No existe el código de promoción ingresado"
            ElseIf objEjecuta.Parameters("@o_resultado").Value = -1100 Then
                objConexion.Close()
                Return "Error|" & "La fecha esta fuera del rango permitido"
            ElseIf objEjecuta.Parameters("@o_resultado").Value = -1200 Then
                objConexion.Close()
                Return "Error|" & "La tarjeta no aplica para la promoción"
            End If

            objEjecuta.Dispose()
            objConexion.Close()
            Return "Error|" & "Error de consulta"

        Catch ex As Exception
            Return "Error|" & ex.Message
        Finally
            objConexion.Close()
            objConexion.Dispose()
            objConexion = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Checks the amount against each active ('V') row for the term. Currency 94 compares with
    ''' MONTO_MINIMO_GTQ and 194 with MONTO_MINIMO_USD; e.g. Moneda 94, a minimum of 500 and Monto
    ''' 300 give Codigo -1 and a message quoting 500.00. If no row exists for the term, the result
    ''' is Codigo 0 for any currency.
    ''' </summary>
    Public Function ValidaMontoxPlazo(ByVal Monto As Double, ByVal Plazo As Integer, ByVal Moneda As Integer) As DatosRespuesta
        Dim objConexion As New SqlConnection(varStrConexion)

        Try

            Dim strSQL As String
            Dim OBjEjecuta As SqlCommand
            Dim dtrLector As SqlDataReader

            strSQL = "Select * " & vbCrLf
            strSQL += "From db_tarjetas..TAR_EXTRA_PLAZO_MINIMO" & vbCrLf
            strSQL += "Where PLAZO = " & Plazo & vbCrLf
            strSQL += "  and ESTADO = 'V'"

            OBjEjecuta = New SqlCommand(strSQL, objConexion)

            OBjEjecuta.CommandTimeout = 60

            objConexion.Open()

            dtrLector = OBjEjecuta.ExecuteReader()

            If dtrLector.HasRows Then
                ' An amount that meets every minimum sets nothing, so Codigo stays at its default
                ' 0 and Mensajes stays Nothing; with several rows, the last failing row's message
                ' wins.
                While dtrLector.Read()
                    If Moneda = 94 Then
                        If Monto < dtrLector.Item("MONTO_MINIMO_GTQ") Then
                            With ValidaMontoxPlazo
                                .Codigo = -1
                                .Mensajes = "Error, el monto a enviar es menor al monto minimo establecido (Q. " & FormatNumber(dtrLector.Item("MONTO_MINIMO_GTQ"), 2) & ") para el plazo a " & Plazo & " meses"
                            End With
                        End If
                    ElseIf Moneda = 194 Then
                        If Monto < dtrLector.Item("MONTO_MINIMO_USD") Then
                            With ValidaMontoxPlazo
                                .Codigo = -2
                                .Mensajes = "Error, el monto a enviar es menor al monto minimo establecido (US$. " & FormatNumber(dtrLector.Item("MONTO_MINIMO_USD"), 2) & ") para el plazo a " & Plazo & " meses"
                            End With
                        End If
                    Else
                        ' An unknown currency stops at the first row with -3.
                        With ValidaMontoxPlazo
                            .Codigo = -3
                            .Mensajes = "Error, moneda no valida"
                        End With
                        Exit While
                    End If
                End While
            Else
                With ValidaMontoxPlazo
                    .Codigo = 0
                End With
            End If

            objConexion.Close()

        Catch ex As Exception
            ' An exception also yields -1, the same code as a quetzal shortfall, with the
            ' exception text as the message.
            With ValidaMontoxPlazo
                .Codigo = -1
                .Mensajes = ex.Message
            End With
        Finally
            objConexion.Close()
            objConexion.Dispose()
            objConexion = Nothing
        End Try
    End Function

    ''' <summary>
    ''' CodigoProm Nothing selects mode "M"; any other value, even an empty string, selects
    ''' promotion mode, where Monto and Plazo are ignored.
    ''' </summary>
    Public Function CalcularExtra(ByVal Monto As Double, ByVal Plazo As Integer, ByVal CodigoProm As String, ByVal Moneda As Integer) As DatosRespuesta
        'Esta funcion realiza la consulta dependiendo del rangobin
        Dim StrResultado As String
        Dim StrAtributoRetorno As String

        Try

            'Llamo a la funcion que corresponda
            If CodigoProm Is Nothing Then
                StrResultado = ExtraMultitasa(Monto, Plazo, Moneda)
            Else
                StrResultado = ExtraProm(CodigoProm, Moneda)
            End If

            'Por alguna especial razon la tasa que retorna cualquier consulta esta 100 veces mayor de la tasa que se debe retornar
            'ya que el servicio requiere 1 punto y medio lo tengo que retornar 150, por lo que debo multiplicarlo por 100

            If InStr(StrResultado, "Error") <= 0 Then 'Aqui estamos calculando los datos en caso de que la respuesta sea satisfactoria
                With CalcularExtra
                    .Codigo = 0

                    Dim sTasaTmp As Double
                    ' Per the note above, the rate is scaled by 100: "1.5|1" gives 150.
                    sTasaTmp = CDbl(Split(StrResultado, "|")(0)) * 100

                    ' The attribute starts with the interest type followed by the digit 2.
                    StrAtributoRetorno = Split(StrResultado, "|")(1) & "2"

                    ' The scaled rate is zero-padded to four digits: 150 gives "12" & "0150" =
                    ' "120150", 5 gives "020005". CInt rounds halves to even, so a rate of 0.125
                    ' becomes 12. Rates of 1000 or more match no case and add no digits, leaving
                    ' only the prefix.
                    Select Case CInt(sTasaTmp)
                        Case Is < 10 : StrAtributoRetorno = StrAtributoRetorno & "000" & CInt(sTasaTmp)
                        Case Is < 100 : StrAtributoRetorno = StrAtributoRetorno & "00" & CInt(sTasaTmp)
                        Case Is < 1000 : StrAtributoRetorno = StrAtributoRetorno & "0" & CInt(sTasaTmp)
                    End Select

                    ' Mid keeps six characters, so a two-digit interest type such as 10 gives
                    ' "102" & "0150" cut to "102015".
                    .Atributo = Mid(StrAtributoRetorno, 1, 6)
                End With
            Else
                With CalcularExtra
                    .Codigo = -11
                    ' Only the text between the first and second "|" is kept as the message.
                    .Mensajes = Split(StrResultado, "|")(1)
                End With
            End If

        Catch ex As Exception
            With CalcularExtra
                .Codigo = -11
                .Mensajes = ex.Message
            End With
        End Try

    End Function

End Class
