' Answers two teller requests against a Sybase database: an account lookup and a loan-message
' lookup. consultaCuentaLanrorio parses the teller XML and picks a currency selector from the
' request code. It then calls getLanrorioAccount, which queries mig_cuentas_lanrorio and returns
' name, ID number and available balance, and writes those values back into the request nodes.
' consultaPrestamoLanrorio runs sp_casa_cobrows for a loan and copies its six output messages into
' MENSAJE1–MENSAJE6. Both return the modified document, passing "0"/"S" to addJTellerNodes on
' success and "1"/"N" with the exception message on failure. Each call opens and disposes its own
' connection, and nothing is shared between calls.
Imports System.Xml
Imports UFSwsConstantes
Imports System.Configuration
Imports UFSCOMMON
Imports System.Web
Imports System.Diagnostics
Imports System.Web.Mail
Imports Sybase.Data.AseClient
Imports System.Data.OleDb


''' <summary>
''' Reads migrated accounts and loans from the Sybase database named by the "sybaseLanrorio" app
''' setting.
''' </summary>
Public Class liqLanrorio


    ''' <summary>
    ''' The parameter is ByRef but only read. The result is the returned XML string, which holds
    ''' either the filled fields or the error returned by addJTellerNodes.
    ''' </summary>
    Public Shared Function consultaCuentaLanrorio(ByRef jTellerXml As String) As String
        Dim selectorCons As Byte
        Dim xmlDoc As New XmlDocument
        Try
            xmlDoc.LoadXml(jTellerXml)
            ' ChildNodes.Item(1) is the document's second child, which skips a leading node such
            ' as the XML declaration. Every field lookup below is relative to it.
            Dim node As XmlNode = xmlDoc.ChildNodes.Item(1)
            Dim arrData(2) As String
            ' The strings "1" and "0" convert implicitly to Byte. A code outside both lists leaves
            ' selectorCons at its default of 0, the same as the 9xx codes.
            Select Case xmlDoc.ChildNodes.Item(1).Attributes("code").InnerText
                Case "1901", "1902", "1903"
                    selectorCons = "1"
                Case "901", "902", "903"
                    selectorCons = "0"

            End Select
            ' This check runs before any database work. If the PRODUCTO element is absent,
            ' node("PRODUCTO") is Nothing, and the NullReferenceException lands in the same catch.
            If node("PRODUCTO").InnerXml = "" Then
                Throw New Exception("Por favor envie producto")
            End If

            ' Throws when the account has no row or a zero balance, so the account's message
            ' becomes the teller's error text.
            arrData = getLanrorioAccount(node("CUENTA-LANRORIO").InnerXml, selectorCons, node("PRODUCTO").InnerXml)

            Dim nombre As String = node("NOMBRE").InnerXml

            ' Assigning InnerXml parses the string as markup, so a bare "&" would throw. The name
            ' is cut to 40 characters first, then "&" becomes "Y" and Ñ/ñ become N/n; for example
            ' "PEREZ & HIJOS" becomes "PEREZ Y HIJOS".
            node.Item("NOMBRE").InnerXml = Left(arrData(0), 40).Replace("&", "Y").Replace("Ñ", "N").Replace("ñ", "n")

            node.Item("CEDULA").InnerXml = arrData(1)
            ' Codes 1901 and 901 put the amount in SALDO. Every other code, including any code not
            ' matched above, writes it to QN10-VALOR.
            Select Case xmlDoc.ChildNodes.Item(1).Attributes("code").InnerText
                Case "1901", "901"
                    node("SALDO").InnerXml = arrData(2)
                Case Else
                    node("QN10-VALOR").InnerXml = arrData(2)
            End Select
            ' The confirmation text uses the full, unreplaced name, unlike NOMBRE.
            addJTellerNodes(xmlDoc, 0, "", "S", "Nombre: " & arrData(0) & ControlChars.NewLine & "Cedula: " & arrData(1) & ControlChars.NewLine & "Saldo disponible:" & arrData(2))

            Return xmlDoc.OuterXml

        Catch ex As Exception
            ' The log keeps the stack trace, while the teller gets only the message.
            writeToBULog("Error de consulta Lanrorio : " & ex.StackTrace & ControlChars.NewLine & ex.Message)
            addJTellerNodes(xmlDoc, 1, ex.Message, "N", "0")
            Return xmlDoc.OuterXml
        Finally

        End Try

    End Function

    Public Shared Function consultaPrestamoLanrorio(ByRef jTellerXml As String) As String
        Dim xmlDoc As New XmlDocument
        Dim cmd As AseCommand
        Dim conn As AseConnection
        Dim dr As AseDataReader
        Dim moneda As Byte = "0"
        Try
            xmlDoc.LoadXml(jTellerXml)
            Dim node As XmlNode = xmlDoc.ChildNodes.Item(1)
            conn = New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("sybaseLanrorio"))
            Select Case xmlDoc.ChildNodes.Item(1).Attributes("code").InnerText
                ' Code 1904 selects currency 1 and 904 selects 0. Any other code, including 817,
                ' keeps the initial 0.
                Case ("1904") : moneda = "1"
                Case ("904") : moneda = "0"
            End Select
            Dim sql As String
            Dim prestamo As String
            ' Both branches build the same batch. They differ only in which element supplies the
            ' loan number.
            If xmlDoc.ChildNodes.Item(1).Attributes("code").InnerText = "817" Then
                ' The value is trimmed and then left-padded with zeros to 10 characters, so "
                ' 12345 " becomes "0000012345". A longer value is left as it is.
                prestamo = node("QN16-NO.-DE-RECIBO-TARJETA").InnerXml.Trim.PadLeft(10, "0")
                ' The batch declares six varchar(40) outputs, runs the procedure and selects them
                ' as one row, so the reader sees them as columns 0–5. The currency is concatenated
                ' as a Byte number, while the loan number goes in as a parameter.
                sql = "declare @o_mensaje1 varchar(40), @o_mensaje2 varchar(40), @o_mensaje3 varchar(40), @o_mensaje4 varchar(40), @o_mensaje5 varchar(40), @o_mensaje6 varchar(40)" & ControlChars.CrLf & _
                                "exec sp_casa_cobrows " & ControlChars.CrLf & "@i_moneda= " & moneda & "," & _
                                ControlChars.CrLf & "@i_prestamo = @prestamo," & _
                                ControlChars.CrLf & " @o_mensaje1=@o_mensaje1 out, @o_mensaje2=@o_mensaje2 out, @o_mensaje3=@o_mensaje3 out, @o_mensaje4=@o_mensaje4 out, @o_mensaje5=@o_mensaje5 out, @o_mensaje6=@o_mensaje6 out" & ControlChars.CrLf & _
                                "select @o_mensaje1, @o_mensaje2, @o_mensaje3, @o_mensaje4,   @o_mensaje5, @o_mensaje6"
            Else
                prestamo = node("NO-PRESTAMO-LANRORIO").InnerXml.Trim.PadLeft(10, "0")
                sql = "declare @o_mensaje1 varchar(40), @o_mensaje2 varchar(40), @o_mensaje3 varchar(40), @o_mensaje4 varchar(40), @o_mensaje5 varchar(40), @o_mensaje6 varchar(40)" & ControlChars.CrLf & _
                                "exec sp_casa_cobrows " & ControlChars.CrLf & "@i_moneda= " & moneda & "," & _
                                ControlChars.CrLf & "@i_prestamo = @prestamo," & _
                                ControlChars.CrLf & " @o_mensaje1=@o_mensaje1 out, @o_mensaje2=@o_mensaje2 out, @o_mensaje3=@o_mensaje3 out, @o_mensaje4=@o_mensaje4 out, @o_mensaje5=@o_mensaje5 out, @o_mensaje6=@o_mensaje6 out" & ControlChars.CrLf & _
                                "select @o_mensaje1, @o_mensaje2, @o_mensaje3, @o_mensaje4,   @o_mensaje5, @o_mensaje6"
            End If
            cmd = New AseCommand(sql, conn)
            cmd.CommandType = CommandType.Text
            cmd.Parameters.Add(New AseParameter("@prestamo", AseDbType.VarChar)).Value = prestamo
            conn.Open()
            dr = cmd.ExecuteReader()
            ' The result of Read is not checked. If no row comes back, dr.Item throws and the
            ' catch reports it.
            dr.Read()
            ' Convert.ToString turns DBNull into an empty string. "&" is replaced because InnerXml
            ' parses markup.
            node.Item("MENSAJE1").InnerXml = Convert.ToString(dr.Item(0)).Replace("&", "Y")
            node.Item("MENSAJE2").InnerXml = Convert.ToString(dr.Item(1)).Replace("&", "Y")
            node.Item("MENSAJE3").InnerXml = Convert.ToString(dr.Item(2)).Replace("&", "Y")
            node.Item("MENSAJE4").InnerXml = Convert.ToString(dr.Item(3)).Replace("&", "Y")
            node.Item("MENSAJE5").InnerXml = Convert.ToString(dr.Item(4)).Replace("&", "Y")
            node.Item("MENSAJE6").InnerXml = Convert.ToString(dr.Item(5)).Replace("&", "Y")
            dr.Close()


            addJTellerNodes(xmlDoc, "0", "", "S", "0")
            Return xmlDoc.InnerXml

        Catch ex As Exception

            ' Unlike the account path, this error text also carries the stack trace.
            addJTellerNodes(xmlDoc, "1", ex.Message & ControlChars.CrLf & ex.StackTrace, "N", "0")
            Return xmlDoc.InnerXml
        Finally
            dr = Nothing
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If conn IsNot Nothing Then
                conn.Dispose()
                conn.Close()
            End If
            conn = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns a three-element array: name, ID number and available balance. Any failure is
    ''' rethrown carrying only its message.
    ''' </summary>
    Private Shared Function getLanrorioAccount(ByVal ctaLanrorio As String, ByVal moneda As Byte, ByVal producto As String) As String()
        Dim cmd As AseCommand
        Dim conn As AseConnection
        Dim dr As AseDataReader
        Try
            conn = New AseConnection(System.Configuration.ConfigurationSettings.AppSettings("sybaseLanrorio"))

            ' isnull turns a missing name or ID into a single space. The third column is
            ' mba_saldo_dispo minus mba_monto_retirado, so 500 and 200 give 300. CInt turns
            ' producto into a number before it enters the SQL text, so a non-numeric value throws
            ' first.
            Dim sql As String = "select isnull(mba_nombre,' ') as Nombre, isnull(mba_cedula,' ')as cedula, (mba_saldo_dispo-mba_monto_retirado) from mig_cuentas_lanrorio where mba_cuenta = @cuenta and mba_producto = " & CInt(producto) & " and mba_moneda = " & moneda
            cmd = New AseCommand(sql, conn)
            cmd.CommandType = CommandType.Text
            ' The account is padded to 10 digits, so "4567" becomes "0000004567".
            cmd.Parameters.Add(New AseParameter("@cuenta", AseDbType.VarChar)).Value = ctaLanrorio.PadLeft(10, "0")
            conn.Open()
            dr = cmd.ExecuteReader
            ' HasRows is checked before Read, so a missing account gives a readable message
            ' instead of a reader error.
            If Not dr.HasRows Then
                Throw New Exception("Cuenta " & ctaLanrorio & " no existe")
            End If
            dr.Read()
            ' Only an exact zero is rejected. Negative differences are returned.
            If Convert.ToDouble(dr.Item(2)) = 0 Then
                Throw New Exception("Saldo es 0 para esta cuenta")
            End If

            Dim arrRes(2) As String
            arrRes(0) = Convert.ToString(dr.Item(0))
            arrRes(1) = Convert.ToString(dr.Item(1))
            arrRes(2) = Convert.ToString(dr.Item(2))
            dr.Close()
            Return arrRes
        Catch ex As Exception


            ' Only the message is carried on. consultaCuentaLanrorio returns that message to the
            ' teller as the error text.
            Throw New Exception(ex.Message)
        Finally
            dr = Nothing
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            conn.Dispose()
            conn.Close()
            conn = Nothing
        End Try

    End Function

End Class
