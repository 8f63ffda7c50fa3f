' Writes leveled log lines to one or more size-capped text files and renames older files when a
' write would push a file past its cap. GetLogger hands out named instances that all share one
' appender table, so appenders registered on the first logger receive output from every logger.
' Each level method builds a message string and calls LogWithAppender. LogWithAppender reads the
' top of the shared NDC context stack and calls SaveToLog once per appender. SaveToLog formats the
' line, rotates files if the size cap would be passed, then appends the line.
Imports System.IO
Public Class NETLogger
#Region " Private variables Declarations "
    Private Const CONST_DEBUG As String = "Debug"
    Private Const CONST_INFO As String = "Info"
    Private Const CONST_WARN As String = "Warn"
    Private Const CONST_ERROR As String = "Error"
    Private Const CONST_FATAL As String = "Fatal"
    ''' <summary>
    ''' The first logger GetLogger creates; every later logger reuses its Appenders table.
    ''' </summary>
    Public Shared objLoggerSingleton As NETLogger
    Private instanceName As String
#End Region

#Region " Public variables Declarations "

    ''' <summary>
    ''' Keyed by appender Name. For every logger except the first, GetLogger replaces this with the
    ''' first logger's table, so it is shared rather than per instance.
    ''' </summary>
    Public Appenders As New Hashtable
    Public Shared bLoggerAlreadyExists As Boolean = False
    Public Shared ClassNameCollection As New Hashtable
    ''' <summary>
    ''' Context stack shared by all loggers; only its top entry is written, inside the parentheses
    ''' of each line.
    ''' </summary>
    Public Shared NDC As New Stack
#End Region

#Region " File Creation structure "
    ''' <summary>
    ''' Holds the three paths one file passes through during rotation: its current name, its final
    ''' numbered name, and a unique temporary name used in between.
    ''' </summary>
    Private Class clsFile
#Region " Public variables Declarations "
        Public oldName As String
        Public newName As String
        Public tempName As String
#End Region

#Region " Constructor "
        Public Sub New()


        End Sub ' New()

        Public Sub New(ByVal paramOldName As String, ByVal paramNewName As String, ByVal paramTempName As String)
            oldName = paramOldName
            newName = paramNewName
            tempName = paramTempName
        End Sub

#End Region

    End Class
#End Region

#Region " Constructor "
    Private Sub New()


    End Sub ' New()

    Private Sub New(ByVal _paramInstanceName As String)
        instanceName = _paramInstanceName
    End Sub
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' The first call fixes the first logger's name. Example: GetLogger("root") twice returns the
    ''' same object, while GetLogger("A") then returns a new logger named "A" that shares the table
    ''' from "root".
    ''' </summary>
    Public Shared Function GetLogger(ByVal _paramName As String) As NETLogger
        If Not bLoggerAlreadyExists Then
            bLoggerAlreadyExists = True
            objLoggerSingleton = New NETLogger
            objLoggerSingleton.instanceName = _paramName
        End If
        If objLoggerSingleton.instanceName = _paramName Then Return objLoggerSingleton
        Dim objLogger As New NETLogger(_paramName)
        ' Assigns the reference, so appenders added later through the first logger are seen here
        ' too.
        objLogger.Appenders = objLoggerSingleton.Appenders
        Return objLogger
    End Function


#End Region

#Region " Logging Message "

#Region " Debug "

    Public Sub Debug(ByVal _paramMessage As Object)

        LogWithAppender(CONST_DEBUG, instanceName, _paramMessage.ToString)

    End Sub

    ''' <summary>
    ''' Exception overloads append " - " and the exception's Message only, not its stack trace.
    ''' </summary>
    Public Sub Debug(ByVal _paramMessage As Object, ByVal e As Exception)

        LogWithAppender(CONST_DEBUG, instanceName, _paramMessage.ToString + " - " + e.Message.ToString)

    End Sub

#End Region

#Region " Info "
    Public Sub Info(ByVal _paramMessage As Object)

        LogWithAppender(CONST_INFO, instanceName, _paramMessage.ToString)

    End Sub

    Public Sub Info(ByVal _paramMessage As Object, ByVal e As Exception)

        LogWithAppender(CONST_INFO, instanceName, _paramMessage.ToString + " - " + e.Message.ToString)

    End Sub

#End Region

#Region " Warn "
    Public Sub Warn(ByVal _paramMessage As Object)

        LogWithAppender(CONST_WARN, instanceName, _paramMessage.ToString)

    End Sub

    Public Sub Warn(ByVal _paramMessage As Object, ByVal e As Exception)

        LogWithAppender(CONST_WARN, instanceName, _paramMessage.ToString + " - " + e.Message.ToString)

    End Sub

#End Region

#Region " Error "
    Public Sub [Error](ByVal _paramMessage As Object)

        LogWithAppender(CONST_ERROR, instanceName, _paramMessage.ToString)

    End Sub

    Public Sub [Error](ByVal _paramMessage As Object, ByVal e As Exception)

        LogWithAppender(CONST_ERROR, instanceName, _paramMessage.ToString + " - " + e.Message.ToString)

    End Sub

#End Region

#Region " Fatal "
    Public Sub Fatal(ByVal _paramMessage As Object)

        LogWithAppender(CONST_FATAL, instanceName, _paramMessage.ToString)

    End Sub

    Public Sub Fatal(ByVal _paramMessage As Object, ByVal e As Exception)

        LogWithAppender(CONST_FATAL, instanceName, _paramMessage.ToString + " - " + e.Message.ToString)

    End Sub

#End Region

#End Region

#Region " SaveToLog "
    Public Sub SaveToLog(ByVal sType As String, ByVal sClass As String, ByVal sContext As String, ByVal sMessage As String, ByVal sPath As String, ByVal iMaxSize As Long, ByVal iMaxFiles As Short)

        Try

            Dim bAlreadyExists As Boolean = False
            Dim objSW As StreamWriter
            Dim iFilesCount As Short
            Dim iMaxIndex As Integer
            Dim iCurrentFileSize As Long = 0
            Dim sNewText, sPathDir, sName, sExt, sFilter, sAux As String
            Dim objFileInfo As FileInfo
            Dim arrFiles() As String

            If File.Exists(sPath) Then
                objFileInfo = New FileInfo(sPath)
                iCurrentFileSize = objFileInfo.Length
                bAlreadyExists = True
            End If

            'Assuming that the size of SType won't be greater than 5
            sType &= StrDup(5 - sType.Length, " ")

            ' Example: "2024-01-31 09:05:00 Info  [A]  (ctx) started"; the parentheses are empty
            ' when no context is pushed.
            sNewText = Format(Now, "yyyy-MM-dd HH:mm:ss ") & sType & " [" & sClass & "]  (" & sContext & ") " & sMessage
            ' Adds the file's byte length to the new line's character count, e.g. 990 + 20 > 1000
            ' triggers rotation, while an absent file counts as 0.
            If iCurrentFileSize + sNewText.Length > iMaxSize Then

                'Getting the list of files in the path
                sPathDir = Path.GetDirectoryName(sPath)
                sName = Path.GetFileNameWithoutExtension(sPath)
                sExt = Path.GetExtension(sPath)
                ' For C:\logs\app.log the pattern is "app????.log".
                sFilter = sName & "????" & sExt
                arrFiles = Directory.GetFiles(sPathDir, sFilter)
                ' The ordinal order decides which matches are renamed and which number each
                ' receives.
                Array.Sort(arrFiles, StringComparer.Ordinal)
                iFilesCount = arrFiles.GetLength(0)

                Dim sList As New SortedList
                Dim objFile As clsFile
                Dim sFullPath, sFileTemp, sFileOrig As String
                ' Example: 5 matches with iMaxFiles 3 renames only the first three sorted matches,
                ' to app0000.log, app0001.log and app0002.log; the rest stay as they are.
                iMaxIndex = CType(IIf(iFilesCount < iMaxFiles, iFilesCount, iMaxFiles), Integer)
                For indice As Short = 0 To iMaxIndex - 1
                    sFullPath = Path.Combine(sPathDir, sName & indice.ToString("0000") & sExt)
                    sFileTemp = Path.Combine(sPathDir, Guid.NewGuid.ToString & sExt)
                    objFile = New clsFile(arrFiles(indice), sFullPath, sFileTemp)
                    ' Keyed by old path; GetFiles returns distinct paths, so Add does not meet a
                    ' duplicate key.
                    sList.Add(arrFiles(indice), objFile)
                Next


                ' First pass moves every selected file to its temporary name. This frees all
                ' numbered names before any file takes one, so no rename lands on a file still
                ' waiting to move.
                For Each oItem As DictionaryEntry In sList
                    sFileOrig = CType(oItem.Value, clsFile).tempName
                    sFileTemp = CType(oItem.Value, clsFile).oldName

                    If (File.Exists(sFileOrig)) Then
                        File.Delete(sFileOrig)
                    End If
                    ' File.Move fails if the destination exists, which is why the target is
                    ' deleted first.
                    File.Move(sFileTemp, sFileOrig)


                Next

                ' Second pass moves each temporary file to its numbered name.
                For Each oItem As DictionaryEntry In sList

                    sAux = CType(oItem.Value, clsFile).tempName
                    sFileOrig = CType(oItem.Value, clsFile).newName

                    If (File.Exists(sFileOrig)) Then
                        File.Delete(sFileOrig)
                    End If

                    File.Move(sAux, sFileOrig)

                Next



            End If

            ' Opens in append mode, creating the file if rotation moved it away or it never
            ' existed.
            objSW = New StreamWriter(sPath, True)

            objSW.WriteLine(sNewText)

            objSW.Flush()
            objSW.Close()

            objSW = Nothing


        Catch e As Exception
            Throw e
        End Try
    End Sub
#End Region

#Region " Own  Methods "

    Public Sub AddAppender(ByVal _paramAppender As NETLoggerRollingFileAppender)
        ' Hashtable.Add throws on a duplicate key, so each appender Name can be registered only
        ' once in the shared table.
        Appenders.Add(_paramAppender.Name, _paramAppender)
    End Sub

    ''' <summary>
    ''' Writes the same line to every appender's file. The context is read again before each write.
    ''' </summary>
    Public Sub LogWithAppender(ByVal _paramType As String, ByVal _paramName As String, ByVal _paramMessage As String)
        Try
            Dim objAppenderDic As DictionaryEntry
            Dim sContext As String
            Dim objAppender As NETLoggerRollingFileAppender
            For Each objAppenderDic In Appenders
                objAppender = CType(objAppenderDic.Value, NETLoggerRollingFileAppender)
                sContext = String.Empty
                If NETLogger.NDC.Count > 0 Then
                    sContext = NETLogger.NDC.Peek.ToString
                End If
                ' MaxBackupIndex must fit in a Short, or this conversion throws.
                SaveToLog(_paramType, _paramName, sContext, _paramMessage.ToString, objAppender.LogFile, objAppender.MaximumFileSize, CType(objAppender.MaxBackupIndex, Short))
            Next
        Catch e As Exception
            Throw e
        End Try
    End Sub


#End Region

End Class
