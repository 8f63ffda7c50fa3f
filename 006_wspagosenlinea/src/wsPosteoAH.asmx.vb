' Updates a savings passbook from a jTeller XML request. It reads the account, passbook number,
' control number, previous balance and next free line from the request, then runs
' cob_ahorros..sp_ah_actualiza_ws as a query or a payment. The returned credit and debit texts are
' written back into the same document's LINEA nodes. Status nodes are then appended through
' jTellerCommon.addJTellerNodes, and the whole document is returned as text. Exceptions raised
' inside the Try, including parse and conversion errors, become a code "1" status instead of
' propagating.
Option Strict On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Configuration

Imports UFSUTIL
Imports UFSCOMMON
Imports UFSCOMMUNICATION

Imports Sybase.Data.AseClient 
Imports System.Data

Public Class wsPosteoAH


    Public Shared Function VerificaPosteos (ByVal jtellerxml As String, ByVal Tipo as String) As String

        Dim xmlDoc As New XmlDocument
        Dim SigLinea as int32
        Dim sdeb, scrd as String

        Dim Command As Sybase.Data.AseClient.AseCommand
        Dim conn As Sybase.Data.AseClient.AseConnection
        Dim nrolibreta as int32
        Dim rc as int32

        Dim cuenta        as String
        Dim nroctrl, Registro, X as int32
        Dim saldo_libreta as Double

        Dim o_mensaje as string
        Dim o_credito as string
        Dim o_debito as string
        Dim o_mcredito as string
        Dim o_mdebito as string
        Dim i_operacion as string 
        sdeb = "LINEA"
        scrd = "LINEA"
        o_mensaje = ""
        o_credito = ""
        o_debito  = ""
        o_mcredito  = ""
        o_mdebito  = ""
        i_operacion = ""

        Try
            ' Any Tipo other than "Consulta" or "Pago" leaves i_operacion empty, and that empty
            ' string is still passed to the procedure as @i_operacion.
            Select Case Tipo
               Case "Consulta"
                  i_operacion = "C"
               Case "Pago"
                  i_operacion = "P"
            End Select

            xmlDoc.LoadXml(jtellerxml)

            Dim nodo As xmlNode
            ' Item(1) is the document's second child node; when the text starts with an XML
            ' declaration, that is the root element holding the QN and LINEA fields.
            nodo = xmlDoc.ChildNodes.Item(1)

            cuenta        = nodo("QN10-NO.-DE-CUENTA").InnerXml
            ' CInt and CDbl throw on non-numeric text, which lands in the Catch and comes back as
            ' a code "1" status carrying the conversion message.
            nrolibreta    = CInt( nodo("QN10-NO.-DE-LIBRETA").InnerXml )
            nroctrl       = CInt( nodo("QN04-NO.-DE-CONTROL").InnerXml)
            saldo_libreta = cDbl( nodo("QN11-SALDO-ANTERIOR").InnerXml )
            SigLinea      = CInt( nodo("QN02-NO.-DE-LINEA").InnerXml )

            conn = New AseConnection (configurationsettings.appsettings.get("ConexionCobCuenta"))

            command = New AseCommand("cob_ahorros..sp_ah_actualiza_ws", conn)

            Conn.Open() 
	     
            command.CommandType = CommandType.StoredProcedure
            command.CommandType = CommandType.StoredProcedure
            command.Parameters.Clear()
			 
            ' The return value is added first so that Parameters(0), read after execution, holds
            ' the procedure's return code.
            command.Parameters.Add(new AseParameter("@RETURN_VALUE", AseDbType.Integer ))
            command.Parameters("@RETURN_VALUE").Direction = ParameterDirection.ReturnValue

            command.Parameters.Add("@i_cuenta", cuenta )
            command.Parameters.Add("@i_nctrl" , nroctrl )
            command.Parameters.Add("@i_saldo_libreta", saldo_libreta )
            command.Parameters.Add("@i_num_libreta", nrolibreta )
            command.Parameters.Add("@i_operacion", i_operacion )
            command.Parameters.Add(new AseParameter("@o_mensaje", AseDbType.VarChar,40 ) ) 
            command.Parameters("@o_mensaje").Direction = ParameterDirection.Output
            command.Parameters.Add(new AseParameter("@o_credito", AseDbType.VarChar,50 ) ) 
            command.Parameters("@o_credito").Direction = ParameterDirection.Output
            command.Parameters.Add(new AseParameter("@o_debito", AseDbType.VarChar,50 ) ) 
            command.Parameters("@o_debito").Direction  = ParameterDirection.Output
            command.Parameters.Add(new AseParameter("@o_mcredito", AseDbType.VarChar,50 ) ) 
            command.Parameters("@o_mcredito").Direction = ParameterDirection.Output
            command.Parameters.Add(new AseParameter("@o_mdebito", AseDbType.VarChar,50 ) ) 
            command.Parameters("@o_mdebito").Direction  = ParameterDirection.Output

            rc = command.ExecuteNonQuery

            x = CInt( command.Parameters(0).Value)

            ' A NULL output keeps its empty-string default, so a NULL message counts as success in
            ' the check below.
            If Not IsDBNull(command.Parameters("@o_mensaje").Value) Then
                  o_mensaje     = CType( command.Parameters("@o_mensaje").Value, String)
            End If
            If Not IsDBNull(command.Parameters("@o_credito").Value) Then
                  o_credito     = CType( command.Parameters("@o_credito").Value, String)
            End If
            If Not IsDBNull(command.Parameters("@o_debito").Value) Then
                  o_debito      = CType( command.Parameters("@o_debito").Value, String)
            End If
            If Not IsDBNull(command.Parameters("@o_mcredito").Value) Then
                  o_mcredito    = CType( command.Parameters("@o_mcredito").Value, String)
            End If
            If Not IsDBNull(command.Parameters("@o_mdebito").Value) Then
                  o_mdebito     = CType( command.Parameters("@o_mdebito").Value, String)
            End If

            ' All 35 pairs of LINEA and LINEA1_ nodes are blanked before the outcome is known, so
            ' even an error reply returns a cleared passbook; a missing node makes nodo(...)
            ' Nothing and the assignment throws into the Catch.
            For Registro = 1 To 35
                 sdeb = String.Format("LINEA{0}",Registro) 
                 scrd = String.Format("LINEA1_{0}",Registro) 
                 nodo(sdeb).InnerXml = " "
                 nodo(scrd).InnerXml = " "
            Next

            ' Success needs both a zero return code and an empty message; a non-zero code with an
            ' empty message still reports failure, carrying that empty message.
            If x = 0 And o_mensaje = "" Then
                ' Two consecutive lines are written, so the next line must be below 35: with
                ' SigLinea 34 the credit goes to LINEA34 and the debit to LINEA35, while 35 would
                ' need a LINEA36 that the loop never clears.
                If SigLinea < 35 Then
                      sdeb = String.Format("LINEA{0}",SigLinea) 
                      scrd = String.Format("LINEA{0}",SigLinea+1)
                      nodo(sdeb).InnerXml = o_credito
                      nodo(scrd).InnerXml = o_debito
                      sdeb = String.Format("LINEA1_{0}",SigLinea) 
                      scrd = String.Format("LINEA1_{0}",SigLinea+1)
                      ' The LINEA1_ nodes with the same two numbers take the o_mcredito and
                      ' o_mdebito outputs, keeping them aligned with the LINEA texts above.
                      nodo(sdeb).InnerXml = o_mcredito
                      nodo(scrd).InnerXml = o_mdebito

                      jTellerCommon.addJTellerNodes(xmlDoc, "0", "0", "S","0" )       
                else
                      jTellerCommon.addJTellerNodes(xmlDoc,"1","DEBE CREAR UNA NUEVA LIBRETA PARA ACTUALIZACION","N", "*") 
                end If
            else
                jTellerCommon.addJTellerNodes(xmlDoc,"1",o_mensaje,"N", "*") 
            end If

        Catch ex As Exception
            jTellerCommon.addJTellerNodes(xmlDoc,"1",ex.Message,"N", "*")
        Finally
            ' conn is still Nothing when the failure happens before the connection is created,
            ' such as malformed XML or a missing field.
            If Not conn Is Nothing Then conn.Close()
        End Try

     Return xmlDoc.OuterXml

    End Function
End Class
