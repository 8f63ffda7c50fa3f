' Handles two loan-client operations on lantano..sp_inf_complemento; both take a jTeller XML
' request and return the same document with status nodes appended by
' jTellerCommon.addJTellerNodes. IngresoDatosClientePrestamo pads blank name, ID and address
' fields with a space. It then either answers at once when the name is blank or sends the merged
' client data with operation 'I'. ConsultaPrestamos sends only the loan number with operation 'C'
' and returns the procedure's message. Each method opens its own connection from the
' ConexionPrestamos setting and closes it in Finally, so they share no state and need no call
' order.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports SybaseClient = Sybase.Data.AseClient
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Web.Services2.Attachments
Imports System.Math
Imports System.Xml
Imports System.Configuration
Imports Microsoft.VisualBasic
Imports UFSUTIL
Imports UFSCOMMON
Imports UFSCOMMUNICATION
Imports UFSPAYCLIENT.util.AHpara
Imports UFSPAYCLIENT.util.AHEncripta
Imports PAYXS_V6.cttran
Imports System.Security.Cryptography
Imports PAYXS_V6.cdc

Public Class wsPrestamos
    


    ''' <summary>
    ''' Saves a loan client's extra details through lantano..sp_inf_complemento with operation 'I'.
    ''' The procedure's return code and message become the status.
    ''' </summary>
    Public Shared Function IngresoDatosClientePrestamo(ByVal jtellerxml As String) As String

        Dim xmlDoc As New XmlDocument
        Dim Connection As New SybaseClient.AseConnection(configurationsettings.appsettings.get("ConexionPrestamos"))
        Dim Command As New SybaseClient.AseCommand
        Dim dr As SybaseClient.AseDataReader
        Dim stringConsulta As String

        ' LoadXml and the padding below run before the Try, so malformed XML or a missing name,
        ' surname, cedula, NIT or address node throws to the caller instead of producing a status
        ' node.
        xmlDoc.LoadXml(jtellerxml)

        Command.Connection = Connection

        Dim nodo As xmlNode
        nodo = xmlDoc.ChildNodes.Item(1)

        ' Each of these eight fields gets a single space when empty or whitespace; the space
        ' survives in the returned XML, although Trim still reads it as empty.
        if Trim(nodo("NOMBRES").InnerXml) = "" then
           nodo("NOMBRES").InnerXml = " "
        end if

        if Trim(nodo("APELLIDOS").InnerXml) = "" then
           nodo("APELLIDOS").InnerXml = " "
        end if

        if Trim(nodo("NO.-DE-CEDULA").InnerXml) = "" then
           nodo("NO.-DE-CEDULA").InnerXml = " "
        end if

        if Trim(nodo("NIT").InnerXml) = "" then
           nodo("NIT").InnerXml = " "
        end if

        if Trim(nodo("DIRECCION-CASA-1").InnerXml) = "" then
           nodo("DIRECCION-CASA-1").InnerXml = " "
        end if

        if Trim(nodo("DIRECCION-CASA-2").InnerXml) = "" then
           nodo("DIRECCION-CASA-2").InnerXml = " "
        end if

        if Trim(nodo("DIRECCION-TRABAJO-1").InnerXml) = "" then
           nodo("DIRECCION-TRABAJO-1").InnerXml = " "
        end if

        if Trim(nodo("DIRECCION-TRABAJO-2").InnerXml) = "" then
           nodo("DIRECCION-TRABAJO-2").InnerXml = " "
        end if

        ' Because Trim(" ") is empty, a request whose NOMBRES was blank takes this branch: it
        ' reports code 0 with "S" and "0" without touching the database, then falls through to the
        ' SECUENCIA stamp.
        If Trim(nodo("NOMBRES").InnerXml) = "" Then
            jTellerCommon.addJTellerNodes(xmlDoc, 0, "", "S", "0")        
        Else


        ' The batch captures the procedure's return code and output message in local variables and
        ' selects them as one row, so the reader below receives both in a single result set.
        stringConsulta = "declare @w_mensaje varchar(50), " & _
               "@w_retorno int " & _
               "select @w_mensaje = '' " & _
               "exec @w_retorno = lantano..sp_inf_complemento " & _
               "@t_trn        = 1131," & _
               "@i_operacion  = 'I'," & _
               "@i_prestamo = @no_prestamo, " & _
               "@i_nombre = @nombre," & _
               "@i_cedula = @no_cedula," & _
               "@i_nit = @no_nit," & _
               "@i_direccion_1 = @direccion1," & _
               "@i_direccion_2 = @direccion2," & _
               "@i_telefono_1 = @telefono1," & _
               "@i_telefono_2 = @telefono2," & _
               "@i_telefono_3 = @telefono3, " & _
               "@i_telefono_4 = @telefono4, " & _
               "@i_login = @login," & _
               "@i_extendida = @extendida,"   & _
               "@o_mensaje = @w_mensaje out select @w_retorno,@w_mensaje"


        Try
            Command.CommandType = CommandType.Text
            Command.CommandText = stringConsulta
            Command.Parameters.Add("ReturnValue", SybaseClient.AseDbType.SmallInt)
            Command.Parameters("ReturnValue").Direction = ParameterDirection.ReturnValue

            Command.Parameters.Add("@no_prestamo", SybaseClient.AseDbType.VarChar)
            Command.Parameters("@no_prestamo").Value = Trim(nodo("QN10-NO.-DE-PRESTAMO").InnerXml)

            Command.Parameters.Add("@nombre", SybaseClient.AseDbType.VarChar)
            ' Parts are trimmed and joined with one space, so NOMBRES "ANA" and APELLIDOS "LOPEZ"
            ' give "ANA LOPEZ", while a blank surname gives "ANA " with a trailing space.
            Command.Parameters("@nombre").Value = Trim(nodo("NOMBRES").InnerXml) & " " &    _
                                                  Trim(nodo("APELLIDOS").InnerXml)


            Command.Parameters.Add("@no_cedula", SybaseClient.AseDbType.VarChar)
            Command.Parameters("@no_cedula").Value = Trim(nodo("NO.-DE-CEDULA").InnerXml)

            Command.Parameters.Add("@no_nit", SybaseClient.AseDbType.VarChar)
            Command.Parameters("@no_nit").Value = Trim(nodo("NIT").InnerXml)

            Command.Parameters.Add("@direccion1", SybaseClient.AseDbType.VarChar)
            Command.Parameters("@direccion1").Value = Trim(nodo("DIRECCION-CASA-1").InnerXml) & " " & _
                                                      Trim(nodo("DIRECCION-CASA-2").InnerXml)

            Command.Parameters.Add("@direccion2", SybaseClient.AseDbType.VarChar)
            Command.Parameters("@direccion2").Value = Trim(nodo("DIRECCION-TRABAJO-1").InnerXml) & " " &  _
                                                      Trim(nodo("DIRECCION-TRABAJO-2").InnerXml)

            Command.Parameters.Add("@telefono1", SybaseClient.AseDbType.VarChar)
            ' The phone and CEDULA-EXTENDIDA-EN nodes are not padded; since they are read inside
            ' the Try, a missing one ends in the Catch as code 1 with the exception message.
            Command.Parameters("@telefono1").Value = Trim(nodo("TELEFONO-1").InnerXml)

            Command.Parameters.Add("@telefono2", SybaseClient.AseDbType.VarChar)
            Command.Parameters("@telefono2").Value = Trim(nodo("TELEFONO-2").InnerXml)

            Command.Parameters.Add("@telefono3", SybaseClient.AseDbType.VarChar)
            Command.Parameters("@telefono3").Value = Trim(nodo("TELEFONO-3").InnerXml)

            Command.Parameters.Add("@telefono4", SybaseClient.AseDbType.VarChar)
            Command.Parameters("@telefono4").Value = Trim(nodo("TELEFONO-4").InnerXml)

            Command.Parameters.Add("@login", SybaseClient.AseDbType.VarChar)
            ' The login comes from the cajero attribute of the same root node; if the attribute is
            ' absent the lookup yields Nothing and the read throws into the Catch.
            Command.Parameters("@login").Value = xmlDoc.ChildNodes(1).Attributes("cajero").InnerText 

            Command.Parameters.Add("@extendida", SybaseClient.AseDbType.VarChar)
            Command.Parameters("@extendida").Value = Trim(nodo("CEDULA-EXTENDIDA-EN").InnerXml)
            Connection.Open()
            Command.Connection = Connection

            dr = Command.ExecuteReader()
            ' Only the first row is read: column 0 is @w_retorno and column 1 is @w_mensaje.
            dr.Read()
            ' On a zero return the message goes in the last argument with "S"; otherwise the
            ' return code and message go in the second and third arguments with "N".
            If dr.Item(0) = "0" Then
                jTellerCommon.addJTellerNodes(xmlDoc, "0", "", "S", dr.Item(1))
            Else
                jTellerCommon.addJTellerNodes(xmlDoc, dr.Item(0), dr.Item(1), "N", "0")
            End If

            ' The Finally block still runs after this Return, disposing the command and reader and
            ' closing the connection.
            Return xmlDoc.OuterXml
        Catch ex As Exception
            jTellerCommon.addJTellerNodes(xmlDoc, 1, ex.Message, "N", "0")
            Return xmlDoc.OuterXml
        Finally
            Command.Dispose()
            ' dr is Nothing when the failure happens before ExecuteReader, such as a missing node
            ' or a failed Open.
            If Not dr Is Nothing Then dr.Dispose()
            Connection.Close()
            Connection = Nothing
        End Try 
        End If
        ' Reached only on the blank-name path. "HH" is the 24-hour hour, so 14:05:09 is written as
        ' 140509.
        nodo("SECUENCIA").InnerXml = Now().ToString("yyyyMMddHHmmss")
        Return xmlDoc.OuterXml

    End Function


    ''' <summary>
    ''' Looks up loan-client data through lantano..sp_inf_complemento with operation 'C' and returns
    ''' the request with the procedure's output message as the status payload.
    ''' </summary>
    Public Shared Function ConsultaPrestamos(ByVal jtellerxml As String) As String

        Dim xmlDoc As New XmlDocument
        Dim Connection As New SybaseClient.AseConnection(configurationsettings.appsettings.get("ConexionPrestamos"))
        Dim Command As New SybaseClient.AseCommand

        Dim Resultado As String
        Dim stringConsulta As String
        Dim NoPrestamo As String

        xmlDoc.LoadXml(jtellerxml)

        Command.Connection = Connection

        Dim nodo As xmlNode
        nodo = xmlDoc.ChildNodes.Item(1)

        NoPrestamo = Trim(nodo("QN10-NO.-DE-PRESTAMO").InnerXml)
        ' Unlike the insert batch, this one drops the procedure's return code and selects only the
        ' message.
        stringConsulta = "declare @w_mensaje varchar(50) " & _
                 "select @w_mensaje = '' " & _
                 "exec lantano..sp_inf_complemento " & _
                 "@t_trn        = 1131," & _
                 "@i_operacion  = 'C'," & _
                 "@i_prestamo = @no_prestamo, " & _
                 "@o_mensaje = @w_mensaje out select @w_mensaje"

        Try
            Command.CommandType = CommandType.Text
            Command.CommandText = stringConsulta
            Command.Parameters.Add("@no_prestamo", SybaseClient.AseDbType.VarChar)
            Command.Parameters("@no_prestamo").Value = NoPrestamo

            Connection.Open()
            Command.Connection = Connection 
         
            ' ExecuteScalar yields the first column of the first row of the first result set,
            ' which is the selected @w_mensaje when the procedure returns no rows of its own.
            Resultado = CStr(Command.ExecuteScalar)
            ' Success is reported whenever the batch runs without an exception, whatever text the
            ' message holds.
            jTellerCommon.addJTellerNodes(xmlDoc, 0, "", "S", Resultado)

            Return xmlDoc.OuterXml
        Catch ex As Exception
            jTellerCommon.addJTellerNodes(xmlDoc, 1, ex.Message, "N", "0")
            Return xmlDoc.OuterXml
        Finally
            Command.Dispose()
            Connection.Close()
            Connection = Nothing
        End Try
    End Function

End Class
