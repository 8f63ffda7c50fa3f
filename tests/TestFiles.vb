' The support libraries keep process-wide singletons (logger, config file, password file,
' request distributor), so every test of them shares the files written here, once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestFiles
    Public ReadOnly Folder As String = CreateFolder()

    ' Nothing listens on these two ports, so every request fails to connect.
    Public Const ClosedPort1 As Integer = 1
    Public Const ClosedPort2 As Integer = 9

    Public ReadOnly ConfigFile As String = WriteFile("config.cfg",
        "# remittance client settings",
        "DEFAULT_COMPANY_ID=OLD",
        "  DEFAULT_COMPANY_ID=BANK01  ",
        "#DEFAULT_MACHINE_ID=COMMENTED",
        "DEFAULT_MACHINE_ID=MACHINE7",
        "SWITCH_IP_ADDRESSES=127.0.0.1:" & ClosedPort1 & ",127.0.0.1:" & ClosedPort2,
        "FAIL_OVER_CODES=101?, 999",
        "REQUEST_TIMEOUT=5000",
        "PAYMENT_API_URL_SUFFIX=/axis/services/Payment_V_1_2")

    Public ReadOnly SecurityFile As String = WriteFile("security.cfg",
        "# machine passwords",
        "MACHINE7=first",
        "MACHINE7=c2VjcmV0",
        "MACHINE8=b3RybyBjYWpl")

    Public Function Config() As UFSBasicConfigMgr
        Return UFSBasicConfigMgr.getInstance(ConfigFile)
    End Function

    Private Function CreateFolder() As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "ProgramTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(path)
        Return path
    End Function

    Private Function WriteFile(ByVal name As String, ByVal ParamArray lines() As String) As String
        Dim path As String = IO.Path.Combine(Folder, name)
        File.WriteAllLines(path, lines)
        Return path
    End Function
End Module
