' Job L2: the config file and the machine-password file (009 UFSBasicConfigMgr, UFSBasicSecurityMgr).
Public Class ConfigFileTests

    <Fact>
    Public Sub ReadsKeyValueLinesSkippingCommentsAndTheLaterKeyWins()
        Dim config As UFSBasicConfigMgr = TestFiles.Config()
        Assert.Equal("BANK01", config.getProperty("DEFAULT_COMPANY_ID"))
        Assert.Equal("MACHINE7", config.getProperty("DEFAULT_MACHINE_ID"))
        ' A key written with a leading "#" is not found, so commented lines are not stored under
        ' their text.
        Assert.Null(config.getProperty("#DEFAULT_MACHINE_ID"))
        ' A missing key gives Nothing rather than an exception.
        Assert.Null(config.getProperty("NOT_THERE"))
    End Sub

    <Fact>
    Public Sub ReadsAndRewritesThePasswordFile()
        Dim security As IUFSSecurityMgr = UFSBasicSecurityMgr.getInstance(TestFiles.SecurityFile)
        Assert.Equal("c2VjcmV0", security.getPassword("MACHINE7"))
        Assert.Null(security.getPassword("MACHINE9"))

        ' changePassword rewrites the file in place: the comment line stays first, the other
        ' machine's line is kept unchanged, the count stays at three, and getPassword returns the
        ' new value at once.
        security.changePassword("MACHINE7", "bmV3cGFzcw==")
        Dim lines() As String = File.ReadAllLines(TestFiles.SecurityFile)
        Assert.Equal(3, lines.Length)
        Assert.StartsWith("#", lines(0))
        Assert.Contains("MACHINE7=bmV3cGFzcw==", lines)
        Assert.Contains("MACHINE8=b3RybyBjYWpl", lines)
        Assert.Equal("bmV3cGFzcw==", security.getPassword("MACHINE7"))
    End Sub

    <Fact>
    Public Sub DecryptsWhatItEncryptsAndKeepsAnUnsaltedValue()
        Dim security As IUFSSecurityMgr = UFSBasicSecurityMgr.getInstance(TestFiles.SecurityFile)
        Dim stored As String = security.encryptPassword("Pa55word!")
        Assert.NotEqual("Pa55word!", stored)
        Assert.Equal("Pa55word!", security.decryptPassword(stored))
        ' A value that did not come from encryptPassword is returned by decryptPassword unchanged.
        Assert.Equal("c2VjcmV0", security.decryptPassword("c2VjcmV0"))
    End Sub
End Class
