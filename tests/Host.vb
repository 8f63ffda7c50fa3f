Imports System.Net
Imports System.Security
Imports System.Xml

' Reaches the running program (started by ./start.sh) on 127.0.0.1:8080 as the teller system does.
Public Module Host
    Public Const Url As String = "http://127.0.0.1:8080/"
    Public Const ServiceNamespace As String = "http://webservices.example/wspagosenlinea"

    ' A jTeller request: the root with its attributes (agencia, cajero and code first: some handlers
    ' read them by position), VALIDACION, SECUENCIA and the given fields as name, value pairs.
    Public Function Request(ByVal code As String, ByVal validacion As String, ByVal secuencia As String, ByVal ParamArray fields() As String) As String
        Dim body As New Text.StringBuilder()
        For i As Integer = 0 To fields.Length - 2 Step 2
            body.Append("<" & fields(i) & ">" & SecurityElement.Escape(fields(i + 1)) & "</" & fields(i) & ">")
        Next
        Return "<?xml version=""1.0"" encoding=""utf-8""?><transaction agencia=""1"" cajero=""1044"" code=""" & code & """ " &
               "secuencia=""1"" time-recwsbco="""" time-senwsbco=""""><VALIDACION>" & validacion & "</VALIDACION><SECUENCIA>" & secuencia &
               "</SECUENCIA>" & body.ToString() & "</transaction>"
    End Function

    ' PAGOSENLINEA.XMLIn over SOAP 1.1; the reply's jTeller document.
    Public Function XMLIn(ByVal jTellerRequest As String) As XmlDocument
        Dim result As New XmlDocument()
        result.LoadXml(XMLInText(jTellerRequest))
        Return result
    End Function

    ' The reply of XMLIn as the text it is.
    Public Function XMLInText(ByVal jTellerRequest As String) As String
        Return Invoke("WebService1.asmx", ServiceNamespace, "XMLIn", "xml", jTellerRequest)
    End Function

    ' A WebMethod of a service on the host over SOAP 1.1, with its arguments as name, value pairs;
    ' the text of its result.
    Public Function Invoke(ByVal asmx As String, ByVal ns As String, ByVal method As String, ByVal ParamArray args() As String) As String
        Dim body As New Text.StringBuilder()
        For i As Integer = 0 To args.Length - 2 Step 2
            body.Append("<" & args(i) & ">" & SecurityElement.Escape(args(i + 1)) & "</" & args(i) & ">")
        Next
        Dim envelope As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"">" &
            "<soap:Body><" & method & " xmlns=""" & ns & """>" & body.ToString() & "</" & method & "></soap:Body></soap:Envelope>"
        Using client As New WebClient()
            client.Encoding = Text.Encoding.UTF8
            client.Headers("Content-Type") = "text/xml; charset=utf-8"
            client.Headers("SOAPAction") = """" & ns.TrimEnd("/"c) & "/" & method & """"
            Dim reply As New XmlDocument()
            reply.LoadXml(client.UploadString(Url & asmx, envelope))
            Dim result As XmlNodeList = reply.GetElementsByTagName(method & "Result")
            Return If(result.Count = 0, Nothing, result(0).InnerText)
        End Using
    End Function

    Public Function Fetch(ByVal path As String) As String
        Using client As New WebClient()
            client.Encoding = Text.Encoding.UTF8
            Return client.DownloadString(Url & path)
        End Using
    End Function

    ' The first value a query gives on one of the bank's databases (through the TDS stand-in), to
    ' check what a job stored.
    Public Function Stored(ByVal database As String, ByVal sql As String) As Object
        Using cn As New SqlClient.SqlConnection("Data Source=127.0.0.1,14330;Initial Catalog=" & database & ";User ID=program;Password=program;Encrypt=false")
            cn.Open()
            Using cmd As New SqlClient.SqlCommand(sql, cn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ' The text of a child of the reply's root, as the teller system reads it.
    Public Function Field(ByVal reply As XmlDocument, ByVal name As String) As String
        Return reply.ChildNodes(1)(name).InnerText
    End Function
End Module
