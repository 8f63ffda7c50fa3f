' Turns an incoming request XML into a call on TALLETRA_ESB.DrameRix and writes the reply back
' into the same document. The transaction code, branch and teller are read from the request
' element's attributes. The code picks a text template under XML/ and two pipe-separated mapping
' lists from app settings. The input list fills template placeholders from the request's child
' elements, and after a successful reply the output list copies reply fields back into those
' elements. The thread-static fields are rewritten at the start of each call and read only within
' it.
Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports System.Xml
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Configuration
Imports System.Web.Mail.SmtpMail
Imports System.Security

Public Class wsBAMESB01

    ''' <summary>
    ''' ThreadStatic gives each thread its own copy, so concurrent requests on different threads do
    ''' not overwrite each other's values.
    ''' </summary>
    <ThreadStatic()> Private Shared NoAgencia As String
    <ThreadStatic()> Private Shared NoCajero As String
    <ThreadStatic()> Private Shared NoTran As String

    Public Shared Function TransaccionESB(ByVal jTellerXML As String) As String

        Dim doc As New XmlDocument
        Dim Tran As String
        Dim Inp As String
        Dim Otp As String
        Dim H As XmlNode
        Dim InpSplit() As String
        Dim OtpSplit() As String
        Dim TranSplit() As String
        Dim XmlFile As String
        Dim MyFile As StreamReader
        Dim XmlPlanoIn As String
        Dim MyTalletra As TALLETRA_ESB.DrameRix
        Dim XmlResponse As XmlDocument
        Dim sRes As String
        Dim LPitem As String
        Dim OItem As String
        Dim OtpMes As String

        Dim TranString As String

        Try

            doc.LoadXml(jTellerXML)

            ' ChildNodes(1) is the second top-level node, normally the element after the XML
            ' declaration. A missing attribute throws here, and the outer Catch reports it.
            NoTran = doc.ChildNodes(1).Attributes("code").InnerText
            NoAgencia = doc.ChildNodes(1).Attributes("agencia").InnerText
            ' Mid keeps at most the first four characters, so "123456" becomes "1234".
            NoCajero = Mid(doc.ChildNodes(1).Attributes("cajero").InnerText, 1, 4)

            H = doc.ChildNodes.Item(1)

            Try

                ' A code of "12" becomes "Tran0012", which names the template file and the
                ' "Tran0012In"/"Tran0012Out" settings. A non-numeric code throws and goes to the
                ' inner Catch.
                Tran = String.Format("Tran{0:0000}", CInt(NoTran))

                Inp = ConfigurationSettings.AppSettings.Get(Tran & "In")
                Otp = ConfigurationSettings.AppSettings.Get(Tran + "Out")

                XmlFile = HttpContext.Current.Server.MapPath("./XML/" & Tran & ".txt")
                MyFile = New StreamReader(XmlFile)

                XmlPlanoIn = MyFile.ReadToEnd
                MyFile.Close()

                ' Each item has the form "source^target". If a setting is absent, Split throws on
                ' Nothing.
                InpSplit = Inp.Split(New Char() {"|"})
                OtpSplit = Otp.Split(New Char() {"|"})

                ' Values are XML-escaped before substitution so characters like "<" or "&" cannot
                ' break the template's markup.
                XmlPlanoIn = XmlPlanoIn.Replace("%Usuario%", SecurityElement.Escape(NoCajero)).Replace("%Agencia%", SecurityElement.Escape(NoAgencia)).Replace("%IP%", SecurityElement.Escape(HttpContext.Current.Request.ServerVariables("REMOTE_ADDR").ToString))

                For Each OItem In InpSplit

                    ' For item "CUENTA^NumCuenta", the placeholder %NumCuenta% gets the escaped
                    ' text of the request child element CUENTA. A missing element throws.
                    TranString = String.Format("%{0}%", OItem.Split(New Char() {"^"})(1))
                    XmlPlanoIn = XmlPlanoIn.Replace(TranString, SecurityElement.Escape(H(OItem.Split(New Char() {"^"})(0)).InnerText))

                Next

                MyTalletra = New TALLETRA_ESB.DrameRix
                XmlResponse = New XmlDocument

                sRes = MyTalletra.XMLIn(XmlPlanoIn)
                XmlResponse.LoadXml(sRes)


                OtpMes = ""

                ' Both "0" and an empty code count as success. If the CodigoError node is absent,
                ' the call throws into the inner Catch.
                If XmlResponse.SelectSingleNode("//Transaccion/CodigoError").InnerText = "0" Or XmlResponse.SelectSingleNode("//Transaccion/CodigoError").InnerText = "" Then

                    For Each LPitem In OtpSplit

                        ' For output item "Datos/SALDO-FINAL^QN20", the value at
                        ' //Transaccion/Datos/SALDO-FINAL overwrites the request's QN20 element.
                        TranString = String.Format("//Transaccion/{0}", LPitem.Split(New Char() {"^"})(0))
                        H(LPitem.Split(New Char() {"^"})(1)).InnerText = XmlResponse.SelectSingleNode(TranString).InnerText

                        ' The label is the last path segment with hyphens turned to spaces, giving
                        ' the line "SALDO FINAL: value".
                        TranSplit = LPitem.Split(New Char() {"^"})(0).Replace("-", " ").Split(New Char() {"/"})
                        OtpMes += TranSplit(UBound(TranSplit)) & ": " & XmlResponse.SelectSingleNode(TranString).InnerText & vbCrLf

                    Next

                    jTellerCommon.addJTellerNodes(doc, "0", "", "S", OtpMes)

                Else

                    jTellerCommon.addJTellerNodes(doc, "1", "Transacción no operada por: " & XmlResponse.SelectSingleNode("//Transaccion/MensajeError").InnerText, "N", "0")

                End If

            Catch ex As Exception

                ' Covers template, settings, mapping and reply errors, which are reported inside
                ' the document rather than thrown.
                jTellerCommon.addJTellerNodes(doc, "1", "Transacción no válida para llamar al web service:::" & ex.Message, "N", "0")

            End Try

        Catch ex As Exception

            jTellerCommon.addJTellerNodes(doc, 1, "ERROR:" & ex.Message, "N", "0")

        End Try

        ' The request document is always returned, now annotated with the outcome.
        Return doc.OuterXml

    End Function

End Class
