Option Strict On
Option Explicit On

Imports System

''' <summary>
''' To standardize the logging implementation for the entire UFS project client. To
''' abstract away the actual logging implementation by providing a set of methods as
''' the APIs to the client
''' </summary>
''' <seealso>UFSLogger</seealso>

Public Class UFSClientLogger

    Protected _netLogger As NETLogger
    Protected Shared MAIN As String = "MAIN"
    Protected Shared DETAIL As String = "DETAIL"
    Protected Shared LOG_STATUS As String = "_LOG_STATUS"
    Protected Shared LOG_FILE As String = "_LOG_FILE"
    Protected Shared LOG_FILESIZE As String = "_LOG_FILESIZE"
    Protected Shared LOG_FILENUM As String = "_LOG_FILENUM"
    ''' <summary>
    ''' Config keys are the log type plus a suffix, e.g. MAIN + _LOG_FILE gives MAIN_LOG_FILE.
    ''' </summary>
    Public Shared MAIN_LOG_STATUS_PROP As String = MAIN + LOG_STATUS
    Public Shared MAIN_LOG_FILE_PROP As String = MAIN + LOG_FILE
    Public Shared MAIN_LOG_FILESIZE_PROP As String = MAIN + LOG_FILESIZE
    Public Shared MAIN_LOG_FILENUM_PROP As String = MAIN + LOG_FILENUM
    Public Shared DETAIL_LOG_STATUS_PROP As String = DETAIL + LOG_STATUS
    Public Shared DETAIL_LOG_FILE_PROP As String = DETAIL + LOG_FILE
    Public Shared DETAIL_LOG_FILESIZE_PROP As String = DETAIL + LOG_FILESIZE
    Public Shared DETAIL_LOG_FILENUM_PROP As String = DETAIL + LOG_FILENUM
    Public Shared ON_STATUS As String = "ON"
    Public Shared OFF_STATUS As String = "OFF"
    ''' <summary>
    ''' These are the eight keys init reads when both logs are ON. For a log that is OFF, only its
    ''' _LOG_STATUS key is read.
    ''' </summary>
    Public Shared requiredPropsArr() As String = {MAIN_LOG_STATUS_PROP, MAIN_LOG_FILE_PROP, MAIN_LOG_FILESIZE_PROP, MAIN_LOG_FILENUM_PROP, DETAIL_LOG_STATUS_PROP, DETAIL_LOG_FILE_PROP, DETAIL_LOG_FILESIZE_PROP, DETAIL_LOG_FILENUM_PROP}
    ''' <summary>
    ''' These flags are Shared, so one init switches logging for every wrapper. Both stay False
    ''' until init runs, and until then every log call writes nothing.
    ''' </summary>
    Protected Shared mainLogStatus_b As Boolean = False
    Protected Shared detailLogStatus_b As Boolean = False

    Protected Sub New()
        ' Must be called through static "getLogger"
    End Sub

    Protected Sub New(ByVal _logger As NETLogger)
        _netLogger = _logger
    End Sub

    ''' <summary>
    ''' this method configures the DOTNET based Log4j in the background which provides logging at the
    ''' root level
    ''' </summary>
    ''' <param name="_configProp">
    ''' the properties to be used and set in the logging implementation
    '''  for setting properties like file name etc </param>
    Public Shared Sub init(ByVal _configProp As Hashtable)
        Dim rootLogger_t_l As NETLogger

        rootLogger_t_l = NETLogger.GetLogger("com.eldavel")

        ' Both statuses are read before any appender is added, so a bad DETAIL status throws
        ' before MAIN is configured.
        mainLogStatus_b = getLogStatus(_configProp, MAIN)
        detailLogStatus_b = getLogStatus(_configProp, DETAIL)

        ' A log that is OFF gets no appender, and its file, size and count keys are never read.
        ' Running init twice with a log ON adds a second appender under the same name, which
        ' Hashtable.Add rejects.
        If (mainLogStatus_b = True) Then configureForLog(_configProp, rootLogger_t_l, MAIN)
        If (detailLogStatus_b = True) Then configureForLog(_configProp, rootLogger_t_l, DETAIL)
    End Sub

    Public Shared Function getLogger(ByVal _name As String) As UFSClientLogger
        Dim loggerInstance_t_ufs As UFSClientLogger = Nothing

        ' Makes a new wrapper on each call. Whether it writes depends only on the shared flags set
        ' by init.
        loggerInstance_t_ufs = New UFSClientLogger(NETLogger.GetLogger(_name))
        Return loggerInstance_t_ufs
    End Function

    ''' <summary>
    ''' used for setting the context in Log4j and so forth for resolving the DEBUG messages in the
    ''' log file
    ''' </summary>
    ''' <param name="_context">
    ''' a information in a string format to be used for identifying that particular 
    ''' context
    ''' </param>
    Public Shared Sub pushContext(ByVal _context As String)
        ' The entry is stored as given. Each logged line carries the top entry between
        ' parentheses.
        NETLogger.NDC.Push(_context)
    End Sub

    ''' <summary>
    ''' used to get the top of the stack from Log4j 
    ''' </summary>
    ''' <returns>
    ''' the latest context information in the top of the NDC stack of Log4j
    ''' </returns>
    Public Shared Function peekContext() As String
        ' An empty stack yields an empty string rather than the exception Stack.Peek throws.
        If (NETLogger.NDC.Count = 0) Then
            Return String.Empty
        End If

        Return CType(NETLogger.NDC.Peek(), String)
    End Function

    ''' <summary>
    ''' used to remove the context information in the top of the NDC stack maintained by 
    ''' log4j
    ''' </summary>
    Public Shared Sub popContext()
        ' Popping an empty stack does nothing here, so an extra pop does not throw.
        If Not (NETLogger.NDC.Count = 0) Then
            NETLogger.NDC.Pop()
        End If
    End Sub

    ''' <summary>
    ''' used to remove all the context information in the NDC stack of Log4j
    ''' </summary>
    Public Shared Sub removeContext()
        NETLogger.NDC.Clear()
    End Sub

    ''' <summary>
    ''' log the message at the debug level for the current category
    ''' </summary>
    ''' <param name="_msg">
    ''' the message to be displayed in the logging file
    ''' </param>
    Public Sub debug(ByVal _msg As Object)
        ' Either log being ON enables every level, with no level filter here. A Nothing message
        ' throws when NETLogger calls ToString on it.
        If (mainLogStatus_b = True) Or (detailLogStatus_b = True) Then _netLogger.Debug(_msg)
    End Sub

    ''' <summary>
    ''' log the message at the debug level with the exception stack trace
    ''' </summary>
    ''' <param name="_msg">
    ''' the messate to be displayed in the log file
    ''' </param>
    ''' <param name="_t">
    ''' the Throwable object that is returned from the application
    ''' </param>
    Public Sub debug(ByVal _msg As Object, ByVal _t As Exception)
        ' Only the exception's Message is written, after " - ". A Nothing exception throws.
        If (mainLogStatus_b = True) Or (detailLogStatus_b = True) Then _netLogger.Debug(_msg, _t)
    End Sub

    ''' <summary>
    ''' log the message at the info level for the current category
    ''' </summary>
    ''' <param name="_msg">
    ''' the message to be displayed in the log file
    ''' </param>
    Public Sub info(ByVal _msg As Object)
        If (mainLogStatus_b = True) Or (detailLogStatus_b = True) Then _netLogger.Info(_msg)
    End Sub

    ''' <summary>
    ''' log the message at the info level with the exception stack trace
    ''' </summary>
    ''' <param name="_msg">
    ''' the message to be displayed in the log file
    ''' </param>
    ''' <param name="_t">
    ''' a Throwable object that is returned from the application
    ''' </param>
    Public Sub info(ByVal _msg As Object, ByVal _t As Exception)
        If (mainLogStatus_b = True) Or (detailLogStatus_b = True) Then _netLogger.Info(_msg, _t)
    End Sub

    ''' <summary>
    ''' log the message at the warning level for the current category
    ''' </summary>
    ''' <param name="_msg">
    ''' the message to be displayed in the log file  
    ''' </param>
    Public Sub warn(ByVal _msg As Object)
        If (mainLogStatus_b = True) Or (detailLogStatus_b = True) Then _netLogger.Warn(_msg)
    End Sub

    ''' <summary>
    ''' log the message at the warning level with the exception stack trace
    ''' </summary>
    ''' <param name="_msg">
    ''' the message to be displayed in the log file
    ''' </param>
    ''' <param name="_t">
    ''' a Throwable object that is returned from the application
    ''' </param>
    Public Sub warn(ByVal _msg As Object, ByVal _t As Exception)
        If (mainLogStatus_b = True) Or (detailLogStatus_b = True) Then _netLogger.Warn(_msg, _t)
    End Sub

    ''' <summary>
    ''' log the message at the error level for the current category
    ''' </summary>
    ''' <param name="_msg">
    ''' the message to be displayed in the log file
    ''' </param>
    Public Sub [error](ByVal _msg As Object)
        If (mainLogStatus_b = True) Or (detailLogStatus_b = True) Then _netLogger.Error(_msg)
    End Sub

    ''' <summary>
    ''' log the message at the error level for the current category with the exception stack
    ''' trace
    ''' </summary>
    ''' <param name="_msg">
    ''' the message to be displayed in the log file
    ''' </param>
    ''' <param name="_t">
    ''' the Throwable object that is returned from the application
    ''' </param>
    Public Sub [error](ByVal _msg As Object, ByVal _t As Exception)
        If (mainLogStatus_b = True) Or (detailLogStatus_b = True) Then _netLogger.Error(_msg, _t)
    End Sub

    ''' <summary>
    ''' log the messate at the fatal level for the category
    ''' </summary>
    ''' <param name="_msg">
    ''' the messate to be displayed in the log files
    ''' </param>
    Public Sub fatal(ByVal _msg As Object)
        If (mainLogStatus_b = True) Or (detailLogStatus_b = True) Then _netLogger.Fatal(_msg)
    End Sub

    ''' <summary>
    ''' log the message at the fatal level for the category with the exception stack trace
    ''' </summary>
    ''' <param name="_msg">
    ''' the message to be displayed in the log files
    ''' </param>
    ''' <param name="_t">
    ''' a Throwable object that is returned from the application
    ''' </param>
    Public Sub fatal(ByVal _msg As Object, ByVal _t As Exception)
        If (mainLogStatus_b = True) Or (detailLogStatus_b = True) Then _netLogger.Fatal(_msg, _t)
    End Sub

    ''' <summary>
    ''' reads the input value for the log information and provides a boolean value for 
    ''' further processing within the system
    ''' </summary>
    ''' <param name="_configProp">
    ''' the info regarding the logging details
    ''' </param>
    ''' <param name="_logType">
    ''' identifies the basic property
    ''' </param>
    ''' <returns>
    ''' a boolean value which tells whether the log should be tracing
    ''' </returns>
    Protected Shared Function getLogStatus(ByVal _configProp As Hashtable, ByVal _logType As String) As Boolean
        Dim logStatusStr_t_s As String

        ' getProperty has already trimmed the value.
        logStatusStr_t_s = (getProperty(_configProp, _logType + LOG_STATUS))

        ' ToUpper makes the match case-insensitive, so "on" and "On" both count as ON.
        If (logStatusStr_t_s.ToUpper() = ON_STATUS) Then
            Return True
        Else

            If (logStatusStr_t_s.ToUpper() = OFF_STATUS) Then
                Return False
            Else
                ' The text also goes to the console, because no log file can be set up yet.
                System.Console.WriteLine(GlobalConstants.INVALID_VALUE_MSG + " " + _logType + LOG_STATUS)
                Throw New UFSInvalidValueForConfigParam(GlobalConstants.INVALID_VALUE_MSG + " " + _logType + LOG_STATUS)
            End If
        End If
    End Function

    ''' <summary>
    ''' configures the log for the input that has been provided
    ''' </summary>
    ''' <param name="_configProp">
    ''' the information to be used to log the values in the log file
    ''' </param>
    ''' <param name="_rootLogger">
    ''' identifies the location of the file which shall be used for configuring the resulting
    ''' log file
    ''' </param>
    ''' <param name="_logType">
    ''' identifies the dynamic property that is being used for configuring the log file by the method
    ''' </param>
    Protected Shared Sub configureForLog(ByVal _configProp As Hashtable, ByVal _rootLogger As NETLogger, ByVal _logType As String)
        Dim fileAppender_t_fa As NETLoggerRollingFileAppender

        Try
            ' The appender only stores the path. No file is opened here; the file is created on
            ' the first write.
            fileAppender_t_fa = New NETLoggerRollingFileAppender(getProperty(_configProp, _logType + LOG_FILE))
            ' The name becomes the key in NETLogger.Appenders, so MAIN and DETAIL stay distinct
            ' entries.
            fileAppender_t_fa.Name = _logType
            fileAppender_t_fa.Append = True
        Catch ex As System.IO.IOException
            System.Console.WriteLine("File IO problem with  " + _logType + LOG_FILE)
            Throw New UFSGeneralException("File IO problem with  " + _logType + LOG_FILE)
        End Try

        Try
            ' Caps how many rotated files are renamed. It is later cast to Short, so it must be at
            ' most 32767.
            fileAppender_t_fa.MaxBackupIndex = CInt(getProperty(_configProp, _logType + LOG_FILENUM))
        Catch ex As InvalidCastException
            System.Console.WriteLine(GlobalConstants.INVALID_VALUE_MSG + " " + _logType + LOG_FILENUM)
            Throw New UFSInvalidValueForConfigParam(GlobalConstants.INVALID_VALUE_MSG + " " + _logType + LOG_FILENUM)
        End Try

        Try
            ' Read through Long and then Integer, so a size above 2147483647 makes CInt overflow.
            fileAppender_t_fa.MaximumFileSize = CInt(CLng(getProperty(_configProp, _logType + LOG_FILESIZE)))
        Catch ex As InvalidCastException
            System.Console.WriteLine(GlobalConstants.INVALID_VALUE_MSG + " " + _logType + LOG_FILESIZE)
            Throw New UFSInvalidValueForConfigParam(GlobalConstants.INVALID_VALUE_MSG + " " + _logType + LOG_FILESIZE)
        End Try

        ' Added only after all three values convert, so a bad value leaves no partly configured
        ' appender.
        _rootLogger.AddAppender(fileAppender_t_fa)
    End Sub

    ''' <summary>
    ''' provides the property values as a string
    ''' </summary>
    ''' <param name="_configProp">
    ''' stores the values of properties of the log file
    ''' </param>
    ''' <param name="_prop">
    ''' the property which has to be returned as a string
    ''' </param>
    ''' <returns>
    ''' the value of the property that is being requested for in the appropriate format
    ''' </returns>
    Protected Shared Function getProperty(ByVal _configProp As Hashtable, ByVal _prop As String) As String
        ' A missing key gives Nothing. A value that is not a String makes CType throw.
        getProperty = CType(_configProp.Item(_prop), String)

        If (getProperty Is Nothing) Then
            System.Console.WriteLine(GlobalConstants.MISSING_PARAM_MSG + " " + _prop)
            Throw New UFSMissingConfigParam(GlobalConstants.MISSING_PARAM_MSG + " " + _prop)
        End If

        ' Surrounding spaces are dropped, so " ON " and "ON" read the same.
        Return getProperty.Trim()
    End Function
End Class
