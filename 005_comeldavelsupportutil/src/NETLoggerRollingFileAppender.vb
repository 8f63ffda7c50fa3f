''' <summary>
''' Holds the settings for one log destination: the file path, the Name used as its key in
''' NETLogger's shared appender table, a size cap and a rotation count. NETLogger.LogWithAppender
''' reads LogFile, MaximumFileSize and MaxBackupIndex for each write.
''' </summary>
Public Class NETLoggerRollingFileAppender
#Region " Private variables Declarations "
    Private _name As String
    Private _logFile As String
    Private _maxBackupIndex As Integer
    Private _maximumFileSize As Integer
    Private _append As Boolean
#End Region
#Region " Public Properties "
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property


    Public Property LogFile() As String
        Get
            Return _logFile
        End Get
        Set(ByVal Value As String)
            _logFile = Value
        End Set
    End Property


    ''' <summary>
    ''' Caps how many matching files SaveToLog renames during rotation.
    ''' </summary>
    Public Property MaxBackupIndex() As Integer
        Get
            Return _maxBackupIndex
        End Get
        Set(ByVal Value As Integer)
            _maxBackupIndex = Value
        End Set
    End Property


    ''' <summary>
    ''' Compared in SaveToLog with the current file's byte length plus the new line's character
    ''' count.
    ''' </summary>
    Public Property MaximumFileSize() As Integer
        Get
            Return _maximumFileSize
        End Get
        Set(ByVal Value As Integer)
            _maximumFileSize = Value
        End Set
    End Property


    Public Property Append() As Boolean
        Get
            Return _append
        End Get
        Set(ByVal Value As Boolean)
            _append = Value
        End Set
    End Property
#End Region

#Region " Constructor "
    Public Sub New()


    End Sub ' New()

    Public Sub New(ByVal _paramLogFile As String)
        _logFile = _paramLogFile
    End Sub


#End Region

End Class
