Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Sybase.Data.AseClient
Imports System.ComponentModel
Imports System.Configuration
Imports System.Web
Imports System.Web.Services
Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Xml
Imports System.Text
''' <summary>
''' Connects teller and online channels to a remote processor reached over TCP, covering card
''' payments, payment reversals, cash advances and their reversals. It records each outcome through
''' SQL Server stored procedures and reads balances from a Sybase ASE database.
''' WSInterfazTarjetaVISALanrorio takes a teller XML document through balance lookup, payment
''' posting or reversal, chosen by the document's VALIDACION and SECUENCIA nodes, and returns the
''' changed document. The socket web methods check a license, build a fixed-layout ASCII message,
''' exchange it through the one TcpClient held by the nested Sockets class, then record the
''' processor's answer in the database. GetSaldos supplies name, balance and a one-letter type that
''' payment and reversal records prefix to the document number.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://www.cobiscorp.com/wspagosenlinea/")> _
Public Class wsVISALanrorio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Shared by every request in the process; each new service instance replaces the connections
    ''' that earlier instances stored here.
    ''' </summary>
    Private Shared BDDConexion As SqlConnection
    Private Shared SybConexion As AseConnection
#Region " Overrides "
    ''' <summary>
    ''' Opens both configured databases as soon as an instance is built, so a missing setting or an
    ''' unreachable server makes construction throw before any web method runs.
    ''' </summary>
    Sub New()
        BDDConexion = New SqlConnection(ConfigurationSettings.AppSettings.Get("SqlVISALanrorio"))
        BDDConexion.Open()

        SybConexion = New AseConnection(ConfigurationSettings.AppSettings.Get("SybaseVISALanrorio"))
        SybConexion.Open()
    End Sub
#End Region

    ''' <summary>
    ''' The document carries its own state between calls. VALIDACION empty with SECUENCIA "0" looks
    ''' up the balance, VALIDACION "S" with SECUENCIA "0" posts the payment and writes an
    ''' authorization into SECUENCIA, and VALIDACION "S" with that nonzero SECUENCIA reverses it. A
    ''' named child node that is missing makes its indexer return Nothing, and the read throws.
    ''' </summary>
    Public Shared Function WSInterfazTarjetaVISALanrorio(ByVal jtellerxml As String, ByVal moneda As VMoneda, ByVal tipopago As TipoTransaccion) As String
        Dim ChequeE, ChequeL, ChequeP, Efectivo, Resultado As String
        Dim MonedaSyb As Byte
        Dim SybDR As AseDataReader
        Dim Agencia, Cajero As String
        Dim doc As New XmlDocument
        doc.LoadXml(jtellerxml)
        Dim Boleta As String
        Dim Datos As DatosRespuesta
        Dim Tarjeta, Valor As String
        ' Index 1 is the second top-level child, which has to be the request element carrying the
        ' agencia and cajero attributes and all the named nodes read below.
        Dim nodo As XmlNode = doc.ChildNodes.Item(1)

        Agencia = doc.ChildNodes(1).Attributes("agencia").InnerText
        ' Only the first four characters of the cajero attribute are kept, so "ABCDEF" becomes
        ' "ABCD".
        Cajero = Mid(doc.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)
        Tarjeta = Trim(nodo("QN16-NO.-DE-RECIBO-TARJETA").InnerXml)
        Boleta = Trim(nodo("NO.-DE-BOLETA").InnerXml)
        ' The four tender amounts are read only for payments; for any other transaction type they
        ' stay Nothing.
        If tipopago = TipoTransaccion.pago Then
            Efectivo = Trim(nodo("EFECTIVO").InnerXml)
            ChequeP = Trim(nodo("CHEQUE-PROPIO").InnerXml)
            ChequeL = Trim(nodo("CHEQUES-O-BANCOS").InnerXml)
            ChequeE = Trim(nodo("CHEQUES-DEL-EXTERIOR").InnerXml)
        End If
        Valor = Trim(nodo("QN10-VALOR").InnerXml)

        Dim Mensaje As String
        Dim SybCmd As AseCommand
        Dim conn As AseConnection
        Dim simbolo, strSQL As String

        ' Lookup stage. VALIDACION is compared here without Trim, unlike the later stages, so
        ' whitespace in it makes this branch skip.
        If nodo("VALIDACION").InnerXml = "" And nodo("SECUENCIA").InnerXml = "0" Then
            Datos = GetSaldos(Tarjeta, moneda)
            If Datos.Codigo = 0 Then
                If tipopago = TipoTransaccion.pago Then
                    ' For payments the balance found is written back as the previous balance
                    ' before any posting happens.
                    nodo("QN11-SALDO-ANTERIOR").InnerXml = CStr(Datos.Saldo_Actual)
                End If
                conn = New AseConnection
                ' Maps the currency enum to the 0 or 1 that sp_casa_cobrows expects; any other
                ' enum value leaves MonedaSyb at its default of 0.
                If moneda = VMoneda.Quetzales Then
                    MonedaSyb = 0
                ElseIf moneda = VMoneda.Dolares Then
                    MonedaSyb = 1
                End If
                ' The currency byte is concatenated into the batch text, while the number is bound
                ' through the @i_numero_prestamo parameter. The final select returns the six
                ' output messages as a single row.
                strSQL = "declare @o_mensaje1 varchar(40), @o_mensaje2 varchar(40), @o_mensaje3 varchar(40), @o_mensaje4 varchar(40), @o_mensaje5 varchar(40), @o_mensaje6 varchar(40)" & vbCrLf & _
                "exec sp_casa_cobrows " & vbCrLf & _
                "@i_moneda= " & CStr(MonedaSyb) & "," & vbCrLf & _
                "@i_prestamo = @i_numero_prestamo," & vbCrLf & _
                " @o_mensaje1=@o_mensaje1 out, @o_mensaje2=@o_mensaje2 out, @o_mensaje3=@o_mensaje3 out, @o_mensaje4=@o_mensaje4 out, @o_mensaje5=@o_mensaje5 out, @o_mensaje6=@o_mensaje6 out" & vbCrLf & _
                "select @o_mensaje1, @o_mensaje2, @o_mensaje3, @o_mensaje4,   @o_mensaje5, @o_mensaje6"
                conn = GetSybaseConnection()
                SybCmd = New AseCommand(strSQL, conn)
                SybCmd.CommandType = CommandType.Text
                ' Pads the number to ten digits with leading zeros, so "12345" becomes
                ' "0000012345".
                SybCmd.Parameters.Add("@i_numero_prestamo", nodo("QN16-NO.-DE-RECIBO-TARJETA").InnerXml.Trim().PadLeft(10, "0"c))
                Try
                    ' GetSybaseConnection returns an unopened connection, so it is opened here
                    ' inside the Try so that its failure reaches the Catch.
                    conn.Open()
                    SybDR = SybCmd.ExecuteReader()
                    ' Only the first row is read and the result of Read isn't checked; with no row
                    ' the column reads throw and the Catch rethrows.
                    SybDR.Read()
                    ' Setting InnerXml parses the value as markup, and a bare ampersand would make
                    ' that parse throw, so every "&" becomes "Y" before assignment.
                    nodo("MENSAJE1").InnerXml = Convert.ToString(SybDR(0)).Replace("&", "Y")
                    nodo("MENSAJE2").InnerXml = Convert.ToString(SybDR(1)).Replace("&", "Y")
                    nodo("MENSAJE3").InnerXml = Convert.ToString(SybDR(2)).Replace("&", "Y")
                    nodo("MENSAJE4").InnerXml = Convert.ToString(SybDR(3)).Replace("&", "Y")
                    nodo("MENSAJE5").InnerXml = Convert.ToString(SybDR(4)).Replace("&", "Y")
                    nodo("MENSAJE6").InnerXml = Convert.ToString(SybDR(5)).Replace("&", "Y")
                Catch ex As Exception
                    Throw New Exception(ex.Message + "::" + ex.StackTrace)
                Finally
                    SybDR.Dispose()
                    conn.Dispose()
                End Try
                ' Any currency other than Quetzales gets the "$. " prefix.
                If moneda = VMoneda.Quetzales Then
                    simbolo = "Q. "
                Else
                    simbolo = "$. "
                End If
                Mensaje = "Tarjeta: " + Tarjeta + vbCrLf
                Mensaje = Mensaje + "Cliente: " + Datos.Atributo + vbCrLf
                If tipopago = TipoTransaccion.pago Then
                    ' The n format applies the current culture's separators with two decimals, so
                    ' 1234.5 shows as "1,234.50" under an en-US culture.
                    Mensaje = Mensaje + "Saldo Actual: " + simbolo + String.Format("{0:n}", Datos.Saldo_Actual)
                End If
                ' Code "0" and flag "S" with the summary text mark the lookup as accepted.
                jTellerCommon.addJTellerNodes(doc, "0", "", "S", Mensaje)
            Else
                ' Lookup failed: Atributo holds either "NO EXISTE EL CLIENTE" or the database
                ' error text from GetSaldos.
                jTellerCommon.addJTellerNodes(doc, "1", Datos.Atributo, "N", "0")
            End If
            Return doc.OuterXml
        End If

        Dim NoAuto As Object
        Dim Pago, Reverso As DatosRespuesta

        ' Posting stage: a trimmed VALIDACION of "S" while SECUENCIA is still "0".
        If Trim(nodo("VALIDACION").InnerXml) = "S" And nodo("SECUENCIA").InnerXml = "0" Then
            ' Appending a space gives every message element text content, so even one that was
            ' empty now holds a single space.
            nodo("MENSAJE1").InnerXml &= " "
            nodo("MENSAJE2").InnerXml &= " "
            nodo("MENSAJE3").InnerXml &= " "
            nodo("MENSAJE4").InnerXml &= " "
            nodo("MENSAJE5").InnerXml &= " "
            nodo("MENSAJE6").InnerXml &= " "
            ' The balance is queried again instead of read from the document, so the limit check
            ' uses the stored balance at posting time.
            Datos = GetSaldos(Tarjeta, moneda)
            ' Rejects when the total tender is above the balance. For example, 100 cash plus 50
            ' own cheque against a balance of 120 gives 150 > 120, which is rejected; a total
            ' equal to the balance passes.
            If CDbl(Efectivo) + CDbl(ChequeP) + CDbl(ChequeL) + CDbl(ChequeE) > Datos.Saldo_Actual Then
                InsertaLog("PAGO RECHAZADO", "PAGO EXCEDE SALDO TOTAL")
                jTellerCommon.addJTellerNodes(doc, "1", "PAGO NO ACEPTADO POR EXCEDER SALDO TOTAL", "N", "0")
                Return doc.OuterXml
            End If
            ' The authorization is the current time as HHmmss, so 14:05:09 gives "140509"; two
            ' postings in the same second get the same value.
            NoAuto = Now.ToString("HHmmss")
            Pago = InsertaPago(moneda, VMedio.Cajas, Tarjeta, Boleta, CDbl(Efectivo), CDbl(ChequeP), CDbl(ChequeL), CDbl(ChequeE), CInt(Agencia), Cajero, CStr(NoAuto), "A")
            If Pago.Codigo = 0 Then
                ' Writing the authorization into SECUENCIA means the next call with VALIDACION "S"
                ' takes the reversal branch.
                nodo("SECUENCIA").InnerXml = CStr(NoAuto)
                jTellerCommon.addJTellerNodes(doc, "0", "", "S", "0")
            Else
                InsertaLog("PAGO RECHAZADO", CStr(Pago.Codigo))
                jTellerCommon.addJTellerNodes(doc, "1", "PAGO NO ACEPTADO", "N", "0")
            End If
            Return doc.OuterXml
        End If

        ' Reversal stage: VALIDACION "S" with any SECUENCIA other than "0" reverses the amount
        ' held in QN10-VALOR.
        If Trim(nodo("VALIDACION").InnerXml) = "S" And Not (nodo("SECUENCIA").InnerXml = "0") Then
            nodo("MENSAJE1").InnerXml &= " "
            nodo("MENSAJE2").InnerXml &= " "
            nodo("MENSAJE3").InnerXml &= " "
            nodo("MENSAJE4").InnerXml &= " "
            nodo("MENSAJE5").InnerXml &= " "
            nodo("MENSAJE6").InnerXml &= " "
            ' CDbl throws on non-numeric QN10-VALOR text, and nothing in this function catches it.
            Reverso = ReversaPago(moneda, Tarjeta, Boleta, CDbl(Valor))
            If Reverso.Codigo = 0 Then
                jTellerCommon.addJTellerNodes(doc, "0", "", "S", "0")
            Else
                jTellerCommon.addJTellerNodes(doc, "1", "REVERSO NO ACEPTADO", "N", "0")
            End If
            Return doc.OuterXml
        End If

        ' Reached only when VALIDACION and SECUENCIA match none of the three stages above.
        Return Resultado
    End Function

    ''' <summary>
    ''' Returns a new unopened connection on each call; every caller opens it through its command's
    ''' Connection.
    ''' </summary>
    Private Shared Function GetSQLConnection() As SqlConnection
        Return New SqlConnection(ConfigurationSettings.AppSettings.Get("SqlVISALanrorio"))
    End Function

    Private Shared Function GetSybaseConnection() As AseConnection
        Return New AseConnection(ConfigurationSettings.AppSettings.Get("SybaseVISALanrorio"))
    End Function

    ''' <summary>
    ''' Records a payment through sp_PagoVisa and reports the procedure's return value. Callers pass
    ''' Estado as "A" (accepted), "M" (mixed tender), "N" (refused), "Z" (code 272) or "D" (no
    ''' connection).
    ''' </summary>
    Private Shared Function InsertaPago(ByVal Moneda As VMoneda, ByVal Medio As VMedio, ByVal tarjeta As String, _
                                        ByVal Documento As String, ByVal Efectivo As Double, ByVal ChequeP As Double, _
                                        ByVal ChequeL As Double, ByVal ChequeE As Double, ByVal Agencia As Integer, _
                                        ByVal Usuario As String, ByVal NoAuto As String, Optional ByVal Estado As String = "A") As DatosRespuesta

        Dim Respuesta As New DatosRespuesta

        ' Prefixes the document with the type letter from GetSaldos. A card found in the card
        ' table turns "10000000000000123" into "T10000000000000123". When the lookup fails, the
        ' prefix is the not-found or error text instead.
        Documento = GetSaldos(tarjeta, Moneda).Atributo.Trim() + Documento

        Dim SQLCmd As SqlClient.SqlCommand
        Try


            SQLCmd = New SqlClient.SqlCommand("sp_PagoVisa", GetSQLConnection)
            SQLCmd.CommandType = CommandType.StoredProcedure
            SQLCmd.Connection.Open()
            ' The procedure's RETURN value comes back through this ReturnValue parameter once
            ' ExecuteNonQuery has run.
            Dim RC As New SqlParameter("@RC", Data.SqlDbType.BigInt)
            RC.Direction = ParameterDirection.ReturnValue
            SQLCmd.Parameters.Clear()
            SQLCmd.Parameters.Add(RC)
            SQLCmd.Parameters.Add(New SqlParameter("@iMoneda", Moneda))
            SQLCmd.Parameters.Add(New SqlParameter("@iMedio", Medio))
            SQLCmd.Parameters.Add(New SqlParameter("@iTarjeta", tarjeta))
            SQLCmd.Parameters.Add(New SqlParameter("@iDocumento", Documento))
            SQLCmd.Parameters.Add(New SqlParameter("@iAgencia", Agencia))
            SQLCmd.Parameters.Add(New SqlParameter("@iUsuario", Usuario))
            SQLCmd.Parameters.Add(New SqlParameter("@iEfectivo", Efectivo))
            SQLCmd.Parameters.Add(New SqlParameter("@iChequeP", ChequeP))
            SQLCmd.Parameters.Add(New SqlParameter("@iChequeL", ChequeL))
            SQLCmd.Parameters.Add(New SqlParameter("@iChequeE", ChequeE))
            SQLCmd.Parameters.Add(New SqlParameter("@iEstado", Estado))
            SQLCmd.Parameters.Add(New SqlParameter("@iNoAuto", NoAuto))
            SQLCmd.ExecuteNonQuery()
            ' Codigo is the procedure's return value, and callers treat 0 as success.
            Respuesta.Codigo = CInt(RC.Value)

            ' This text is set whatever the return code was, so only Codigo tells success from
            ' failure.
            Respuesta.Atributo = "Pago Aceptado"
        Catch exr As SqlException
            Respuesta.Codigo = exr.Number
            Respuesta.Atributo = exr.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            SQLCmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Reverses a recorded payment through sp_RevPagoVisa. It finds the payment by document,
    ''' amount, card and currency, using the same type-prefixed document number that InsertaPago
    ''' stored.
    ''' </summary>
    Private Shared Function ReversaPago(ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Documento As String, ByVal Monto As Double) As DatosRespuesta
        Dim Respuesta As New DatosRespuesta
        Dim SQLCmd As SqlClient.SqlCommand
        Dim Datos As New DatosRespuesta

        Datos = GetSaldos(Tarjeta, Moneda)
        ' Applies the same prefix rule as InsertaPago, so both procedures see an identical
        ' document number for one payment.
        Documento = Datos.Atributo.Trim() + Documento
        Try

            SQLCmd = New SqlClient.SqlCommand("sp_RevPagoVisa", GetSQLConnection)
            SQLCmd.CommandType = CommandType.StoredProcedure
            SQLCmd.Connection.Open()
            Dim RC As New SqlParameter("@RC", Data.SqlDbType.BigInt)
            RC.Direction = ParameterDirection.ReturnValue
            SQLCmd.Parameters.Clear()
            SQLCmd.Parameters.Add(RC)
            SQLCmd.Parameters.Add(New SqlParameter("@iDocumento", Documento))
            SQLCmd.Parameters.Add(New SqlParameter("@iMonto", Monto))
            SQLCmd.Parameters.Add(New SqlParameter("@iTarjeta", Tarjeta))
            SQLCmd.Parameters.Add(New SqlParameter("@iMoneda", Moneda))
            SQLCmd.ExecuteNonQuery()
            Respuesta.Codigo = CInt(RC.Value)

            Respuesta.Atributo = "Pago Reversado"

        Catch exr As SqlException
            Respuesta.Codigo = exr.Number
            Respuesta.Atributo = exr.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            SQLCmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Records a cash withdrawal through sp_RetiroVisa when Tipo is 1, and an extra-financing
    ''' through sp_RetiroEVisa for any other Tipo. It uses the same return-code and exception
    ''' handling as InsertaPago.
    ''' </summary>
    Private Shared Function Inserta_Retiro_Extra(ByVal Tipo As Integer, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Documento As String, ByVal Monto As Double, _
                                         ByVal NoDoc As String, ByVal Agencia As Integer, ByVal Usuario As String, ByVal NoAuto As String, Optional ByVal Plazo As Integer = 3, Optional ByVal Estado As String = "A") As DatosRespuesta
        Dim Respuesta As New DatosRespuesta
        Dim SQLCmd As SqlClient.SqlCommand
        Try

            ' Any Tipo other than 1 selects sp_RetiroEVisa.
            If Tipo = 1 Then SQLCmd = New SqlClient.SqlCommand("sp_RetiroVisa", GetSQLConnection) Else SQLCmd = New SqlClient.SqlCommand("sp_RetiroEVisa", GetSQLConnection)
            SQLCmd.CommandType = CommandType.StoredProcedure
            SQLCmd.Connection.Open()
            Dim RC As New SqlParameter("@RC", Data.SqlDbType.BigInt)
            RC.Direction = ParameterDirection.ReturnValue
            SQLCmd.Parameters.Clear()
            SQLCmd.Parameters.Add(RC)
            SQLCmd.Parameters.Add(New SqlParameter("@iMoneda", Moneda))
            ' Medio is fixed at 1, the value of VMedio.Cajas.
            SQLCmd.Parameters.Add(New SqlParameter("@iMedio", 1))
            SQLCmd.Parameters.Add(New SqlParameter("@iTarjeta", Tarjeta))
            SQLCmd.Parameters.Add(New SqlParameter("@iDocumento", Documento))
            SQLCmd.Parameters.Add(New SqlParameter("@iAgencia", Agencia))
            SQLCmd.Parameters.Add(New SqlParameter("@iUsuario", Usuario))
            ' The term is sent only for Tipo 2, so Tipo 3 calls the same procedure without
            ' @iPlazo.
            If Tipo = 2 Then SQLCmd.Parameters.Add(New SqlParameter("@iPlazo", Plazo))
            SQLCmd.Parameters.Add(New SqlParameter("@iMonto", Monto))
            SQLCmd.Parameters.Add(New SqlParameter("@iEstado", Estado))
            SQLCmd.Parameters.Add(New SqlParameter("@iNoAuto", NoAuto))
            SQLCmd.ExecuteNonQuery()
            Respuesta.Codigo = CInt(RC.Value)

            ' The message depends only on Tipo, not on the return code.
            Respuesta.Atributo = IIf(Tipo = 1, "Retiro Aceptado", "Extrafinanciamiento Aceptado")
        Catch exr As SqlException
            Respuesta.Codigo = exr.Number
            Respuesta.Atributo = exr.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            SQLCmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Reversal counterpart of Inserta_Retiro_Extra. Tipo 1 calls sp_RevRetiroVisa and any other
    ''' Tipo calls sp_RevRetiroEVisa, identified by document, amount, card and currency.
    ''' </summary>
    Private Shared Function ReversaRetiroExtra(ByVal Tipo As Integer, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Documento As String, ByVal Monto As Double) As DatosRespuesta
        Dim Respuesta As New DatosRespuesta
        Dim SQLCmd As SqlClient.SqlCommand
        Try

            If Tipo = 1 Then SQLCmd = New SqlClient.SqlCommand("sp_RevRetiroVisa", GetSQLConnection) Else SQLCmd = New SqlClient.SqlCommand("sp_RevRetiroEVisa", GetSQLConnection)
            SQLCmd.CommandType = CommandType.StoredProcedure
            SQLCmd.Connection.Open()
            Dim RC As New SqlParameter("@RC", Data.SqlDbType.BigInt)
            RC.Direction = ParameterDirection.ReturnValue
            SQLCmd.Parameters.Clear()
            SQLCmd.Parameters.Add(RC)
            SQLCmd.Parameters.Add(New SqlParameter("@iDocumento", Documento))
            SQLCmd.Parameters.Add(New SqlParameter("@iMonto", Monto))
            SQLCmd.Parameters.Add(New SqlParameter("@iTarjeta", Tarjeta))
            SQLCmd.Parameters.Add(New SqlParameter("@iMoneda", Moneda))
            SQLCmd.ExecuteNonQuery()
            Respuesta.Codigo = CInt(RC.Value)

            Respuesta.Atributo = IIf(Tipo = 1, "Pago Reversado", "Extra Reversado")
        Catch exr As SqlException
            Respuesta.Codigo = exr.Number
            Respuesta.Atributo = exr.Message
        Catch ex As Exception
            Respuesta.Codigo = 700
            Respuesta.Atributo = ex.Message
        Finally
            SQLCmd = Nothing
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Counts matches for the license key with fc_GetLicenseCount. Zero matches or any exception
    ''' yields False, and each socket web method then answers with code 1000.
    ''' </summary>
    Private Shared Function GetLicense(ByVal License As String) As Boolean
        Dim SQLCmd As SqlClient.SqlCommand
        Try
            SQLCmd = New SqlClient.SqlCommand("SELECT dbo.fc_GetLicenseCount(@License)", GetSQLConnection)
            SQLCmd.Connection.Open()
            SQLCmd.Parameters.Clear()
            SQLCmd.Parameters.Add(New SqlParameter("@License", License))
            If CInt(SQLCmd.ExecuteScalar()) = 0 Then
                GetLicense = False
            Else
                GetLicense = True
            End If
        Catch ex As Exception
            GetLicense = False
        End Try
        SQLCmd = Nothing
    End Function

    ''' <summary>
    ''' Translates a processor code into text from ListadoErrores.xml in the application folder. In
    ''' each child of the second top-level node, the first attribute holds the numeric code and the
    ''' second holds the text, so attribute order matters. With no match it returns "[NO EXISTE
    ''' INFORMACION]".
    ''' </summary>
    <WebMethod()> _
    Public Shared Function VerError(ByVal Codigo As Integer) As String
        Dim doc As New XmlDocument
        Dim Msg As String
        Msg = "[NO EXISTE INFORMACION]"
        doc.Load(System.Web.HttpContext.Current.Server.MapPath("ListadoErrores.xml"))
        For i As Integer = 0 To doc.ChildNodes(1).ChildNodes.Count - 1
            ' CDbl throws on a non-numeric first attribute, which ends the lookup with an
            ' exception instead of the default text.
            If CDbl(doc.ChildNodes(1).ChildNodes(i).Attributes.Item(0).Value) = Codigo Then
                Msg = doc.ChildNodes(1).ChildNodes(i).Attributes.Item(1).Value
                Exit For
            End If
        Next
        doc = Nothing
        Return Msg
    End Function


    ''' <summary>
    ''' Of these values, only pago changes behaviour in WSInterfazTarjetaVISALanrorio, where it
    ''' enables the tender fields and the balance output.
    ''' </summary>
    Public Enum TipoTransaccion As Integer
        pago = 1
        retiro = 2
        extrafinanciamiento = 3
    End Enum

    Public Enum VMedio As Integer
        Cajas = 1
        ViaNet = 2
    End Enum

    Public Enum VMoneda As Integer
        Quetzales = 70
        Dolares = 170
    End Enum

    ''' <summary>
    ''' Result shared by all operations, where Codigo 0 means success. Atributo holds a type letter,
    ''' a status text or an error message depending on who filled it. The socket web methods return
    ''' a three-element array whose entry 0 reflects the processor and entry 1 the database record.
    ''' </summary>
    Public Structure DatosRespuesta
        Public Codigo As Integer
        Public Atributo As String
        Public Monto As Double
        Public Mensajes As String
        Public Saldo_Actual As Double
        Public Nombre As String
        Public Asignado As Boolean
        Public CasaAsignada As String
    End Structure

#Region "Funciones Utilitarias"
    ''' <summary>
    ''' Reads two amounts for a card through sp_GetInfoTarjeta, with "000" prefixed to the number,
    ''' and formats them as "prefix a;prefix b". Code 94 gives "Q.", 194 gives "$." and any other
    ''' code gives "X.". For example, 1500 and 200.5 with 94 give "Q. 1,500.00;Q. 200.50" under an
    ''' en-US culture.
    ''' </summary>
    Private Shared Function GetNewSaldo(ByVal tarjeta As String, ByVal moneda As Integer) As String
        Dim Mensaje As String
        Dim SQLCmd As SqlClient.SqlCommand
        Dim SQLDR As SqlDataReader
        Try
            SQLCmd = New SqlClient.SqlCommand("sp_GetInfoTarjeta", GetSQLConnection)
            SQLCmd.CommandType = CommandType.StoredProcedure
            SQLCmd.Connection.Open()
            SQLCmd.Parameters.Clear()
            SQLCmd.Parameters.Add(New SqlParameter("@TARJETA", "000" + tarjeta))
            SQLCmd.Parameters.Add(New SqlParameter("@ORGA", moneda))
            SQLDR = SQLCmd.ExecuteReader()
            If SQLDR.HasRows = True Then
                SQLDR.Read()
                If moneda = 94 Then
                    Mensaje = String.Format("Q. {0:n2};Q. {1:n2}", SQLDR.GetValue(3), SQLDR.GetValue(4))
                ElseIf moneda = 194 Then
                    Mensaje = String.Format("$. {0:n2};$. {1:n2}", SQLDR.GetValue(3), SQLDR.GetValue(4))
                Else
                    Mensaje = String.Format("X. {0:n2};X. {1:n2}", SQLDR.GetValue(3), SQLDR.GetValue(4))
                End If
                Return Mensaje
            Else
                ' When no row is found, the same two-field shape is returned with the "A." prefix
                ' and zero amounts.
                Mensaje = "A. 0.00;A. 0.00"
                Return Mensaje
            End If

        Catch ex As Exception
            If Not SQLDR Is Nothing Then SQLDR.Close()
            Dim Msg As String
            ' On failure the two-field shape is kept with the "E." prefix, and the exception
            ' message is added as a third field.
            Msg = "E. 0.00;E. 0.00;" + ex.Message
            Return Msg
        Finally
            If Not SQLDR Is Nothing Then SQLDR.Close()
            SQLCmd = Nothing
        End Try
    End Function

#End Region

#Region "Sockets"
    ''' <summary>
    ''' Holds one TcpClient in a Shared field for the whole process. GetConnection must run before
    ''' Connect, and CloseConn releases the client, so overlapping requests use the same field.
    ''' </summary>
    Class Sockets
        Private Shared client As System.Net.Sockets.TcpClient

        ''' <summary>
        ''' Returns 0 when the connection opens. A socket failure returns its native error code, and
        ''' callers test 10061, the Windows connection-refused code. Any other failure returns 666.
        ''' </summary>
        Public Shared Function GetConnection() As Integer
            Dim server As String = ConfigurationSettings.AppSettings.Get("ServidorVISALanrorio")
            Dim port As Integer = CInt(ConfigurationSettings.AppSettings.Get("PuertoVISALanrorio"))
            Dim retval As Integer
            Try
                client = New System.Net.Sockets.TcpClient(server, port)
                retval = 0
            Catch ex As SocketException
                retval = ex.NativeErrorCode 'SocketException
            Catch ax As Exception
                retval = 666 'General
            End Try
            Return retval
        End Function

        ''' <summary>
        ''' Sends the message as ASCII and returns what one Read delivers, at most 257 bytes because
        ''' New Byte(256) allocates indexes 0 to 256. A longer reply is cut at that point.
        ''' </summary>
        Public Shared Function Connect(ByVal message As String) As String
            Dim retval As String
            Try
                Dim data As [Byte]() = System.Text.Encoding.ASCII.GetBytes(message)
                ' Get a client stream for reading and writing.
                Dim stream As NetworkStream = client.GetStream()
                ' Send the message to the connected TcpServer. 
                stream.Write(data, 0, data.Length)
                ' Receive the TcpServer.response.
                ' Buffer to store the response bytes.
                data = New [Byte](256) {}
                ' String to store the response ASCII representation.
                Dim responseData As [String] = [String].Empty
                ' Read the first batch of the TcpServer response bytes.
                Dim bytes As Int32 = stream.Read(data, 0, data.Length)
                ' ASCII decoding turns any byte above 127 into "?".
                responseData = System.Text.Encoding.ASCII.GetString(data, 0, bytes)
                retval = responseData
            Catch ex As ArgumentNullException
                ' Error strings start with "666", so callers that parse the first three characters
                ' as the code read 666.
                retval = "666,ArgumentNullException,666999," + ex.Message 'ArgumentNullException: 
            Catch ex As System.Net.Sockets.SocketException
                retval = "666,SocketException," + CStr(ex.NativeErrorCode) + "," + ex.Message 'SocketException: 
            End Try
            Return retval

        End Function

        ''' <summary>
        ''' Closes the shared client and swallows any exception, such as when GetConnection never
        ''' created one.
        ''' </summary>
        Public Shared Function CloseConn() As Boolean
            Dim retval As Boolean
            Try
                client.Close()
            Catch ex As Exception
                retval = False
            End Try
            Return retval
        End Function


    End Class
#End Region

#Region "Manejo Archivo"

    ''' <summary>
    ''' Appends one line per call to a daily file named TRAMAS_ plus a two-digit year, month and day
    ''' with .txt. The configured path is concatenated directly, so it needs a trailing separator.
    ''' Line breaks are removed from the frame so each entry stays on one line.
    ''' </summary>
    Private Shared Sub InsertaLog(ByVal accion As String, ByVal trama As String)
        Dim sw As New StreamWriter(ConfigurationSettings.AppSettings.Get("LogVISALanrorio") + "TRAMAS_" + Today.ToString("yy_MM_dd") + ".txt", True)
        sw.WriteLine("[" + accion + "]-->[" + Now.ToString("dd/MM/yyyy HH:mm:ssss") + "]" + vbTab + "[" + Replace(trama, vbCrLf, "") + "]")
        sw.Close()
    End Sub

    ''' <summary>
    ''' Looks up a number as a card or as a loan in the Sybase tables and returns its name, balance
    ''' and type letter ("T" card, "P" loan) in Atributo. It also returns the collection-house flag
    ''' and code. Codigo is 0 when found, 1 when not found, 702 on an ASE error and 701 on any other
    ''' error.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function GetSaldos(ByVal Tarjeta As String, ByVal Moneda As VMoneda) As DatosRespuesta

        Dim Respuesta As New DatosRespuesta
        Dim SQLCmd As AseCommand
        Dim SQLDR As AseDataReader
        Dim strSQL As String

        ' Quetzales maps to 70; Dolares, and any other value, map to 170.
        Dim ln_moneda As Integer = IIf(Moneda = VMoneda.Quetzales, 70, 170)
        Dim ls_moneda As String


        ' The loan table stores currency as text, so a second parameter carries "QUETZAL" or
        ' "DOLAR".
        Select Case ln_moneda
            Case 70 : ls_moneda = "QUETZAL"
            Case 170 : ls_moneda = "DOLAR"
        End Select

        ' The card half picks the quetzal or dollar balance by @i_moneda and always reports "N"
        ' for assignment and "***" for the house. The loan half filters on the currency text.
        ' UNION removes duplicate rows and guarantees no order, so a number present in both tables
        ' has no fixed first row.
        strSQL = "select " & vbCrLf & _
        "    left(tba_nombre_completo,30) NOMBRE," & vbCrLf & _
        "    case @i_moneda when 70 then isnull(tba_saldo_actual_q,0.00) else isnull(tba_saldo_actual_d,0.00) end SALDO_ACTUAL," & vbCrLf & _
        "    'T' TIPO," & vbCrLf & _
        "    'N' ASIGNA," & vbCrLf & _
        "    '***' CASA" & vbCrLf & _
        "from lantano..mig_tarj_lanrorio2" & vbCrLf & _
        "where tba_numero_plastico = @i_tarjeta" & vbCrLf & _
        "union" & vbCrLf & _
        "select" & vbCrLf & _
        "    left(pba_nombre,30) NOMBRE," & vbCrLf & _
        "    pba_valor_cancelacion SALDO_ACTUAL," & vbCrLf & _
        "    'P' TIPO," & vbCrLf & _
        "    pba_asignado_casa_cobranza ASIGNA," & vbCrLf & _
        "    isnull(pba_codigo_casa_cobranza,'***') CASA" & vbCrLf & _
        "from lantano..mig_ptmos_lanrorio " & vbCrLf & _
        "where pba_prestamo = @i_tarjeta" & vbCrLf & _
        " and  pba_moneda = @i_moneda_2"

        Try
            Dim conn As New AseConnection
            conn = GetSybaseConnection()
            conn.Open()
            SQLCmd = New AseCommand(strSQL, conn)
            SQLCmd.Parameters.Clear()
            SQLCmd.Parameters.Add("@i_moneda", ln_moneda)
            SQLCmd.Parameters.Add("@i_moneda_2", ls_moneda)
            SQLCmd.Parameters.Add("@i_tarjeta", Tarjeta)
            SQLDR = SQLCmd.ExecuteReader()


            ' Only the first row is used.
            If SQLDR.HasRows = True Then
                SQLDR.Read()
                Respuesta.Codigo = 0
                Respuesta.Nombre = SQLDR.GetValue(0)
                Respuesta.Saldo_Actual = SQLDR.GetValue(1)
                Respuesta.Atributo = SQLDR.GetString(2)
                ' Assigned is True only when the flag is exactly "S".
                Respuesta.Asignado = IIf(SQLDR.GetString(3) = "S", True, False)
                Respuesta.CasaAsignada = SQLDR.GetString(4)
            Else
                ' The not-found text goes into both Nombre and Atributo, so callers that use
                ' Atributo as a prefix or message receive this text.
                Respuesta.Codigo = 1
                Respuesta.Nombre = "NO EXISTE EL CLIENTE"
                Respuesta.Saldo_Actual = 0
                Respuesta.Atributo = "NO EXISTE EL CLIENTE"
                Respuesta.Asignado = False
                Respuesta.CasaAsignada = "***"

            End If

        Catch ax As AseException
            ' On errors only Codigo and Atributo are set; the other fields keep their defaults,
            ' such as 0 for Saldo_Actual.
            Respuesta.Codigo = 702
            Respuesta.Atributo = ax.Message
        Catch ex As Exception
            Respuesta.Codigo = 701
            Respuesta.Atributo = ex.Message
        End Try
        Return Respuesta
    End Function

#End Region

#Region "Tarjeta"
    ''' <summary>
    ''' Sends a payment message to the processor, then records the outcome with InsertaPago under a
    ''' status chosen from the reply. Entry 0 carries the processor's code, text and amount, and
    ''' entry 1 carries the database result.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function PagoTarjeta(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, _
                                       ByVal Efectivo As Double, ByVal ChequeP As Double, ByVal ChequeL As Double, _
                                       ByVal ChequeE As Double, ByVal NoDoc As String, ByVal Agencia As Integer, _
                                       ByVal Usuario As String, ByVal Licencia As String) As DatosRespuesta()
        Dim client As Sockets
        Dim Respuesta(2) As DatosRespuesta
        Dim divisa, Documento As String

        ' An unlicensed call returns code 1000 in both entries and contacts neither the processor
        ' nor the database.
        If GetLicense(Licencia) = False Then
            Respuesta(0).Codigo = 1000
            Respuesta(0).Atributo = "Usted no está autorizado para utilizar este servicio"
            Respuesta(0).Monto = 0
            Respuesta(1) = Respuesta(0)
            Return Respuesta
        End If
        ' Currency code for the message; another enum value leaves divisa as Nothing, which
        ' concatenates as empty.
        Select Case Moneda
            Case VMoneda.Quetzales : divisa = "094"
            Case VMoneda.Dolares : divisa = "194"
        End Select
        ' The document is the channel digit plus NoDoc left-padded to 16 characters, so NoDoc
        ' "123" through Cajas gives "10000000000000123", 17 characters.
        Select Case Medio
            Case VMedio.Cajas
                Documento = "1" + NoDoc.PadLeft(16, "0")
            Case VMedio.ViaNet
                Documento = "2" + NoDoc.PadLeft(16, "0")
        End Select

        ' Cash or own cheque may not be combined with other-bank or foreign cheques. For example,
        ' 100 cash with a 50 foreign cheque returns 700, yet the attempt is still recorded with
        ' status "M" and authorization "000000".
        If (Efectivo + ChequeP > 0 AndAlso ChequeL + ChequeE > 0) Then
            Respuesta(0).Codigo = 700
            Respuesta(0).Atributo = "00000000000000 Por favor ingrese solo una forma de pago.".PadRight(60)
            Respuesta(1) = InsertaPago(Moneda, Medio, Tarjeta.Trim(), Documento, Efectivo, ChequeP, ChequeL, ChequeE, Agencia, Usuario, "000000", "M")
            Return Respuesta
        End If

        Try
            client = New Sockets
            ' Fields are joined with no separators, so each one's width sets the layout. Cash and
            ' own cheque go as one amount, and each amount is in cents as 11 digits, so 150.25
            ' becomes "00000015025".
            Dim myTrx() As String = {"094777", Now.ToString("HHmmss"), "BANCO DALDEVIO 06019072", divisa, "000", Tarjeta.Trim, _
                                 String.Format("{0:00000000000}", (Efectivo + ChequeP) * 100), String.Format("{0:00000000000}", ChequeL * 100), String.Format("{0:00000000000}", ChequeE * 100), Documento, vbCrLf}
            Dim myTRx2 As String = String.Concat(myTrx)

            Dim retval As Integer
            Dim response As String
            retval = Sockets.GetConnection()
            Select Case retval
                Case 0 'Conexión exitosa
                    InsertaLog("SEND6019", myTRx2)
                    response = Sockets.Connect(myTRx2)
                    InsertaLog("RECV6019", response)
                    ' The reply's first three characters are the code, the six after them the
                    ' authorization, and characters 38 to 51 an amount. Monto adds Efectivo to
                    ' that amount. A reply shorter than 52 characters makes Substring throw, which
                    ' is caught below.
                    Respuesta(0).Codigo = CInt(response.Substring(0, 3))
                    Respuesta(0).Atributo = response.Substring(3)
                    Respuesta(0).Monto = CDbl(response.Substring(38, 14).Trim) + Efectivo
                    If Respuesta(0).Codigo = 0 Then
                        ' Accepted: the payment is recorded with status "A" and the processor's
                        ' six-character authorization.
                        Respuesta(1) = InsertaPago(Moneda, Medio, Tarjeta.Trim, Documento, Efectivo, ChequeP, ChequeL, ChequeE, Agencia, Usuario, response.Substring(3, 6), "A")
                    ElseIf Respuesta(0).Codigo = 272 Then
                        Respuesta(0).Codigo = 998
                        Respuesta(0).Atributo = Now.ToString("HHmmss")
                        Respuesta(0).Monto = 0
                        Respuesta(1) = InsertaPago(Moneda, Medio, Tarjeta.Trim, Documento, Efectivo, ChequeP, ChequeL, ChequeE, Agencia, Usuario, Now.ToString("HHmmss"), "Z")
                    Else
                        ' Any other code takes its text from VerError, padded to 100 characters,
                        ' and the payment is recorded with status "N".
                        Respuesta(0).Atributo = VerError(CInt(response.Substring(0, 3))).PadRight(100)
                        Respuesta(1) = InsertaPago(Moneda, Medio, Tarjeta.Trim, Documento, Efectivo, ChequeP, ChequeL, ChequeE, Agencia, Usuario, "000000", "N")

                    End If
                ' Connection refused: code 998, with the payment recorded as "D" under the current
                ' time.
                Case 10061 'No hay conexion 
                    Respuesta(0).Codigo = 998
                    Respuesta(0).Atributo = Now.ToString("HHmmss")
                    Respuesta(0).Mensajes = "No es posible obtener enlace con nuestro procesador."
                    Respuesta(0).Monto = 0
                    Respuesta(1) = InsertaPago(Moneda, Medio, Tarjeta.Trim, Documento, Efectivo, ChequeP, ChequeL, ChequeE, Agencia, Usuario, Now.ToString("HHmmss"), "D")
                ' Any other connection failure leaves both entries unset.
                Case Else

            End Select
            Respuesta(0).Mensajes = GetNewSaldo(Tarjeta.Trim(), CInt(Moneda))

        Catch ex As Exception
            ' Exceptions go into entry 1 as the message followed by the request values, separated
            ' by "::".
            Respuesta(1).Codigo = 999
            Respuesta(1).Atributo = ex.Message + "::" + CInt(Moneda).ToString + "::" + CInt(Medio).ToString + "::" + Tarjeta.Trim + "::" + Documento + "::" + CStr(Efectivo) + "::" + CStr(ChequeL) + "::" + CStr(ChequeE) + "<--"
        Finally
            ' Closes the shared client whichever branch ran.
            Sockets.CloseConn()
        End Try
        Return Respuesta

    End Function

    ''' <summary>
    ''' Reverses a payment. If IsOnline shows it was accepted online, the processor must first
    ''' approve the reversal before ReversaPago runs; otherwise only the database record is
    ''' reversed.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function RevPagoTarjeta(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, _
                                          ByVal Monto As Double, ByVal NoDoc As String, ByVal Licencia As String) As DatosRespuesta()
        Dim client As Sockets
        Dim Respuesta(2) As DatosRespuesta
        Dim divisa, Documento As String

        If GetLicense(Licencia) = False Then
            Respuesta(0).Codigo = 1000
            Respuesta(0).Atributo = "Usted no está autorizado para utilizar este servicio"
            Respuesta(1) = Respuesta(0)
            Return Respuesta
        End If

        ' ViaNet is refused with code 5 in both entries, so Documento below always starts with
        ' "1".
        If Medio = VMedio.ViaNet Then
            Respuesta(0).Codigo = 5
            Respuesta(0).Atributo = "NO SE PUEDE REVERSAR DESDE VIANET"
            Respuesta(1).Codigo = 5
            Respuesta(1).Atributo = "NO SE PUEDE REVERSAR DESDE VIANET"
            Return Respuesta
        End If

        Select Case Moneda
            Case VMoneda.Quetzales : divisa = "094"
            Case VMoneda.Dolares : divisa = "194"
        End Select
        Select Case Medio
            Case VMedio.Cajas
                Documento = "1" + NoDoc.PadLeft(16, "0")
            Case VMedio.ViaNet
                Documento = "2" + NoDoc.PadLeft(16, "0")
        End Select
        Try
            If IsOnline(Moneda, Tarjeta, Documento, Monto) Then
                client = New Sockets
                ' Amount in cents as 11 digits, followed by the document and CRLF.
                Dim myTrx() As String = {"094777", Now.ToString("HHmmss"), "BANCO DALDEVIO 06020050", divisa, "000", Tarjeta.Trim, _
                                     String.Format("{0:00000000000}", (Monto) * 100), Documento, vbCrLf}
                Dim myTRx2 As String = String.Concat(myTrx)

                Dim retval As Integer
                Dim response As String
                retval = Sockets.GetConnection()
                Select Case retval
                    Case 0 'Conexión exitosa
                        InsertaLog("SEND6020", myTRx2)
                        response = Sockets.Connect(myTRx2)
                        InsertaLog("RECV6020", response)
                        Respuesta(0).Codigo = CInt(response.Substring(0, 3))
                        Respuesta(0).Atributo = response.Substring(3)
                        Respuesta(0).Monto = 0
                        ' The database reversal runs only after the processor returns 0; a
                        ' processor refusal leaves the record untouched and reports 550.
                        If Respuesta(0).Codigo = 0 Then
                            Respuesta(1) = ReversaPago(Moneda, Tarjeta, Documento, Monto)
                        Else
                            Respuesta(0).Atributo = VerError(CInt(response.Substring(0, 3))).PadRight(100)
                            Respuesta(1).Codigo = 550
                            Respuesta(1).Atributo = "Existe un error."
                        End If
                    Case 10061 'No hay conexion 
                        Respuesta(0).Codigo = 998
                        Respuesta(0).Atributo = "No es posible obtener enlace con nuestro procesador."
                    Case Else

                End Select
            Else
                ' Not an online payment: the database is reversed alone and both entries hold its
                ' result.
                Respuesta(0) = ReversaPago(Moneda, Tarjeta, Documento, Monto)
                Respuesta(1) = Respuesta(0)
            End If

        Catch ex As Exception
            Respuesta(0).Codigo = 999
            Respuesta(0).Atributo = ex.Message
        Finally
            Sockets.CloseConn()
        End Try
        Return Respuesta

    End Function

    ''' <summary>
    ''' Requests a cash advance from the processor. It then records the result with
    ''' Inserta_Retiro_Extra as a Tipo 1 withdrawal, with status "A" when accepted and "N"
    ''' otherwise.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function AdelantoEfectivo(ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Monto As Double, _
                                       ByVal FechaVence As String, ByVal NoDoc As String, ByVal Agencia As Integer, _
                                       ByVal Usuario As String, ByVal Licencia As String) As DatosRespuesta()
        Dim client As Sockets
        Dim Respuesta(2) As DatosRespuesta
        Dim divisa, Documento As String

        If GetLicense(Licencia) = False Then
            Respuesta(0).Codigo = 1000
            Respuesta(0).Atributo = "Usted no está autorizado para utilizar este servicio"
            Respuesta(1) = Respuesta(0)
            Return Respuesta
        End If

        Select Case Moneda
            Case VMoneda.Quetzales : divisa = "094"
            Case VMoneda.Dolares : divisa = "194"
        End Select
        ' The channel digit is always "1", whatever caller made the request.
        Documento = "1" + NoDoc.PadLeft(16, "0")

        Try
            client = New Sockets
            Dim myTrx() As String = {"094777", Now.ToString("HHmmss"), "BANCO DALDEVIO 06022068", divisa, "000", Tarjeta.Trim, _
                                 String.Format("{0:00000000000}", (Monto) * 100), FechaVence}
            ' After FechaVence, a fixed digit block comes before the document, then CRLF ends the
            ' message.
            Dim myTRx2 As String = String.Concat(myTrx) + "00002000000001" + Documento + vbCrLf

            Dim retval As Integer
            Dim response As String
            retval = Sockets.GetConnection()
            Select Case retval
                Case 0 'Conexión exitosa
                    InsertaLog("SEND6022", myTRx2)
                    response = Sockets.Connect(myTRx2)
                    InsertaLog("RECV6022", response)
                    Respuesta(0).Codigo = CInt(response.Substring(0, 3))
                    Respuesta(0).Atributo = response.Substring(3)
                    Respuesta(0).Monto = 0
                    If Respuesta(0).Codigo = 0 Then
                        Respuesta(1) = Inserta_Retiro_Extra(1, Moneda, Tarjeta, Documento, Monto, Documento, Agencia, Usuario, response.Substring(3, 6), 3, "A")
                    Else
                        Respuesta(0).Atributo = VerError(CInt(response.Substring(0, 3))).PadRight(100)
                        ' Refusals are recorded too, using the same reply characters as the
                        ' authorization.
                        Respuesta(1) = Inserta_Retiro_Extra(1, Moneda, Tarjeta, Documento, Monto, Documento, Agencia, Usuario, response.Substring(3, 6), 3, "N")
                    End If
                Case 10061 'No hay conexion 
                    Respuesta(0).Codigo = 998
                    Respuesta(0).Atributo = "No es posible obtener enlace con nuestro procesador."
                    Respuesta(1).Codigo = 998
                    Respuesta(1).Atributo = "No es posible obtener enlace con nuestro procesador."
                Case Else

            End Select
        Catch ex As Exception
            Respuesta(1).Codigo = 999
            Respuesta(1).Atributo = ex.Message
        Finally
            Sockets.CloseConn()
        End Try
        Return Respuesta

    End Function


    ''' <summary>
    ''' Reverses a cash advance. Only when the processor returns 0 does ReversaRetiroExtra reverse
    ''' the Tipo 1 record; a refusal reports 650, and a refused connection reports 998 in both
    ''' entries.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function RevAdelantoEfectivo(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Monto As Double, ByVal NoDoc As String, ByVal Licencia As String) As DatosRespuesta()
        Dim client As Sockets
        Dim Respuesta(2) As DatosRespuesta
        Dim divisa, Documento As String

        If GetLicense(Licencia) = False Then
            Respuesta(0).Codigo = 1000
            Respuesta(0).Atributo = "Usted no está autorizado para utilizar este servicio"
            Respuesta(1) = Respuesta(0)
            Return Respuesta
        End If

        If Medio = VMedio.ViaNet Then
            Respuesta(0).Codigo = 5
            Respuesta(0).Atributo = "NO SE PUEDE REVERSAR DESDE VIANET"
            Respuesta(1).Codigo = 5
            Respuesta(1).Atributo = "NO SE PUEDE REVERSAR DESDE VIANET"
            Return Respuesta
        End If

        Select Case Moneda
            Case VMoneda.Quetzales : divisa = "094"
            Case VMoneda.Dolares : divisa = "194"
        End Select
        Select Case Medio
            Case VMedio.Cajas
                Documento = "1" + NoDoc.PadLeft(16, "0")
            Case VMedio.ViaNet
                Documento = "2" + NoDoc.PadLeft(16, "0")
        End Select

        Try
            client = New Sockets
            Dim myTrx() As String = {"094777", Now.ToString("HHmmss"), "BANCO DALDEVIO 06023059", divisa, "000", Tarjeta.Trim, _
                                 String.Format("{0:00000000000}", (Monto) * 100), "000000001", Documento, vbCrLf}
            Dim myTRx2 As String = String.Concat(myTrx)

            Dim retval As Integer
            Dim response As String
            retval = Sockets.GetConnection()
            Select Case retval
                Case 0 'Conexión exitosa
                    InsertaLog("SEND6023", myTRx2)
                    response = Sockets.Connect(myTRx2)
                    InsertaLog("RECV6023", response)
                    Respuesta(0).Codigo = CInt(response.Substring(0, 3))
                    Respuesta(0).Atributo = response.Substring(3)
                    If Respuesta(0).Codigo = 0 Then
                        Respuesta(1) = ReversaRetiroExtra(1, Moneda, Tarjeta, Documento, Monto)
                    Else
                        Respuesta(0).Atributo = VerError(CInt(response.Substring(0, 3))).PadRight(100)
                        Respuesta(1).Codigo = 650
                        Respuesta(1).Atributo = "No fue posible la reversión en línea"

                    End If
                Case 10061 'No hay conexion 
                    Respuesta(0).Codigo = 998
                    Respuesta(0).Atributo = "No es posible obtener enlace con nuestro procesador."
                    Respuesta(1).Codigo = 998
                    Respuesta(1).Atributo = "No es posible realizar esta operación por el momento."
                Case Else

            End Select
        Catch ex As Exception
            Respuesta(0).Codigo = 999
            Respuesta(0).Atributo = ex.Message
        Finally
            Sockets.CloseConn()
        End Try
        Return Respuesta

    End Function


    ''' <summary>
    ''' Reports whether the matching payment record has status "A" through sp_GeEstadoPagoRecibido.
    ''' No row, any other status, or any exception gives False, which sends RevPagoTarjeta down the
    ''' database-only reversal.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function IsOnline(ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Documento As String, ByVal Monto As Double) As Boolean
        Dim SQLDR As SqlDataReader
        Dim SQLCmd As SqlClient.SqlCommand
        Try
            SQLCmd = New SqlClient.SqlCommand("sp_GeEstadoPagoRecibido", GetSQLConnection)
            SQLCmd.CommandType = CommandType.StoredProcedure
            SQLCmd.Connection.Open()
            SQLCmd.Parameters.Clear()
            SQLCmd.Parameters.Add(New SqlParameter("@TARJETA", Tarjeta))
            SQLCmd.Parameters.Add(New SqlParameter("@MONEDA", Moneda))
            SQLCmd.Parameters.Add(New SqlParameter("@DOCUMENTO", Documento))
            SQLCmd.Parameters.Add(New SqlParameter("@MONTO", Monto))
            SQLDR = SQLCmd.ExecuteReader()
            If SQLDR.HasRows = True Then
                SQLDR.Read()
                ' Only the first row's first column is checked, and it must be exactly "A".
                If SQLDR.GetString(0) = "A" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            If Not SQLDR Is Nothing Then SQLDR.Close()
            Return False
        Finally
            If Not SQLDR Is Nothing Then SQLDR.Close()
            SQLCmd = Nothing
        End Try

    End Function


#End Region

End Class
