' Fills a jTeller XML request with the balance figures of a loan and returns the updated XML as
' text. consultaSaldosFHA reads agency, cashier and loan number from the request. getFHAData runs
' a query batch on a Sybase ASE server through a stored procedure and returns ten strings, which
' the caller copies into named elements and a summary message. A missing loan is reported inside
' getFHAData, which then returns Nothing; other failures are rethrown there and turned into an
' error result by consultaSaldosFHA.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.OracleClient
Imports System.Web
Imports System.Xml
Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports wspagosenlinea.jTellerCommon

Public Class wsFHA

    Public Shared Function consultaSaldosFHA(ByVal jTellerXml As String, ByVal moneda As Byte) As String
        Dim xmlDoc As XmlDocument
        Dim node As XmlNode
        Dim agencia As String
        Dim cajero As String
        Dim ctaBanco As String
        Dim aData() As String
        xmlDoc = New XmlDocument()
        Try
            xmlDoc.LoadXml(jTellerXml)
            ' Works on the document's second child node; agency and cashier come from its first
            ' and second attributes by position, so attribute order in the request matters.
            node = xmlDoc.ChildNodes.Item(1)
            agencia = xmlDoc.ChildNodes(1).Attributes(0).InnerText
            cajero = xmlDoc.ChildNodes(1).Attributes(1).InnerText

            ctaBanco = Trim(CType(node.Item("QN10-NO.-DE-PRESTAMO"), XmlElement).InnerXml)
            ReDim aData(9)
            ' getFHAData may add result nodes itself and return Nothing when the loan does not
            ' exist.
            aData = getFHAData(xmlDoc, ctaBanco, agencia, cajero, moneda)
            If aData Is Nothing Then
                Return xmlDoc.InnerXml
            End If
            ' Indexes follow the column order of the final select in getFHAData: capital,
            ' interest, late charge, expenses, other, total, installment, name and balance, with
            ' the Fechas value at index 9.
            CType(node.Item("QN10-CAPITAL"), XmlElement).InnerXml = aData(0)
            CType(node.Item("QN10-INTERESES"), XmlElement).InnerXml = aData(1)
            CType(node.Item("QN10-RECARGO-MORA"), XmlElement).InnerXml = aData(2)
            CType(node.Item("QN10-GASTOS"), XmlElement).InnerXml = aData(3)
            CType(node.Item("QN10-OTROS"), XmlElement).InnerXml = aData(4)
            CType(node.Item("QN10-TOTAL-A-PAGAR"), XmlElement).InnerXml = aData(5)
            CType(node.Item("QA30-NO.-DE-CUOTA"), XmlElement).InnerXml = aData(6)
            CType(node.Item("NOMBRE"), XmlElement).InnerXml = aData(7)
            CType(node.Item("SALDO"), XmlElement).InnerXml = aData(8)
            Dim sp(4) As String
            ' The message puts name, capital, interest, late charge, expenses, other and total on
            ' separate lines joined by CR LF, then the installment, then the Fechas value, with
            ' the balance last.
            sp(0) = "Nombre: " + aData(7) + "" + Chr(13) + Chr(10) + "Capital: " + aData(0) + "" + Chr(13) + Chr(10) + "Interes: " + aData(1) + "" + Chr(13) + Chr(10) + "Recargo mora: " + aData(2) _
                + "" + Chr(13) + Chr(10) + "Gastos: " + aData(3) + "" + Chr(13) + Chr(10) + "Otros: " + aData(4) + "" + Chr(13) + Chr(10) + "Total pago: " + aData(5)
            sp(1) = Chr(13) + Chr(10) + "Cuota: "
            sp(2) = aData(6)
            sp(3) = Chr(13) + Chr(10)
            sp(4) = aData(9)
            Dim msg As String = String.Concat(sp) + "" + Chr(13) + Chr(10) + "Saldo: " + aData(8) + ""
            ' Success is signalled with code 0 and "S"; the error path uses "1" and "N", with "0"
            ' as the message.
            addJTellerNodes(xmlDoc, 0, "", "S", msg)
            Return xmlDoc.InnerXml
        Catch e As Exception
            addJTellerNodes(xmlDoc, "1", "Error, threw: " + e.Message, "N", "0")
            Return xmlDoc.InnerXml
        Finally
            ' Runs after the return value is taken, so clearing the reference does not affect the
            ' returned string.
            xmlDoc = Nothing
        End Try

    End Function

    Private Shared Function getFHAData(ByRef xmlD As XmlDocument, _
        ByVal ctaBanco As String, _
        ByVal noAgencia As String, _
        ByVal cajero As String, _
        ByVal moneda As Byte) _
    As String()
        Dim MysqlConexion As Sybase.Data.AseClient.AseConnection
        Dim MysqlCommand As Sybase.Data.AseClient.AseCommand
        Dim oReader As Sybase.Data.AseClient.AseDataReader
        Try
            MysqlConexion = New Sybase.Data.AseClient.AseConnection(System.Configuration.ConfigurationSettings.AppSettings("sybaseFHA"))

            ' Agency and cashier are spliced into the batch as bare numbers, so both must pass
            ' IsNumeric. A failure raises ArgumentException, which the Catch below wraps and
            ' rethrows.
            If Not IsNumeric(cajero) OrElse Not IsNumeric(noAgencia) Then
                Throw New ArgumentException("Cajero o agencia no validos")
            End If

            ' The batch declares the output variables, sets the cancellation date to today in
            ' style 101 (mm/dd/yyyy), calls sp_pagfhali with operation 'C', and then selects every
            ' output as one row. Single quotes in the loan number are doubled before quoting.
            Dim query As String = "declare @w_return int,@w_capital            varchar(20), " + _
            "@w_interes            varchar(20), " + _
            "@w_recargo_mora       varchar(20),  " + _
            "@w_cajero             varchar(30),  " + _
            "@w_gastos             varchar(20), " + _
            "@w_otros              varchar(20),  " + _
            "@w_total_pago         varchar(20),  " + _
            "@w_cuota              varchar(20),  " + _
            "@w_datos1             varchar(60), " + _
            "@w_datos2             varchar(35), " + _
            "@w_datos3             varchar(60), " + _
            "@w_nombre             varchar(40), " + _
            "@w_saldo              varchar(20), " + _
            "@w_fechaCanc          varchar(20)," + _
            "@w_fechas          varchar(40)" + Chr(13) + Chr(10) + _
            "select @w_fechaCanc=convert(varchar,getdate(),101), @w_cajero= convert(varchar(30)," & Trim(cajero) & ")" + Chr(13) + Chr(10) + _
            "exec @w_return = sp_pagfhali @i_banco = '" + Replace(ctaBanco, "'", "''") + _
            " ', @i_no_agencia = " + noAgencia + _
            ", @i_cajero  = @w_cajero, @i_efectivo = null, @i_ssn_branch = 1, @i_cheques_propios  = NULL, @i_cheques_ajenos   = NULL, @i_cheques_exterior = NULL, @i_total_pago       = NULL, @i_fecha_cancelacion = @w_fechaCanc, @i_supervisor         = NULL, @i_reversion          = NULL, @i_operacion          = 'C', @i_moneda             = " + CType(moneda, String) + ", @o_capital            = @w_capital OUT, @o_interes            = @w_interes OUT, @o_recargo_mora       = @w_recargo_mora OUT, @o_gastos             = @w_gastos OUT, @o_otros              = @w_otros OUT, @o_nombre              = @w_nombre OUT, @o_total_pago         = @w_total_pago OUT, @o_saldo              = @w_saldo OUT, @o_cuota              = @w_cuota OUT, @o_fechas              = @w_fechas OUT " + Chr(13) + Chr(10) + _
            "select 'capital' = @w_capital,  'interes' = @w_interes,  'recargo_Mora' = @w_recargo_mora, 'gastos' = @w_gastos, 'otros' = @w_otros, 'total_pago' = @w_total_pago, 'cuota' = @w_cuota,'Nombre'=@w_nombre, 'Saldo'=isnull(@w_saldo,' '), 'Fechas'=@w_fechas"
            MysqlCommand = New Sybase.Data.AseClient.AseCommand(query, MysqlConexion)
            MysqlCommand.CommandType = CommandType.Text
            MysqlConexion.Open()
            oReader = MysqlCommand.ExecuteReader()
            ' Only the first row is read, and its ten columns are taken by position.
            ' Convert.ToString turns a database null into an empty string, while the balance has
            ' already been turned into a single space by isnull.
            oReader.Read()
            Dim data() As String
            ReDim data(9)
            Dim i As Integer
            For i = 0 To data.Length - 1
                data(i) = Convert.ToString(oReader.Item(i))
            Next i
            oReader.Close()
            Return data
        Catch e As Exception
            ' Only this exact message, after trimming, is treated as a missing loan: the result
            ' nodes get code 1 and the function returns Nothing. Any other error is rethrown with
            ' its stack trace prepended.
            If Trim(e.Message) = "[sp_pagfhali]  No Existe el prestamo" Then
                addJTellerNodes(xmlD, 1, "No existe el prestamo", "S", "No existe el prestamo " & ctaBanco)
            Else
                Throw New Exception(e.StackTrace + Chr(13) + Chr(10) + " " + e.Message)
            End If

        Finally
            oReader = Nothing
            ' The command stays unassigned when the failure happens before it is built, such as
            ' the ArgumentException above.
            If Not MysqlCommand Is Nothing Then
                MysqlCommand.Dispose()
            End If
            MysqlCommand = Nothing
            MysqlConexion.Dispose()
            MysqlConexion.Close()
            MysqlConexion = Nothing
        End Try
    End Function
End Class
