Imports System.Net
Imports System.Text.RegularExpressions

' Job P1 through part 002's page on the host (/Cumple): the form with its captcha, and a wrong
' captcha. The captcha keeps machines out, so the tests go no further (tests/Connections goes on
' behind it).
Public Class PromotionPageTests

    ''' <summary>
    ''' The cookie container is shared by every Page call of one test instance, so a POST stays in
    ''' the session whose view state and captcha it sends back.
    ''' </summary>
    Private ReadOnly cookies As New CookieContainer()

    ''' <summary>
    ''' Page GETs index.aspx, or POSTs form when one is given. The form must already be URL-encoded.
    ''' </summary>
    Private Function Page(Optional ByVal form As String = Nothing) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(Url & "Cumple/index.aspx"), HttpWebRequest)
        request.CookieContainer = cookies
        request.UserAgent = "Mozilla/5.0 (X11; Linux x86_64)"
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using body As New StreamWriter(request.GetRequestStream())
                body.Write(form)
            End Using
        End If
        Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' The image path is "captcha/" plus 14 digits, 32 hex characters and ".jpeg". The result is ""
    ''' when the page has none, because an unmatched group's Value is empty.
    ''' </summary>
    Private Shared Function Captcha(ByVal html As String) As String
        Return Regex.Match(html, "src=""(captcha/captcha\d{14}[0-9a-f]{32}\.jpeg)""").Groups(1).Value
    End Function

    ''' <summary>
    ''' The pattern needs name, id and value in that order with both attributes equal to name. The
    ''' value is escaped for a form body, or "" if it is absent.
    ''' </summary>
    Private Shared Function Hidden(ByVal html As String, ByVal name As String) As String
        Return Uri.EscapeDataString(Regex.Match(html, "name=""" & name & """ id=""" & name & """ value=""([^""]*)""").Groups(1).Value)
    End Function

    <Fact>
    Public Sub P1_FormShowsACaptchaAndAWrongOneGetsANewOne()
        ' The page fetched without this session's cookies must also show a captcha.
        Assert.NotEqual("", Captcha(Host.Fetch("Cumple/index.aspx")))
        Dim first As String = Page()
        Dim image As String = Captcha(first)
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.UserAgent) = "Mozilla/5.0 (X11; Linux x86_64)"
            Dim jpeg As Byte() = client.DownloadData(Url & "Cumple/" & image)
            ' FF D8 is the start-of-image marker every JPEG file begins with.
            Assert.Equal({&HFF, &HD8}, {jpeg(0), jpeg(1)})
        End Using
        Threading.Thread.Sleep(1100)
        ' The post sends back the first page's view state and event validation with a promotion
        ' code and a captcha text the test expects to be wrong.
        Dim second As String = Page("__VIEWSTATE=" & Hidden(first, "__VIEWSTATE") & "&__EVENTVALIDATION=" & Hidden(first, "__EVENTVALIDATION") &
                                    "&txtCodigo=CUM4R9XB&txtCaptcha=xxxxxx&btnActivarPromocion=" & Uri.EscapeDataString("Activar promoción"))
        Assert.NotEqual("", Captcha(second))
        Assert.NotEqual(image, Captcha(second))
        Assert.DoesNotContain("alert(", second)
        ' The promotion code keeps estado "I" after the refusal.
        Assert.Equal("I", Stored("cob_bvirtual", "select estado from bv_codigo_campania where codigo = 'CUM4R9XB'"))
    End Sub
End Class
