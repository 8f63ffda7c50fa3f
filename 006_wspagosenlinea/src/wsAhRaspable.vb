' Handles a jTeller request by running cob_ahorros..sp_raspable on Sybase ASE. consultaRaspable
' reads branch, teller, account, amount and sequences from the request XML and maps the
' transaction code to a currency flag. It then passes these to getRaspData, which calls the
' procedure. The procedure's new sequence replaces the request's SECUENCIA element, and its
' validation and dialogue texts go to jTellerCommon.addJTellerNodes. The updated XML is returned.
' Errors are also reported through addJTellerNodes instead of being thrown.
Imports System.Data.SqlClient
Imports Sybase.Data.AseClient 'importar clases de Sybase
Imports Sybase
Imports System.Xml

Public Class wsAhRaspable

    Public Shared Function consultaRaspable(ByVal jTellerXml As String) As String

        Dim xmlDoc As New XmlDocument 'xml que contiene la entrada 

        Try
            xmlDoc.LoadXml(jTellerXml) 'se carga el xml de entrada

            ' The request element is ChildNodes(1), the document's second child, so one node such
            ' as an XML declaration must come before it.
            Dim root_node As System.Xml.XmlNode = xmlDoc.ChildNodes.Item(1)

            Dim noAgencia As String
            Dim cajero As String
            Dim secuencia As String
            Dim total As String
            Dim cuenta As String
            Dim secsistema As String

            Dim resultado() As String
            Dim mierror As String

            Dim coderror As String
            coderror = xmlDoc.ChildNodes(1).Attributes("code").InnerText

            ' Codes 20 and 28 give currency flag 0, and 1020 and 1028 give 1. Any other code
            ' leaves mierror as Nothing, which valorNumerico cannot parse, so the request ends in
            ' the error branch below.
            If coderror = "20" Or coderror = "28" Then
                mierror = "0"
            End If
            If coderror = "1020" Or coderror = "1028" Then
                mierror = "1"
            End If


            cuenta = root_node("QN10-NO.-DE-CUENTA").InnerXml
            noAgencia = xmlDoc.ChildNodes(1).Attributes("agencia").InnerText
            cajero = xmlDoc.ChildNodes(1).Attributes("cajero").InnerText
            secuencia = xmlDoc.ChildNodes(1).Attributes("secuencia").InnerText
            total = root_node("TOTAL").InnerXml
            secsistema = root_node("SECUENCIA").InnerXml


            ReDim resultado(2)
            resultado = getRaspData(noAgencia, cajero, mierror, cuenta, secuencia, total, secsistema)

            ' Slot 2 holds the procedure's output sequence, or Nothing when getRaspData returned
            ' one of its listed business errors.
            root_node("SECUENCIA").InnerXml = resultado(2)
            jTellerCommon.addJTellerNodes(xmlDoc, "0", "", resultado(0), resultado(1))
            consultaRaspable = xmlDoc.InnerXml

        Catch ex As Exception
            ' Reports status 1 with the stack trace and message, and N and 0 as the last two
            ' values. The request XML, possibly already changed, is still returned.
            jTellerCommon.addJTellerNodes(xmlDoc, "1", "Error, threw: " & ex.StackTrace & vbCrLf & " " & ex.Message, "N", "0")
            consultaRaspable = xmlDoc.InnerXml
        Finally
            xmlDoc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses invariant-culture numbers that may have surrounding whitespace, a leading sign and a
    ''' decimal point. " 1500.75" gives 1500.75, while 1,500 throws FormatException because group
    ''' separators are not allowed.
    ''' </summary>
    Private Shared Function valorNumerico(ByVal valor As String) As Decimal
        Return Decimal.Parse(valor, System.Globalization.NumberStyles.Integer Or System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Each of the five named children must exist. A missing one makes the indexer return Nothing,
    ''' and the assignment then throws NullReferenceException.
    ''' </summary>
    Private Shared Sub poneVaciosXml(ByRef xmlNode As XmlNode)
        xmlNode("NOMBRE").InnerXml = " "
        xmlNode("NOMBRE2").InnerXml = " "
        xmlNode("OBSERVACIONES").InnerXml = " "
        xmlNode("NOMBRE-SOLICITANTE").InnerXml = " "
        xmlNode("IDENTIFICACION").InnerXml = " "
    End Sub

    ''' <summary>
    ''' Returns validation, dialogue and sequence in slots 0 to 2, and the fourth slot is never
    ''' filled. Listed procedure messages come back as Error plus the message. Anything else is
    ''' rethrown with its stack trace in the text.
    ''' </summary>
    Private Shared Function getRaspData(ByVal noAgencia As String, ByVal cajero As String, ByVal moneda As String, ByVal cta As String, ByVal secuencia As String, ByVal total As String, _
            ByVal secSistema As String) As String()

        Dim coneccion As AseConnection
        Dim comando As AseCommand
        Dim rs As AseDataReader
        Dim datos(3) As String
        Dim msgError As String = " "
        Dim hoy As String

        Try

            coneccion = New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("ahorroRaspable"))

            ' Month, day and year without zero padding and in that order, so day 5 of month 3
            ' starts as 3/5/.
            hoy = Now.Month.ToString & "/" & Now.Day.ToString & "/" & Now.Year.ToString

            comando = New AseCommand("cob_ahorros..sp_raspable", coneccion)
            comando.CommandType = CommandType.StoredProcedure

            comando.Parameters.Add("@i_date", hoy)
            comando.Parameters.Add("@i_ofi", valorNumerico(noAgencia))
            comando.Parameters.Add("@i_cajero", valorNumerico(cajero))
            comando.Parameters.Add("@i_secuencia", valorNumerico(secuencia))
            comando.Parameters.Add("@i_cta", cta)
            comando.Parameters.Add("@i_val", valorNumerico(total))
            comando.Parameters.Add("@i_corr", valorNumerico(secSistema))
            comando.Parameters.Add("@i_mon", valorNumerico(moneda))

            ' The outputs take one character of validation, up to 60 characters of dialogue and an
            ' integer sequence.
            Dim pValidacion As New AseParameter("@o_validacion", AseDbType.VarChar, 1)
            pValidacion.Direction = ParameterDirection.Output
            comando.Parameters.Add(pValidacion)

            Dim pDialogo As New AseParameter("@o_dialogo", AseDbType.VarChar, 60)
            pDialogo.Direction = ParameterDirection.Output
            comando.Parameters.Add(pDialogo)

            Dim pSecuencia As New AseParameter("@o_secuencia", AseDbType.Integer)
            pSecuencia.Direction = ParameterDirection.Output
            comando.Parameters.Add(pSecuencia)

            coneccion.Open()

            comando.ExecuteNonQuery()

            datos(0) = Convert.ToString(pValidacion.Value)
            datos(1) = Convert.ToString(pDialogo.Value)
            datos(2) = Convert.ToString(pSecuencia.Value)

            getRaspData = datos

        Catch ae As AseException
            Dim temp1 As String = Trim(ae.Message)
            ' Matching is exact after trimming, including the double space after the bracketed
            ' procedure name. Any other wording falls to Case Else.
            Select Case Trim(temp1)
                Case "[sp_busca_cheque_cliente]  No existe usuario", _
                     "[sp_busca_cheque_cliente]  EL FUNCIONARIO NO POSEE FORMAS DISPONIBLES", _
                     "[sp_busca_cheque_cliente]  CUENTA NO EXISTE", _
                     "[sp_busca_cheque_cliente]  No existe producto", _
                     "[sp_busca_cheque_cliente]  NO EXISTE DESCRIPCION PARA ESTA CIUDAD", _
                     "[sp_busca_cheque_cliente]  Valor debe ser mayor a cero"
                    datos(0) = "Error"
                    datos(1) = ae.Message
                    getRaspData = datos

                Case Else
                    ' Thrown inside a Catch, so the sibling Catch ex below does not handle it; it
                    ' leaves getRaspData after Finally runs.
                    Throw New Exception(ae.StackTrace & vbCrLf & " " & ae.Message)
            End Select
        Catch ex As Exception
            Throw New Exception(ex.StackTrace & vbCrLf & " " & ex.Message)
        Finally
            rs = Nothing
            ' Releases the command and connection after success as well as after the handled
            ' errors.
            comando.Dispose()
            comando = Nothing
            coneccion.Dispose()
            coneccion.Close()

            coneccion = Nothing
        End Try

    End Function

End Class
