Imports System.Threading
Imports System.IO
Imports System.Configuration
Imports System.Exception

Public Class common

  ''' <summary>
  ''' Blocks the calling thread for the given number of seconds; a value of 0 only yields the
  ''' thread. Any negative value makes Thread.Sleep throw, and values above 2147483 seconds overflow
  ''' the multiplication.
  ''' </summary>
  Public Shared Sub wait(ByVal seconds As Integer)
    Thread.Sleep(seconds * 1000)
    Dim th As Thread = Nothing
  End Sub

  Public Shared Sub writeToLog(ByVal txt As String)
  End Sub

  ''' <summary>
  ''' Appends one timestamped line to a daily file whose path is the PathLogWS setting followed by
  ''' yyyyMMdd.log, so the setting must end with a path separator. Any error is swallowed, so
  ''' logging never breaks the caller.
  ''' </summary>
  Public Shared Sub writeToBULog(ByVal txt As String)
    Try
      Dim tw As StreamWriter = New StreamWriter(ConfigurationSettings.AppSettings.Get("PathLogWS") & Now.ToString("yyyyMMdd") & ".log", True)
      tw.WriteLine(Now.ToString & " : " & txt)
      tw.Close()
      tw = Nothing

    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Appends txt to PathLogWS_ESB +
  ''' yyyyMMdd\CodTran_&lt;code&gt;\Agencia_&lt;agency&gt;\yyyyMMdd.log, creating each missing
  ''' folder level first. Any error is swallowed.
  ''' </summary>
  Public Shared Sub writeToBULog_ESB(ByVal txt As String, ByVal CodTran As String, ByVal Agencia As String)
    Try
      Dim PathFile As String = ConfigurationSettings.AppSettings.Get("PathLogWS_ESB") + System.DateTime.Now.ToString("yyyyMMdd")
      Dim NumCodTran As String = ""
      If Not System.IO.Directory.Exists(PathFile) Then
        System.IO.Directory.CreateDirectory(PathFile)
      End If

      NumCodTran = CodTran
      If Not System.IO.Directory.Exists(PathFile & "\CodTran_" & NumCodTran) Then
        System.IO.Directory.CreateDirectory(PathFile & "\CodTran_" & NumCodTran)
      End If

      PathFile = PathFile & "\CodTran_" & NumCodTran & "\Agencia_" & Agencia
      If Not System.IO.Directory.Exists(PathFile) Then
        System.IO.Directory.CreateDirectory(PathFile)
      End If
      PathFile = PathFile & "\"

      Dim tw As StreamWriter = New StreamWriter(PathFile + Now.ToString("yyyyMMdd") + ".log", True)
      tw.WriteLine(txt)
      tw.Close()
      tw = Nothing

    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Puts placeholder values into four elements of the document's second child node. If an element
  ''' is missing, Item returns Nothing and the assignment throws to the caller.
  ''' </summary>
  Public Shared Sub llenarNodosParaEvitarNull(ByRef xmldoc As Xml.XmlDocument)
    Dim mainNode As Xml.XmlNode = xmldoc.ChildNodes.Item(1)
    mainNode.Item("CONTADOR-EEGSA").InnerXml = "0"
    mainNode.Item("NOMBRE").InnerXml = " "
    mainNode.Item("DIRECCION").InnerXml = " "
    mainNode.Item("FECHA-FACTURA").InnerXml = " "

    mainNode = Nothing
  End Sub


End Class
