' Looks up the Emetra fine total for a vehicle plate and writes it back into the jTeller request
' XML it was given. The plate type and number are read from the request, and the type is mapped
' through jTellerCommon.plateNameFromType. Both are then used to query muniRemisiones. Every path,
' including failures, returns the same document's XML with status nodes added through
' jTellerCommon.addJTellerNodes.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.XPath
Imports System.Exception


Public Class wsEmetra

    Public Shared Function consultaMultas(ByVal jTellerXml As String) As String
        Dim jTELLER As New XmlDocument
        Dim sqlcn As New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("sqlServerEmetra"))
        Dim sqlcmd As SqlCommand
        Dim sqlRd As SqlDataReader
        Dim tipoPlaca As String
        Dim noPlaca As String
        Dim montoTotal As String

        Try
            jTELLER.LoadXml(jTellerXml)

            ' Index 1 is the document's second top-level node, so the fields are read from
            ' whatever follows the first node, for example a root element after an XML
            ' declaration.
            With jTELLER.ChildNodes.Item(1)
                sqlcn.Open()

                tipoPlaca = jTellerCommon.plateNameFromType(Trim(.Item("CODIGO-DE-PLACA").InnerXml))
                noPlaca = Trim(.Item("NO.-DE-PLACA").InnerXml)

                sqlcmd = New SqlCommand("select montoTotal, estado from muniRemisiones where tipoPlaca=@tipoPlaca and noPlaca = @noPlaca", sqlcn)
                sqlcmd.Parameters.AddWithValue("@tipoPlaca", tipoPlaca)
                sqlcmd.Parameters.AddWithValue("@noPlaca", noPlaca)

                sqlRd = sqlcmd.ExecuteReader

                ' No matching row counts as no fines, so the total becomes "0.00" and the reply is
                ' a success.
                If sqlRd.HasRows = False Then
                    montoTotal = "0.00"
                    jTellerCommon.addJTellerNodes(jTELLER, "0", "", "S", "No existen multas de Emetra para esta placa")
                Else
                    ' Only the first matching row is read, and any further rows for the same plate
                    ' are ignored.
                    sqlRd.Read()
                    'si encontro pero no está pagada
                    If sqlRd.Item("estado") = "X" Then
                        ' A status of "X" returns at once with code "1", leaving the QA10 and QN10
                        ' fields unchanged.
                        jTellerCommon.addJTellerNodes(jTELLER, "1", "Esta persona debe presentarse a la municipalidad para solventar.", "N", "0")
                        Return jTELLER.InnerXml
                    Else
                        montoTotal = Convert.ToString(sqlRd.Item("montoTotal"))
                        jTellerCommon.addJTellerNodes(jTELLER, "0", "", "S", "Monto total de multas para esta placa: " & montoTotal)
                    End If
                End If

                .Item("QA10-RE-INGRESO-NO.-PLACA").InnerXml = "0"
                .Item("QN10-VALOR-TOTAL-MULTA").InnerXml = montoTotal

                Return jTELLER.InnerXml

            End With

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(jTELLER, "1", "Error, threw: " & ex.Message, "N", "0")
            Return jTELLER.InnerXml

        Finally
            ' sqlcmd is only assigned after the XML parses and the connection opens, so it can
            ' still be Nothing here.
            If sqlcmd IsNot Nothing Then sqlcmd.Dispose()
            sqlcn.Close()
            sqlcn.Dispose()
            sqlcmd = Nothing
            sqlcn = Nothing
        End Try

    End Function

End Class
