' Checks whether a card's six-digit BIN appears exactly once in table JTELLER801, then marks the
' request XML as accepted or rejected through jTellerCommon.addJTellerNodes. Errors are logged and
' reported in the same document instead of being thrown.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Data.SqlClient
Imports UFScommunication.TypeTransaction
Imports UFSpayclient
Imports ADODB
Imports System.Security.Cryptography

Public Class wsJALRAVO

    ''' <summary>
    ''' The connection string is read from the "SqlVISA" app setting each time an instance is
    ''' created.
    ''' </summary>
    Private StrConn As String = System.Configuration.ConfigurationSettings.AppSettings.Get("SqlVISA")
    Private CmdTxt As String = "SELECT COUNT(1) FROM JTELLER801 WHERE BIN = @BIN"

    <WebMethod()> _
    Public Function Transaccion(ByVal jtellerXml As String) As String

        Dim doc As New XmlDocument
        Dim req As XmlNode

        Dim bin As String
        Dim tranbin As String
        Dim encontrado As Integer

        Try

            encontrado = -1

            doc.LoadXml(jtellerXml)
            req = doc.ChildNodes(1)
            tranbin = req("QN16-NO.-DE-RECIBO-TARJETA").InnerXml

            ' A leading zero is skipped, so "04123456789" yields BIN "412345". Input shorter than
            ' the needed length makes Substring throw into the Catch.
            If tranbin.StartsWith("0") Then
                bin = tranbin.Substring(1, 6)
            Else
                bin = tranbin.Substring(0, 6)
            End If

            Dim Cmd As SqlCommand
            Using Cnn As New SqlConnection(StrConn)
            Cnn.Open()

            Cmd = New SqlCommand(CmdTxt, Cnn)
            Using Cmd
            Cmd.Parameters.Clear()
            Cmd.Parameters.Add("@BIN", bin)
            ' Only a count of exactly 1 is accepted. Zero matches or duplicate rows are rejected.
            encontrado = CInt(Cmd.ExecuteScalar())

            If encontrado = 1 Then
                jTellerCommon.addJTellerNodes(doc, 0, "", "S", "0")
            Else
                jTellerCommon.addJTellerNodes(doc, 1, "TIPO DE TARJETA NO VÁLIDA PARA ESTA TRANSACCIÓN", "N", "0")
            End If

            Cmd.Dispose()
            End Using
            Cnn.Close()
            End Using

        Catch ex As Exception
            ' The log entry is tagged with transaction 801 and the current time before the error
            ' is added to the response.
            common.writeToLog("[TRAN801][" & Now() & "][" & ex.Message & "]")
            jTellerCommon.addJTellerNodes(doc, 1, ex.Message, "N", "0")
            Return doc.OuterXml
        End Try

        Return doc.OuterXml

    End Function

End Class
