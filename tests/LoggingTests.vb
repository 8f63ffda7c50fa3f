' Job L1: logging to rolling files, with contexts (005 UFSClientLogger).
Public Class LoggingTests

    ''' <summary>
    ''' Settings builds the table that UFSClientLogger.init reads. It holds the main status and file
    ''' as given, a size of 400 (compared below with the file's byte length), 10 files, and detail
    ''' logging off. Tests vary or remove entries to reach init's checks.
    ''' </summary>
    Private Shared Function Settings(ByVal mainStatus As String, ByVal logFile As String) As Hashtable
        Dim props As New Hashtable
        props.Add(UFSClientLogger.MAIN_LOG_STATUS_PROP, mainStatus)
        props.Add(UFSClientLogger.MAIN_LOG_FILE_PROP, logFile)
        props.Add(UFSClientLogger.MAIN_LOG_FILESIZE_PROP, "400")
        props.Add(UFSClientLogger.MAIN_LOG_FILENUM_PROP, "10")
        props.Add(UFSClientLogger.DETAIL_LOG_STATUS_PROP, "OFF")
        Return props
    End Function

    <Fact>
    Public Sub WritesTheFormattedLineWithItsContextAndRollsTheFileOverPastItsSize()
        Dim logFile As String = Path.Combine(TestFiles.Folder, "main.log")
        ' The status goes in as " on ", padded and lower case, so the test expects init to accept
        ' that form.
        UFSClientLogger.init(Settings(" on ", logFile))
        Dim logger As UFSClientLogger = UFSClientLogger.getLogger("LoggingTests")

        ' The context is pushed before info and popped right after, so only this line carries
        ' "(TX-1)".
        UFSClientLogger.pushContext("TX-1")
        logger.info("payment sent")
        UFSClientLogger.popContext()

        Dim line As String = File.ReadAllLines(logFile).Last()
        ' The pattern is a date and time, the level "Info" followed by two spaces, a bracketed
        ' part, the context in parentheses, and the message.
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d Info  \[[^\]]+\]  \(TX-1\) payment sent$", line)

        ' Twenty warnings carry the 400-byte file past its limit more than once, which forces
        ' several roll-overs.
        For i As Integer = 1 To 20
            logger.warn("line number " & i)
        Next
        ' Rolled files are numbered newest first, so oldest-to-newest reading order is
        ' main0002, main0001, main0000, main.log (how many depends on the class name's length).
        Dim rolled() As String = Directory.GetFiles(TestFiles.Folder, "main0*.log")
        Assert.True(rolled.Length >= 2)
        Assert.True(New FileInfo(logFile).Length <= 400)
        ' Ordinal order on full paths works because every rolled name shares the folder and the
        ' "main0" prefix, so only the digits decide.
        Dim oldestFirst = rolled.OrderByDescending(Function(name) name, StringComparer.Ordinal).Concat({logFile})
        ' The number after each warning line's last space is read; matching 1 to 20 in order shows
        ' that no line was lost or repeated across files.
        Dim numbers = oldestFirst.SelectMany(Function(name) File.ReadAllLines(name)).
            Where(Function(text) text.Contains(" line number ")).
            Select(Function(text) CInt(text.Substring(text.LastIndexOf(" "c) + 1)))
        Assert.Equal(Enumerable.Range(1, 20), numbers)
    End Sub

    <Fact>
    Public Sub RejectsAStatusOtherThanOnOrOffAndAMissingStatus()
        Assert.Throws(Of UFSInvalidValueForConfigParam)(
            Sub() UFSClientLogger.init(Settings("SOMETIMES", Path.Combine(TestFiles.Folder, "bad.log"))))
        Dim missing As Hashtable = Settings("OFF", "unused.log")
        ' Only the detail status key is removed, so UFSMissingConfigParam can only come from that
        ' key.
        missing.Remove(UFSClientLogger.DETAIL_LOG_STATUS_PROP)
        Assert.Throws(Of UFSMissingConfigParam)(Sub() UFSClientLogger.init(missing))
    End Sub
End Class
