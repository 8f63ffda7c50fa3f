' Looks up a subscriber by the correlative in a jTeller XML request, fills the request's reply
' fields from the Sybase table cob_remesas..cc_cablevp, and returns the updated XML as a string.
' clConsulta keeps no state: it opens its own connection from the sybaseCableLasSolberex app
' setting, reads at most one row, and closes and disposes the connection in Finally. A found row,
' a missing row and a caught exception each end with a call to addJTellerNodes and a return of
' doc.InnerXml, so callers get XML back instead of an exception.
Imports System.Configuration
Imports System.Xml
Imports jTellerCommon
Imports Sybase.Data.AseClient

Public Class WSLasSolberex
    Public Shared Function clConsulta(ByVal jTellerXml As String) As String

        Dim aseConn As New AseConnection(ConfigurationSettings.AppSettings("sybaseCableLasSolberex"))
        Dim aseCmd As AseCommand
        Dim dataReader As AseDataReader
        Dim doc As New XmlDocument

        Dim nombre As String = ""
        Dim apellido As String = ""
        Dim direccion As String = ""
        Dim municipio As String = ""
        Dim zona As String = ""
        Dim cobro As String = ""
        Dim importe As Double = 0.0
        Dim strcorrelativo As String

        Try
            doc.LoadXml(jTellerXml)
            ' Item(1) is the document's second top-level node, so the request must carry a node
            ' such as an XML declaration before the transaction element; otherwise nodo is Nothing
            ' and the reads below throw into the Catch.
            Dim nodo As XmlNode = doc.ChildNodes.Item(1)

            aseConn.Open()
            strcorrelativo = Trim(nodo.Item("QN10-CORRELATIVO").InnerXml)
            ' isnull substitutes placeholder text such as 'S/N' or 'zona 0' for null columns, so
            ' the string fields always receive text; srv_saldo is selected as stored.
            aseCmd = New AseCommand("select isnull(srv_nombre,'S/N') srv_nombre, isnull(srv_apellidos,'S/A') srv_apellidos,isnull(srv_direccion,'S/D') srv_direccion , isnull(srv_zona,'zona 0') srv_zona, isnull(srv_municipio,'S/M') srv_municipio , isnull(srv_cobro,'0/0') srv_cobro, srv_saldo from cob_remesas..cc_cablevp where srv_correlativo = @correlativo ", aseConn)
            aseCmd.Parameters.Add("@correlativo", strcorrelativo)
            dataReader = aseCmd.ExecuteReader()
            If dataReader.HasRows = True Then
                ' Only the first matching row is read; further rows with the same correlative are
                ' ignored.
                dataReader.Read()
                nombre = dataReader.Item("srv_nombre")
                apellido = dataReader.Item("srv_apellidos")
                direccion = dataReader.Item("srv_direccion")
                zona = dataReader.Item("srv_zona")
                cobro = dataReader.Item("srv_cobro")
                importe = dataReader.Item("srv_saldo")
                municipio = dataReader.Item("srv_municipio")

                ' Mid cuts each value to its node width: a 30-character name keeps its first 25
                ' characters, and a shorter one is kept whole.
                nodo.Item("NOMBRE--20-").InnerText = Mid(nombre, 1, 25)
                nodo.Item("APELLIDO").InnerText = Mid(apellido, 1, 25)
                nodo.Item("DIRECCION").InnerText = Mid(direccion, 1, 40)
                nodo.Item("ZONA-DE-SERVICIO").InnerText = zona
                nodo.Item("ULTIMO-MES-PAGADO").InnerText = cobro
                nodo.Item("VALIDACION").InnerXml = "N"
                ' {0:n2} gives two decimals with group separators from the current culture, so
                ' 1234.5 becomes 1,234.50 under a comma-grouping culture.
                nodo.Item("CEROS1").InnerXml = String.Format("{0:n2}", importe)
                nodo.Item("CEROS").InnerXml = "0"
                nodo.Item("MUNICIPIO").InnerText = Mid(municipio, 1, 20)
                addJTellerNodes(doc, CStr(0), "", "S", nombre.ToUpper.Trim & " " & apellido & " saldo a pagar es Q." & String.Format("{0:n2}", importe))

            Else
                nodo.Item("NOMBRE--20-").InnerXml = " "
                nodo.Item("APELLIDO").InnerXml = " "
                nodo.Item("DIRECCION").InnerXml = " "
                nodo.Item("ZONA-DE-SERVICIO").InnerXml = " "
                nodo.Item("ULTIMO-MES-PAGADO").InnerXml = " "
                nodo.Item("TOTAL").InnerXml = "0.00"
                nodo.Item("VALIDACION").InnerXml = "N"
                nodo.Item("CEROS1").InnerXml = "0"
                nodo.Item("CEROS").InnerXml = "0"
                nodo.Item("MUNICIPIO").InnerXml = " "
                addJTellerNodes(doc, "1", "No Existe correlativo de transaccion", "N", "*")
            End If

            clConsulta = doc.InnerXml
        Catch ex As Exception
            ' Node values already written before the failure stay in the returned XML alongside
            ' the error nodes.
            addJTellerNodes(doc, "1", "Error, threw: " & ex.Message, "N", "0")
            clConsulta = doc.InnerXml
        Finally
            If Not aseCmd Is Nothing Then
                aseCmd.Dispose()
            End If
            aseConn.Close()
            aseConn.Dispose()
            aseCmd = Nothing
            aseConn = Nothing
        End Try
    End Function

End Class
