' Exchanges fixed-width text messages with EEGSA through the COM queue objects of the EEGSA
' library. PutMessage first takes a new sequence number from the database through
' ObtenerSecuencial. It then builds a 290 request (by correlativo) or a 296 request (by invoice
' number) and queues it under that number. GetMessage reads a reply by id and maps its status
' codes to small numeric strings. For a good 291 or 297 reply it has the COM object register the
' parsed fields, then returns the raw text. When the EnviaCorreoEEGSA setting is on, communication
' failures also send a notice mail through SendMail.
Imports System
Imports EEGSA


Public Class EEGSAI

    ''' <summary>
    ''' Concatenates source the given number of times, and zero times gives an empty string. A
    ''' negative count occurs when a field is longer than its padded width. It makes the
    ''' StringBuilder capacity negative, which throws ArgumentOutOfRangeException, and PutMessage's
    ''' Catch turns that into its returned message.
    ''' </summary>
    Private Function Replicate(ByVal source As String, ByVal times As Integer) As String
        Dim sb As Text.StringBuilder = New Text.StringBuilder(source.Length * times)
        For i As Integer = 1 To times
            sb.Append(source)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Strips leading zeros one character at a time. So 0001234 becomes 1234, and 00000000000.50
    ''' becomes .50, which CDbl still reads as 0.5. A string made only of zeros ends up empty.
    ''' </summary>
    Shared Function quita_ceros(ByVal hilera As String) As String
        While Mid(hilera, 1, 1) = "0"
            hilera = Mid(hilera, 2, Len(hilera))
        End While
        quita_ceros = hilera
    End Function
    ''' <summary>
    ''' Returns -1 when the queue reports an error or the 291 registration fails, and 0 for status
    ''' 0013. On 297 replies it returns -2 for 0015 and -3 for 0075. A good reply comes back trimmed
    ''' to its reported length, and anything that throws returns the exception text. A reply with
    ''' any other prefix reaches End Function unassigned, so the caller gets Nothing.
    ''' </summary>
    Public Function GetMessage(ByVal id As String) As String

        Try
            'Crea objeto mq
            Dim mq As New EEGSA.MQEEGSAClass
            ' Filled by the COM call with the real length of the message and used at the end to
            ' cut res down with Mid.
            Dim largoReal As Int64

            Dim res As String
            'lee el mensaje del queue y lo pasa a un string
            res = mq.GetMessage(id, largoReal)

            ' The COM object signals failure in-band with an ERROR prefix instead of throwing, so
            ' the text itself is checked and included in the optional mail.
            If Mid(res, 1, 5) = "ERROR" Then
                mq = Nothing
                If CBool(System.Configuration.ConfigurationSettings.AppSettings.Get("EnviaCorreoEEGSA")) = True Then
                    SendMail("CONEXION EEGSA", "Problema de comunicacion con EEGSA, por favor verifique." & vbCrLf & res)
                End If
                GetMessage = "-1"
                Exit Function
            End If

            ' Holds the registration result. Each amount is rebuilt from its digit runs: integer
            ' part 00000001234 and decimals 56 give 00000001234.56. That is stripped to 1234.56,
            ' formatted to two decimals and converted back to Double.
            Dim resp As Integer

            ' Positions count from 1 as Mid does. A 291 reply has the type in 1-3, correlativo in
            ' 4-13, contador in 14-23 and the invoice number in 24-35. The date is year, month and
            ' day in 36-43, then the name in 44-78 and the address in 79-118. Three amounts of 11
            ' integer and 2 decimal digits start at 119, 132 and 145, and the status code is in
            ' 158-161.
            If Mid(res, 1, 3) = "291" Then
                ' Status 0013 returns 0 before any field is parsed or registered.
                If Mid(res, 158, 4) = "0013" Then
                    mq = Nothing
                    GetMessage = "0"
                    Exit Function
                End If

                ' This is the COM object's method, not the private RegistroConsultaEEGSA of this
                ' class. The date is built from its year, month and day fields, whatever the
                ' current culture's date order.
                resp = mq.RegistroConsultaEEGSA(CInt(id), CDbl(quita_ceros(Mid(res, 4, 10))),
                            Mid(res, 14, 10), CDbl(quita_ceros(Mid(res, 24, 12))),
                            New DateTime(CInt(Mid(res, 36, 4)), CInt(Mid(res, 40, 2)), CInt(Mid(res, 42, 2))),
                            Mid(res, 44, 35), Mid(res, 79, 40),
                            CDbl(FormatNumber(quita_ceros(Mid(res, 119, 11) & "." & Mid(res, 130, 2)), 2)),
                            CDbl(FormatNumber(quita_ceros(Mid(res, 132, 11) & "." & Mid(res, 143, 2)), 2)),
                            CDbl(FormatNumber(quita_ceros(Mid(res, 145, 11) & "." & Mid(res, 156, 2)), 2)))
                mq = Nothing

                ' A nonzero registration result makes the whole reply count as a failure, even
                ' though the message has already been read from the queue.
                If resp <> 0 Then
                    GetMessage = "-1"
                    Exit Function
                End If

                GetMessage = Mid(res, 1, largoReal)
                Exit Function
            End If

            ' A 297 reply has correlativo in 4-13, contador in 14-23, the invoice number in 29-40
            ' and the name in 41-75. It carries one amount in 76-88 and the status code in 89-92.
            ' Positions 24-28 are not read.
            If Mid(res, 1, 3) = "297" Then

                If Mid(res, 89, 4) = "0013" Then
                    mq = Nothing
                    GetMessage = "0"
                    Exit Function
                End If

                If Mid(res, 89, 4) = "0015" Then
                    mq = Nothing
                    GetMessage = "-2"
                    Exit Function
                End If

                If Mid(res, 89, 4) = "0075" Then
                    mq = Nothing
                    GetMessage = "-3"
                    Exit Function
                End If

                ' Fields the 297 reply lacks are sent as fixed values: the date 01/01/1900, an
                ' empty address and zero for the first two amounts. Unlike the 291 branch, resp is
                ' not consulted afterwards.
                resp = mq.RegistroConsultaEEGSA(CInt(id), CDbl(quita_ceros(Mid(res, 4, 10))),
                                            Mid(res, 14, 10), CDbl(quita_ceros(Mid(res, 29, 12))),
                                            "01/01/1900", Mid(res, 41, 35), "", 0, 0,
                                            CDbl(FormatNumber(quita_ceros(Mid(res, 76, 11) & "." & Mid(res, 87, 2)), 2)))
                mq = Nothing

                GetMessage = Mid(res, 1, largoReal)
                Exit Function
            End If

        Catch ex As Exception
            ' The exception text becomes the return value, so callers must tell it apart from the
            ' numeric codes and the reply text.
            GetMessage = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns the sequence number when the queue call answers 1; otherwise it returns the queue's
    ''' answer or an exception message.
    ''' </summary>
    Public Function PutMessage(ByVal correlativo As String, ByVal contador As String, ByVal no_factura As String, ByVal tipo As Integer) As String

        Try

            'Crea objeto mq

            Dim mq As New EEGSA.MQEEGSA
            Dim str As String
            Dim res As String
            Dim sec As Integer
            ' Taken before the message is built, so each request consumes a number even if it
            ' later fails. If the procedure throws, the Catch below returns its message and
            ' nothing is queued.
            sec = ObtenerSecuencial()
            If tipo = 1 Then
                ' With correlativo 12345 the request is 290, then 0000012345, then ten zeros. The
                ' correlativo fills the first ten-digit slot, and the second slot stays zero.
                If correlativo <> "" Then
                    str = "290" _
                        & Replicate("0", 10 - Len(Trim(correlativo))) & Trim(correlativo) _
                        & Replicate("0", 10)
                Else
                    ' An empty correlativo pads both slots with zeros, giving 290 followed by
                    ' twenty zeros.
                    str = "290" _
                         & Replicate("0", 10) _
                         & Replicate("0", 10 - Len(Trim(correlativo))) & Trim(correlativo)
                End If
            ElseIf tipo = 7 Then
                ' Invoice 987 gives 296 followed by 000000000987.
                str = "296" _
                     & Replicate("0", 12 - Len(Trim(no_factura))) & Trim(no_factura)
            End If

            res = mq.PutMessage(sec, str)
            mq = Nothing

            ' Only a reply of 1, after trimming, counts as queued, and the Integer sequence is
            ' then returned as text.
            If Trim(res) = "1" Then
                PutMessage = sec
            Else
                If CBool(System.Configuration.ConfigurationSettings.AppSettings.Get("EnviaCorreoEEGSA")) = True Then
                    SendMail("CONEXION EEGSA", "Problema de comunicacion con EEGSA, por favor verifique." & vbCrLf & res)
                End If

                PutMessage = res
            End If
        Catch ex As Exception
            PutMessage = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sends a plain-text notice through System.Web.Mail from the CorreoFrom setting to the
    ''' CorreoTo setting, via the MailServer setting on port 25. sendusing 2 makes CDO send over the
    ''' network port. Any failure is swallowed, so a mail problem never changes the caller's result.
    ''' </summary>
    Private Sub SendMail(ByVal servicio As String, ByVal mensaje As String)
        Try
            Dim m As New Web.Mail.MailMessage
            With m.Fields
                .Add("http://schemas.microsoft.com/cdo/configuration/smtpserver", System.Configuration.ConfigurationSettings.AppSettings.Get("MailServer"))
                .Add("http://schemas.microsoft.com/cdo/configuration/smtpserverport", 25)
                .Add("http://schemas.microsoft.com/cdo/configuration/sendusing", 2)
            End With

            m.Subject = servicio
            m.To = System.Configuration.ConfigurationSettings.AppSettings.Get("CorreoTo")
            m.From = System.Configuration.ConfigurationSettings.AppSettings.Get("CorreoFrom")
            m.Body = mensaje
            m.BodyFormat = Web.Mail.MailFormat.Text

            Web.Mail.SmtpMail.Send(m)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Calls the procedure named by the sp_consulta_eegsa setting with the parsed reply fields and
    ''' returns its RETURN_VALUE, or -1 if anything throws. Amounts are converted to Decimal for the
    ''' Money parameters. The date goes in as text in the current culture's format.
    ''' </summary>
    Private Function RegistroConsultaEEGSA(ByVal secuencial As Long, ByVal correlativo As Double, ByVal contador As String, ByVal no_factura As Double, ByVal fecha_factura As DateTime, ByVal nombre As String, ByVal direccion As String, ByVal saldo_anterior As Double, ByVal cargos_mes As Double, ByVal saldo As Double) As Integer
        Dim myCON As New Sybase.Data.AseClient.AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("Conexion"))
        Dim myCMD As New Sybase.Data.AseClient.AseCommand("", myCON)
        Dim parameter As New Sybase.Data.AseClient.AseParameter
        Try
            myCON.Open()
            myCMD.CommandType = System.Data.CommandType.StoredProcedure
            myCMD.CommandText = System.Configuration.ConfigurationSettings.AppSettings.Get("sp_consulta_eegsa")

            parameter.ParameterName = "RETURN_VALUE"
            parameter.AseDbType = Sybase.Data.AseClient.AseDbType.Integer
            parameter.Direction = System.Data.ParameterDirection.ReturnValue
            myCMD.Parameters.Add(parameter)

            parameter.ParameterName = "@i_secuencial"
            parameter.AseDbType = Sybase.Data.AseClient.AseDbType.Integer
            parameter.Value = secuencial
            parameter.Direction = System.Data.ParameterDirection.Input
            myCMD.Parameters.Add(parameter)

            parameter.ParameterName = "@i_correlativo"
            parameter.AseDbType = Sybase.Data.AseClient.AseDbType.Integer
            parameter.Value = correlativo
            parameter.Direction = System.Data.ParameterDirection.Input
            myCMD.Parameters.Add(parameter)

            parameter.ParameterName = "@i_contador"
            parameter.AseDbType = Sybase.Data.AseClient.AseDbType.Char
            parameter.Size = 10
            parameter.Value = Trim(contador)
            parameter.Direction = System.Data.ParameterDirection.Input
            myCMD.Parameters.Add(parameter)

            parameter.ParameterName = "@i_no_factura"
            parameter.AseDbType = Sybase.Data.AseClient.AseDbType.Integer
            parameter.Value = no_factura
            parameter.Direction = System.Data.ParameterDirection.Input
            myCMD.Parameters.Add(parameter)

            parameter.ParameterName = "@i_fecha_factura"
            parameter.AseDbType = Sybase.Data.AseClient.AseDbType.SmallDateTime
            parameter.Value = Convert.ToString(fecha_factura)
            parameter.Direction = System.Data.ParameterDirection.Input
            myCMD.Parameters.Add(parameter)

            parameter.ParameterName = "@i_nombre"
            parameter.AseDbType = Sybase.Data.AseClient.AseDbType.Char
            parameter.Size = 35
            parameter.Value = nombre
            parameter.Direction = System.Data.ParameterDirection.Input
            myCMD.Parameters.Add(parameter)

            parameter.ParameterName = "@i_direccion"
            parameter.AseDbType = Sybase.Data.AseClient.AseDbType.Char
            parameter.Size = 40
            parameter.Value = direccion
            parameter.Direction = System.Data.ParameterDirection.Input
            myCMD.Parameters.Add(parameter)

            parameter.ParameterName = "@i_saldo_anterior"
            parameter.AseDbType = Sybase.Data.AseClient.AseDbType.Money
            parameter.Value = CDec(saldo_anterior)
            parameter.Direction = System.Data.ParameterDirection.Input
            myCMD.Parameters.Add(parameter)

            parameter.ParameterName = "@i_saldo_cargos_mes"
            parameter.AseDbType = Sybase.Data.AseClient.AseDbType.Money
            parameter.Value = CDec(cargos_mes)
            parameter.Direction = System.Data.ParameterDirection.Input
            myCMD.Parameters.Add(parameter)

            parameter.ParameterName = "@i_saldo"
            parameter.AseDbType = Sybase.Data.AseClient.AseDbType.Money
            parameter.Value = CDec(saldo)
            parameter.Direction = System.Data.ParameterDirection.Input
            myCMD.Parameters.Add(parameter)

            myCMD.Connection.Open()
            myCMD.ExecuteNonQuery()

            ' The return code is read back by its RETURN_VALUE name once ExecuteNonQuery has
            ' completed.
            RegistroConsultaEEGSA = CInt(myCMD.Parameters.Item("RETURN_VALUE").Value)
            myCON.Close()

            myCON = Nothing
            myCMD.Dispose()
            myCMD = Nothing
            parameter = Nothing

        Catch ex As Exception
            RegistroConsultaEEGSA = -1
        Finally
            myCON.Close()

            myCON = Nothing
            myCMD.Connection.Close()
            myCMD.Dispose()
            myCMD = Nothing
            parameter = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Gets the next message sequence from the RETURN_VALUE of the procedure named by the
    ''' sp_actualiza_secuencial_eegsa setting. Errors are rethrown, so PutMessage's Catch reports
    ''' them and no message is queued.
    ''' </summary>
    Private Function ObtenerSecuencial() As Long
        Dim myCON As New Sybase.Data.AseClient.AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("Conexion"))
        Dim myCMD As New Sybase.Data.AseClient.AseCommand("", myCON)
        Dim parameter As New Sybase.Data.AseClient.AseParameter
        Try
            myCON.Open()
            myCMD.CommandType = System.Data.CommandType.StoredProcedure
            myCMD.CommandText = System.Configuration.ConfigurationSettings.AppSettings.Get("sp_actualiza_secuencial_eegsa")

            parameter.ParameterName = "RETURN_VALUE"
            parameter.AseDbType = Sybase.Data.AseClient.AseDbType.Integer
            parameter.Direction = System.Data.ParameterDirection.ReturnValue
            myCMD.Parameters.Add(parameter)

            If myCON.State <> System.Data.ConnectionState.Open Then myCMD.Connection.Open()
            myCMD.ExecuteNonQuery()
            ObtenerSecuencial = CLng(myCMD.Parameters.Item("RETURN_VALUE").Value)
        Catch ex As Exception
            Throw
        Finally
            myCON.Close()
            myCON = Nothing
            myCMD.Connection.Close()
            myCMD.Dispose()
            myCMD = Nothing
            parameter = Nothing
        End Try
    End Function
End Class
