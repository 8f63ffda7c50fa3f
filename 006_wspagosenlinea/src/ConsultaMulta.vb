' Queries two external fine services with the same jTeller request XML and records each response
' as one row in a Sybase table, then returns only the second service's response. Insertar_Consulta
' reads the plate, agency, cashier and total fine from the response's second top-level node, flags
' whether a fine is owed, and inserts the row, logging its own failures instead of raising them.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Xml

Public Class ConsultaMulta

    ''' <summary>
    ''' The numeric value of the member becomes the first column of the inserted row.
    ''' </summary>
    Public Enum TipoConsulta
        Emetra = 1
        Talvatix = 2
        Senecasa = 3
    End Enum

    ''' <summary>
    ''' Emetra is queried and recorded before Senecasa. A failed insert for one does not stop the
    ''' other, because Insertar_Consulta logs its own errors and goes on.
    ''' </summary>
    Public Function Consulta(ByVal jTellerXml As String)
        Dim xmlresp As String = wsEmetra.consultaMultas(jTellerXml)
        Insertar_Consulta(TipoConsulta.Emetra, xmlresp)

        xmlresp = wsSenecasa.consultaMultas(jTellerXml)
        Insertar_Consulta(TipoConsulta.Senecasa, xmlresp)
        Return xmlresp
    End Function

    Public Function Insertar_Consulta(ByVal Tipo As TipoConsulta, ByVal xml As String)

        Dim cnx As New Sybase.Data.AseClient.AseConnection(System.Configuration.ConfigurationSettings.AppSettings.Get("sybaseConsultaMulta"))

        Dim strsql As String
        Dim cmd As New Sybase.Data.AseClient.AseCommand
        Dim valor As Double
        Dim ind As Char
        Dim v As Integer
        Dim placa As String
        Dim no_placa As String

        Dim agencia As String
        Dim cajero As String

        Dim xD As New XmlDocument()
        ' LoadXml sits outside the Try, so an unparseable response reaches the caller. Errors
        ' after this point are logged and no row is written.
        xD.LoadXml(xml)
        Dim xn As XmlNode

        xn = xD.ChildNodes.Item(1)

        v = 0
        Try

            placa = Trim(xn.Item("CODIGO-DE-PLACA").InnerXml)
            no_placa = Trim(xn.Item("NO.-DE-PLACA").InnerXml)

            agencia = xD.ChildNodes.Item(1).Attributes("agencia").InnerText
            ' Only the first four characters of the cashier attribute are kept, so "12345" becomes
            ' "1234" and is stored as the integer 1234.
            cajero = Mid(xD.ChildNodes.Item(1).Attributes("cajero").InnerText, 1, 4)


            ' For Talvatix, valor is never read and stays 0, so its rows are always flagged as no
            ' fine.
            If Tipo = TipoConsulta.Emetra Or Tipo = TipoConsulta.Senecasa Then
                valor = CDbl(xn.Item("QN10-VALOR-TOTAL-MULTA").InnerXml)
            End If

            ' A total of 125.50 gives v = 1 and ind = 'S'; a total of 0 gives v = 0 and ind = 'N'.
            If valor > 0 Then
                v = 1
                ind = "S"
            Else
                ind = "N"
            End If

            cnx.Open()
            cmd.Connection = cnx

            strsql = strsql & "insert into cob_remesas..bv_consulta_multa values("
            strsql = strsql & Tipo & ","
            strsql = strsql & "@placa,"
            strsql = strsql & "convert(varchar(10),getdate(),101),"
            strsql = strsql & "getdate(),"
            strsql = strsql & "@agencia,"
            strsql = strsql & "@cajero,"
            strsql = strsql & v & ","
            strsql = strsql & valor & ","
            strsql = strsql & "'" & ind & "')"

            cmd.CommandText = strsql
            ' Code and number are joined without a separator, e.g. "P" and "123ABC" give
            ' "P123ABC". CInt throws on a non-numeric agency or cashier; the exception is logged
            ' and no row is written.
            cmd.Parameters.Add("@placa", Trim(placa) & Trim(no_placa))
            cmd.Parameters.Add("@agencia", CInt(Trim(agencia)))
            cmd.Parameters.Add("@cajero", CInt(Trim(cajero)))

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            common.writeToBULog("Insertar_Consulta: " & ex.Message)
        Finally
            cnx.Close()
        End Try

    End Function

End Class
