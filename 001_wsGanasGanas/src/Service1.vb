Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Xml

''' <summary>
''' Registers the participants of the promotion. The request is a participante element with dpi,
''' nombre, telefono and correo; the reply is a text that gives the participant's number, or the
''' reason it was not registered.
''' </summary>
Public Class Service1
    Implements IService1

    ''' <summary>
    ''' Failures the code checks for come back as text starting with "ERROR:" rather than as
    ''' exceptions. Registration takes three steps: parse the XML, read and check the fields through
    ''' Dato, then run the stored procedure and read its return value and output parameter.
    ''' </summary>
    Public Function Registra_Participante(ByVal xml_request As String) As String Implements IService1.Registra_Participante
        Dim solicitud As New XmlDocument()
        Try
            ' LoadXml throws XmlException on malformed text, which the catch turns into the reply
            ' below.
            solicitud.LoadXml(xml_request)
        Catch ex As XmlException
            Return "ERROR: la solicitud no es un XML valido"
        End Try
        Dim dpi As String = Dato(solicitud, "dpi")
        Dim nombre As String = Dato(solicitud, "nombre")
        ' Dato gives "" for a missing or whitespace-only element, so a request with <nombre>
        ' </nombre> is refused the same as one without it.
        If dpi = "" Or nombre = "" Then
            Return "ERROR: faltan el DPI o el nombre del participante"
        End If

        Using conexion As New SqlConnection(ConfigurationManager.AppSettings("ConexionGanasGanas"))
            Using comando As New SqlCommand("sp_registra_participante", conexion)
                comando.CommandType = CommandType.StoredProcedure
                comando.Parameters.AddWithValue("@i_dpi", dpi)
                comando.Parameters.AddWithValue("@i_nombre", nombre)
                ' An absent telefono or correo is sent to the procedure as an empty string, not as
                ' DBNull.
                comando.Parameters.AddWithValue("@i_telefono", Dato(solicitud, "telefono"))
                comando.Parameters.AddWithValue("@i_correo", Dato(solicitud, "correo"))
                Dim numero As SqlParameter = comando.Parameters.Add("@o_participante", SqlDbType.Int)
                numero.Direction = ParameterDirection.Output
                ' A ReturnValue parameter receives the procedure's RETURN status. Any nonzero
                ' status is reported as a duplicate DPI.
                Dim estado As SqlParameter = comando.Parameters.Add("@return", SqlDbType.Int)
                estado.Direction = ParameterDirection.ReturnValue
                conexion.Open()
                comando.ExecuteNonQuery()
                ' For example, a return of 1 gives the "ya esta registrado" reply, and a return of
                ' 0 reads the number from @o_participante.
                If CInt(estado.Value) <> 0 Then
                    Return "ERROR: el participante con DPI " & dpi & " ya esta registrado"
                End If
                Return "Participante registrado con el numero " & CStr(numero.Value)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The XmlNode indexer finds only the first direct child of the root element with this exact,
    ''' case-sensitive name. A deeper element with the same name is not found and reads as "".
    ''' </summary>
    Private Shared Function Dato(ByVal solicitud As XmlDocument, ByVal nombre As String) As String
        Dim nodo As XmlNode = solicitud.DocumentElement(nombre)
        Return If(nodo Is Nothing, "", nodo.InnerText.Trim())
    End Function
End Class
