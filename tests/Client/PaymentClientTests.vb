' Jobs L5 (a remittance retrieved, paid and reversed through UFSPaymentClient) and L4 (a machine's
' password changed through ChangePassword), against the remittance network stand-in on
' 127.0.0.1:8090 (./start.sh). Machine CAJA0009 starts with a password the network wants changed.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PaymentClientTests

    ''' <summary>
    ''' Built once by Files(), so both tests read the same config.cfg and the same security.cfg,
    ''' including the password that ChangesTheMachinePassword rewrites.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Files()

    Private Shared Function Files() As String
        ' A new GUID-named temp folder per run keeps a security.cfg rewritten by an earlier run
        ' from being read again; format "N" gives 32 hex digits without hyphens.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "ClientTests-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(path)
        ' Maps code 29908003 to a message; that code is what the no-password case expects from
        ' getErrorCode.
        IO.File.WriteAllLines(IO.Path.Combine(path, "errores.properties"), {"29908003=La maquina no tiene clave"})
        ' DEFAULT_MACHINE_ID must be CAJA0009, the key written to security.cfg and queried by
        ' NetworkPassword, and ERROR_MESSAGES_MAPPING points at the file written just above.
        IO.File.WriteAllLines(IO.Path.Combine(path, "config.cfg"), {"MAIN_LOG_STATUS=OFF", "DETAIL_LOG_STATUS=OFF",
            "ERROR_MESSAGES_MAPPING=" & IO.Path.Combine(path, "errores.properties"), "DEFAULT_ORGANIZATION_ID=ORG1301", "DEFAULT_COMPANY_ID=BANK1301",
            "DEFAULT_MACHINE_ID=CAJA0009", "PAYMENT_API_URL_SUFFIX=/Payment_V_1_2.asmx", "LOGIN_API_URL_SUFFIX=/Login.asmx",
            "SWITCH_IP_ADDRESSES=127.0.0.1:8090", "FAIL_OVER_CODES=99999", "REQUEST_TIMEOUT=20000"})
        ' The entry is the Base64 of the ASCII bytes of a fixed value followed by a NUL character;
        ' the tests only see it through getPassword and decryptPassword.
        IO.File.WriteAllLines(IO.Path.Combine(path, "security.cfg"), {"CAJA0009=" & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("Cl4veCaja09ItSihNsYzB495QQ6J5MXr0/O1rI=" & Chr(0)))})
        Return path
    End Function

    Private Shared Function Config() As UFSBasicConfigMgr
        Return UFSBasicConfigMgr.getInstance(IO.Path.Combine(Folder, "config.cfg"))
    End Function

    Private Shared Function Security() As UFSBasicSecurityMgr
        Return UFSBasicSecurityMgr.getInstance(IO.Path.Combine(Folder, "security.cfg"))
    End Function

    ' The password the network holds for the machine.
    Private Shared Function NetworkPassword() As String
        ' Reads the password straight from the network's machine table, so the change test checks
        ' the network side and not only the local file.
        Using cn As New SqlClient.SqlConnection("Data Source=127.0.0.1,14330;Initial Catalog=remesas_red;User ID=program;Password=program;Encrypt=false")
            cn.Open()
            Return CStr(New SqlClient.SqlCommand("select password from maquina where machine_id = 'CAJA0009'", cn).ExecuteScalar())
        End Using
    End Function

    <Fact>
    Public Sub RetrievesPaysAndReversesARemittance()
        Dim client As New UFSPaymentClient(Config(), Security())
        Dim found As UFSRetrieveTxResp = client.retrieveTx(New UFSRetrieveTxReq With {.txIdentifier = "5000000003", .branchId = "130100001", .operator = "1044"})
        Assert.Equal("00000000|JUANA MARIA ORTIZ|400", found.responseCode & "|" & found.beneficiaryName & "|" & found.paymentAmount)
        ' An unknown identifier does not throw; it comes back as response code 10204001.
        Assert.Equal("10204001", client.retrieveTx(New UFSRetrieveTxReq With {.txIdentifier = "5999999999", .branchId = "130100001", .operator = "1044"}).responseCode)

        Dim paid As UFSPayTxResp = client.payTx(New UFSPayTxReq With {.txIdentifier = "5000000003", .paymentAmount = 400, .paymentCurrency = "GTQ",
            .beneficiaryIdType = "CEDULA", .beneficiaryIdNumber = "A-1 555555", .paymentReferenceNumber = "T1", .branchId = "130100001", .operator = "1044"})
        Assert.Equal("00000000", paid.responseCode)
        Assert.StartsWith("R", paid.paymentReceiptNumber)
        ' reversalReferenceNumber "T1" repeats the payment's paymentReferenceNumber, with the same
        ' identifier, amount and currency, so it names the payment just made.
        Dim reversed As UFSReversePaymentResp = client.reversePayment(New UFSReversePaymentReq With {.txIdentifier = "5000000003", .paymentAmount = 400,
            .paymentCurrency = "GTQ", .reversalReferenceNumber = "T1", .reasonForReversal = "TLR_ERR", .branchId = "130100001", .operator = "1044"})
        Assert.Equal("00000000", reversed.responseCode)

        ' A machine that has no password in the password file.
        Dim noPassword = Assert.Throws(Of UFSPaymentClientException)(Function() New UFSPaymentClient(Config(), New NoPasswords()).retrieveTx(New UFSRetrieveTxReq With {.txIdentifier = "5000000003"}))
        Assert.Equal("29908003", noPassword.getErrorCode())
    End Sub

    <Fact>
    Public Sub ChangesTheMachinePassword()
        Dim sec As UFSBasicSecurityMgr = Security()
        Dim change As ChangePassword = ChangePassword.getInstance(sec, Config(), Nothing, Nothing, Nothing)
        ' getPassword returns the stored form; decryptPassword turns it into the plain old
        ' password that setOldPassword is given.
        Dim old As String = sec.decryptPassword(sec.getPassword("CAJA0009"))
        change.setBranchId("130100001")
        change.setOldPassword(old)
        change.changePassword()
        Assert.Equal("00000000", change.getErrorCode())
        Dim now As String = sec.decryptPassword(sec.getPassword("CAJA0009"))
        Assert.NotEqual(old, now)
        ' Re-encrypting the new password must reproduce the text written under CAJA0009, so this
        ' assertion expects encryptPassword to give the same output for the same input.
        Assert.Contains("CAJA0009=" & sec.encryptPassword(now), IO.File.ReadAllText(IO.Path.Combine(Folder, "security.cfg")))
        ' The network's row holds the new password as decrypted here, not the form stored in the
        ' file.
        Assert.Equal(now, NetworkPassword())
    End Sub

    ' A password file without the machine.
    Private Class NoPasswords
        Implements IUFSSecurityMgr

        ''' <summary>
        ''' Only getPassword matters to the test; encrypt and decrypt return their input and
        ''' changePassword does nothing.
        ''' </summary>
        Public Function getPassword(ByVal _machineId As String) As String Implements IUFSSecurityMgr.getPassword
            Return Nothing
        End Function

        Public Sub changePassword(ByVal _machineId As String, ByVal _password As String) Implements IUFSSecurityMgr.changePassword
        End Sub

        Public Function generatePassword() As String Implements IUFSSecurityMgr.generatePassword
            Return Nothing
        End Function

        Public Function encryptPassword(ByVal _password As String) As String Implements IUFSSecurityMgr.encryptPassword
            Return _password
        End Function

        Public Function decryptPassword(ByVal _password As String) As String Implements IUFSSecurityMgr.decryptPassword
            Return _password
        End Function
    End Class
End Class
