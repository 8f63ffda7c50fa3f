' Handles one account-deposit request. PagoCuenta parses the incoming XML string, logs a copy with
' the password masked, and runs a fixed chain of checks before posting the payment. Each failing
' check builds an error reply through fnGeneraXmlSalida with its own numeric code and leaves the
' Try block, so every later step, including the posting, is skipped. The checks cover the header,
' the account number, the credentials, the payer, amount and destination fields, the account's
' status and currency, and the client limit. Only when all of them pass does it fetch an
' identification and a sequence number, call PL_PAGO_CUENTA and judge success from the first
' result cell.
Imports System.Xml
Imports wsTALLETRADepCtaRM.clsEstructuras
Imports wsTALLETRADepCtaRM.clsFunciones_Procedimientos
Imports System.Data

Public Class clsPagoCuenta

    Public Function PagoCuenta(ByVal xmlIn As String) As String
        Dim x_xml As New XmlDocument
        Dim x_BD As New clsFunciones_Procedimientos
        Dim x_trasaction_code As String = String.Empty
        Dim x_message_type As String = String.Empty
        Dim xml_recibido As XMLEntrada
        Dim x_idLog As Int32 = 0
        Dim x_xmlout As String = String.Empty
        Dim x_city_origin As String = String.Empty
        Dim x_originstate As String = String.Empty
        Dim x_origincurerncy As String = String.Empty
        Dim x_codigo_cliente As String = String.Empty
        Dim x_destcity As String = String.Empty
        Dim x_destState As String = String.Empty
        Dim x_idcanal As Integer = 0

        Try

            ' With no resolver, LoadXml does not fetch external resources such as DTDs or entities
            ' named in the incoming text.
            x_xml.XmlResolver = Nothing
            x_xml.LoadXml(xmlIn)
            ' "//Transaction" searches the whole document for the first Transaction element. If it
            ' or its attributes are absent, the chained .Value access throws and the request ends
            ' in the Catch with code 999.
            x_trasaction_code = x_xml.ChildNodes(0).SelectSingleNode("//Transaction").Attributes.GetNamedItem("code").Value
            x_message_type = x_xml.ChildNodes(0).SelectSingleNode("//Transaction").Attributes.GetNamedItem("typemessage").Value

            ' All paths below are evaluated relative to ChildNodes(0). A missing element makes
            ' SelectSingleNode return Nothing, and the .InnerText access then throws, which also
            ' leads to the code 999 reply.
            xml_recibido.User = x_xml.ChildNodes(0).SelectSingleNode("authenticate/user").InnerText
            xml_recibido.Pass = x_xml.ChildNodes(0).SelectSingleNode("authenticate/pass").InnerText
            xml_recibido.Channel = x_xml.ChildNodes(0).SelectSingleNode("payer/channel").InnerText
            xml_recibido.Cashier = x_xml.ChildNodes(0).SelectSingleNode("payer/cashier").InnerText
            xml_recibido.Subsidiary = x_xml.ChildNodes(0).SelectSingleNode("payer/subsidiary").InnerText
            xml_recibido.Agent = x_xml.ChildNodes(0).SelectSingleNode("payer/agentid").InnerText
            x_idcanal = x_xml.ChildNodes(0).SelectSingleNode("payer/agentid").InnerText
            xml_recibido.OriginCountry = x_xml.ChildNodes(0).SelectSingleNode("payer/origincountry").InnerText
            xml_recibido.Idremittance = x_xml.ChildNodes(0).SelectSingleNode("payer/idremittance").InnerText


            xml_recibido.NumeroCuenta = x_xml.ChildNodes(0).SelectSingleNode("client/account-number").InnerText
            xml_recibido.MontoaPagar = x_xml.ChildNodes(0).SelectSingleNode("client/amount-to-pay").InnerText
            xml_recibido.MontoOrigen = x_xml.ChildNodes(0).SelectSingleNode("client/amount-origin").InnerText
            xml_recibido.TasaCambio = x_xml.ChildNodes(0).SelectSingleNode("client/exchange-rate").InnerText
            xml_recibido.DocIdentificacion = x_xml.ChildNodes(0).SelectSingleNode("client/identification").InnerText
            xml_recibido.NombreCuenta = x_xml.ChildNodes(0).SelectSingleNode("client/account-name").InnerText
            xml_recibido.TipoCuenta = x_xml.ChildNodes(0).SelectSingleNode("client/account-type").InnerText
            xml_recibido.CodigoRespuesta = x_xml.ChildNodes(0).SelectSingleNode("response-code").InnerText
            xml_recibido.CodigoRespuesta = x_xml.ChildNodes(0).SelectSingleNode("message").InnerText
            x_city_origin = x_xml.ChildNodes(0).SelectSingleNode("payer/origin-city").InnerText
            x_originstate = x_xml.ChildNodes(0).SelectSingleNode("payer/origin-state").InnerText
            x_origincurerncy = x_xml.ChildNodes(0).SelectSingleNode("payer/origin-currency").InnerText
            x_destcity = x_xml.ChildNodes(0).SelectSingleNode("client/ben-city-dest").InnerText
            x_destState = x_xml.ChildNodes(0).SelectSingleNode("client/ben-state-dest").InnerText

            Dim x_sender_firstname As String = x_xml.ChildNodes(0).SelectSingleNode("payer/sen-f-name").InnerText
            Dim x_sender_middlename As String = x_xml.ChildNodes(0).SelectSingleNode("payer/sen-s-name").InnerText
            Dim x_sender_firstlastname As String = x_xml.ChildNodes(0).SelectSingleNode("payer/sen-f-lastname").InnerText
            Dim x_sender_secondlastname As String = x_xml.ChildNodes(0).SelectSingleNode("payer/sen-s-lastname").InnerText
            Dim x_sender_marriedname As String = x_xml.ChildNodes(0).SelectSingleNode("payer/sen-married-name").InnerText

            'Insertando log en ejecución.
            Dim x_xmlBitacora As XmlDocument = CType(x_xml.CloneNode(True), XmlDocument)
            ' The password is masked only in the cloned document. The original x_xml stays intact,
            ' because the amount texts are read from it again further down.
            x_xmlBitacora.ChildNodes(0).SelectSingleNode("authenticate/pass").InnerText = "****"
            ' x_idLog starts at 0 and is passed here and to every later fnGeneraXmlSalida call, so
            ' each reply is tied to this log entry.
            x_BD.FN_Almacena_Bitacora("wm_Pago_Cuenta", xml_recibido.Idremittance, x_xmlBitacora.OuterXml, x_idLog)
            x_BD = New clsFunciones_Procedimientos


            ' From here on, the order of the checks fixes which code a caller gets when several
            ' fields are wrong. The first failure wins, and Exit Try jumps straight to the Return
            ' with x_xmlout already built.
            If x_trasaction_code <> "002" Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "1", "Invalid entry code.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If

            If x_message_type <> "IN" Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "2", "Invalid input message type.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If

            If xml_recibido.NumeroCuenta = "" Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "3", "Invalid account number.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If

            x_BD = New clsFunciones_Procedimientos

            ' Credentials are checked against the user, the password and the agent id. A false
            ' result gives code 4, and the remaining checks are skipped.
            If x_BD.FN_Valida_Usuario(xml_recibido.User, xml_recibido.Pass, xml_recibido.Agent) = False Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "4", "Invalid username or password.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If


            If xml_recibido.Cashier = String.Empty Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "5", "Invalid cashier.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If

            ' Both an empty value and any value other than "USA" give the same code 6. The empty
            ' case is simply caught first.
            If xml_recibido.OriginCountry = String.Empty Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "6", "Invalid origin country.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If

            If xml_recibido.OriginCountry <> "USA" Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "6", "Invalid origin country.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If

            If xml_recibido.Idremittance = "" Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "7", "Invalid idremittance.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If
            If x_sender_firstname = String.Empty Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "18", "Invalid first name", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If
            If x_sender_firstlastname = String.Empty Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "19", "Invalidar first lastname.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If
            If x_city_origin = String.Empty Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "20", "Invalid origin city.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If
            If x_originstate = String.Empty Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "21", "Invalid origin state.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If
            ' Only the exact text "USD" passes. Any other value, empty included, gets code 22.
            If x_origincurerncy = String.Empty Or x_origincurerncy <> "USD" Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "22", "Invalid origin currency.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If
            ' These zero tests run on the amounts as first assigned, before the comma handling
            ' below rewrites them.
            If xml_recibido.MontoaPagar = 0.0 Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "8", "Invalid amount to pay.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If
            If xml_recibido.MontoOrigen = 0.0 Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "9", "Invalid amount origin.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If
            If xml_recibido.TasaCambio = 0.0 Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "10", "Invalid exchange rate.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If
            If x_destcity = String.Empty Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "23", "Invalid destination city.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If

            If x_destState = String.Empty Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "24", "Invalid destination state.", "wm_Pago_Cuenta", x_idLog)
                Exit Try

            End If

            'se controla desface de decimales
            Dim x_importeDest As String = x_xml.ChildNodes(0).SelectSingleNode("client/amount-to-pay").InnerText
            Dim x_importeOrigen As String = x_xml.ChildNodes(0).SelectSingleNode("client/amount-origin").InnerText
            Dim x_tipoCambio As String = x_xml.ChildNodes(0).SelectSingleNode("client/exchange-rate").InnerText

            x_importeDest = Replace(x_importeDest, ",", ".")
            x_importeOrigen = Replace(x_importeOrigen, ",", ".")
            x_tipoCambio = Replace(x_tipoCambio, ",", ".")

            xml_recibido.MontoaPagar = x_importeDest
            xml_recibido.MontoOrigen = x_importeOrigen
            xml_recibido.TasaCambio = x_tipoCambio

            Dim dt As New DataTable
            x_BD = New clsFunciones_Procedimientos
            ' Nothing from the lookup gives code 11, and an empty table gives code 12. Both carry
            ' the same message but are kept apart by their codes.
            dt = x_BD.PL_CONSULTA_CUENTA(xml_recibido.NumeroCuenta)

            If dt Is Nothing Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "11", "Invalid account number.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If

            If dt.Rows.Count <= 0 Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "12", "Invalid account number.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If


            If dt.Rows.Count > 0 Then
                Dim dr As DataRow
                dr = dt.Rows(0)
                ' Only the first returned row is inspected. Its Estado must be "A", or code 13 is
                ' returned.
                If dr("Estado") <> "A" Then
                    x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "13", "Account Inactive.", "wm_Pago_Cuenta", x_idLog)
                    Exit Try
                End If

                ' Accounts whose moneda is "USD" are refused with code 25, so the payment reaches
                ' only accounts held in another currency.
                If dr("moneda") = "USD" Then
                    x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "25", "Invalid currency account.", "wm_Pago_Cuenta", x_idLog)
                    Exit Try
                End If

            End If


            Dim x_consultalimite As String = ""
            x_BD = New clsFunciones_Procedimientos
            ' The limit is checked on the origin amount, not on the amount to pay. The reply is
            ' pipe-delimited, and a first field of "-1" means the limit is exceeded; for example,
            ' "-1|..." splits to "-1" and gives code 14.
            x_consultalimite = x_BD.FnConsultaLimiteCliente("PD", xml_recibido.NumeroCuenta, xml_recibido.MontoOrigen, "US")

            If x_consultalimite.Split("|")(0) = "-1" Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "14", "Exceeds stipulated limit.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If

            Dim x_VerificaCliente As String = String.Empty
            x_BD = New clsFunciones_Procedimientos
            ' This result later replaces the identification taken from the request, so the value
            ' returned here is what gets posted and echoed back.
            x_VerificaCliente = x_BD.VERIFICA_CLIENTE(xml_recibido.NumeroCuenta, xml_recibido.Idremittance)
            x_BD = New clsFunciones_Procedimientos

            Dim x_CodigoTransaccion As String = String.Empty
            Dim x_secuencial As String
            ' The sequence number is obtained before posting and passed as the last argument of
            ' PL_PAGO_CUENTA.
            x_secuencial = x_BD.PL_OBTIENE_SECUENCIAL()

            x_BD = New clsFunciones_Procedimientos
            xml_recibido.DocIdentificacion = x_VerificaCliente
            ' x_codigo_cliente is still String.Empty at this point, since nothing above assigns
            ' it.
            dt = x_BD.PL_PAGO_CUENTA(x_idcanal, xml_recibido.User, xml_recibido.Channel, xml_recibido.Cashier, xml_recibido.Subsidiary, xml_recibido.Agent, xml_recibido.OriginCountry, xml_recibido.Idremittance, xml_recibido.NumeroCuenta, xml_recibido.MontoaPagar, xml_recibido.DocIdentificacion, xml_recibido.NombreCuenta, xml_recibido.TipoCuenta, x_idLog, xml_recibido.MontoOrigen, xml_recibido.TasaCambio, x_codigo_cliente, x_city_origin, x_originstate, x_origincurerncy, x_destcity, x_destState, x_sender_firstname, x_sender_middlename, x_sender_firstlastname, x_sender_secondlastname, x_sender_marriedname, x_secuencial)

            ' A missing table (code 15), an empty table (code 16) and a first cell other than "0"
            ' (code 17) all share one message and differ only in their codes.
            If dt Is Nothing Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "15", "The transactionn could not be operated.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If
            If dt.Rows.Count <= 0 Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "16", "The transactionn could not be operated.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If

            If dt.Rows(0).Item(0) <> "0" Then
                x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "17", "The transactionn could not be operated.", "wm_Pago_Cuenta", x_idLog)
                Exit Try
            End If

            ' On success, the reply echoes the request fields with an empty password slot, the
            ' identification from VERIFICA_CLIENTE and response code "0".
            x_xmlout = x_BD.fnGeneraXmlSalida("002", xml_recibido.User, "", xml_recibido.Channel, xml_recibido.Cashier, xml_recibido.Subsidiary, xml_recibido.Agent, xml_recibido.OriginCountry, xml_recibido.Idremittance, xml_recibido.NumeroCuenta, xml_recibido.MontoaPagar, xml_recibido.MontoOrigen, xml_recibido.TasaCambio, xml_recibido.DocIdentificacion, xml_recibido.NombreCuenta, xml_recibido.TipoCuenta, "0", "Successful transaction.", "wm_Pago_Cuenta", x_idLog)

        Catch ex As Exception
            ' Any exception ends here, including a missing element or an amount text that cannot
            ' be converted. It is recorded through PG_GRABAR_EN_LOG_ERROR_MAIL and answered with
            ' code 999.
            x_BD.PG_GRABAR_EN_LOG_ERROR_MAIL("", ex)
            x_xmlout = x_BD.fnGeneraXmlSalida("002", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "999", "Error when making an account query, communicating the provider.", "wm_Pago_Cuenta", x_idLog)
        End Try
        ' Every path, successful or not, returns a single XML string built by fnGeneraXmlSalida.
        Return x_xmlout
    End Function
End Class
