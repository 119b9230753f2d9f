' Drives test.aspx and its login control over HTTP; start.sh must have started the site and the certificate server stand-in.
Public Class LoginTests

    Private Const Site As String = "http://127.0.0.1:8080/test.aspx"
    Private Const RequestURL As String = "http://127.0.0.1:8081/request"
    ''' <summary>
    ''' Every Send in one test shares this container, so the site's session cookie carries over from
    ''' the certificate post to the later button click.
    ''' </summary>
    Private ReadOnly Cookies As New CookieContainer()

    Private Function Send(ByVal form As String) As HttpWebResponse
        Dim req As HttpWebRequest = DirectCast(WebRequest.Create(Site), HttpWebRequest)
        req.AllowAutoRedirect = False
        req.CookieContainer = Cookies
        ' Nothing means a plain GET. Otherwise the caller passes an already URL-encoded form body.
        If form IsNot Nothing Then
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(form)
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            req.GetRequestStream().Write(bytes, 0, bytes.Length)
        End If
        Return DirectCast(req.GetResponse(), HttpWebResponse)
    End Function

    Private Function Text(ByVal rsp As HttpWebResponse) As String
        Using reader As New StreamReader(rsp.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Disposes the response and asserts that the site redirected to the certificate server's
    ''' request page.
    ''' </summary>
    Private Sub AssertSentForACertificate(ByVal rsp As HttpWebResponse)
        Using rsp
            Assert.Equal(HttpStatusCode.Found, rsp.StatusCode)
            Assert.Equal(RequestURL, rsp.Headers("Location"))
        End Using
    End Sub

    ' Posts the page back as a click on the login control's image button.
    Private Function Click(ByVal page As String, ByVal button As String) As HttpWebResponse
        ' Reads a hidden field by matching id before value. A missing field, or a different
        ' attribute order, yields an empty string.
        Dim field As Func(Of String, String) = Function(name) HttpUtility.UrlEncode(Regex.Match(page, "id=""" & name & """ value=""([^""]*)""").Groups(1).Value)
        ' An image-button click is posted as name.x and name.y coordinates. %24 is the encoded "$"
        ' after the control's "Login" prefix.
        Return Send("__VIEWSTATE=" & field("__VIEWSTATE") & "&__EVENTVALIDATION=" & field("__EVENTVALIDATION") &
                    "&Login%24" & button & ".x=3&Login%24" & button & ".y=3")
    End Function

    <Fact>
    Public Sub TrustedClientIsSentForACertificateAndLogsInWithIt()
        ' A first visit without a certificate is redirected for one.
        AssertSentForACertificate(Send(Nothing))
        Dim page As String = Text(Send("Certificate=CERT-ALICE"))
        Assert.Contains("dramerix_btnLogin", page)
        Assert.DoesNotContain("btnFailedReset", page)
        ' The trailing "<" checks that nothing follows the username before the next tag.
        Assert.Contains("Client: ACME Username: alice<", Text(Click(page, "dramerix_btnLogin")))
    End Sub

    <Fact>
    Public Sub CertificateWithOnlyAClientLogsInWithoutUsername()
        Assert.Contains("Client: ACME Username: <", Text(Click(Text(Send("Certificate=CERT-ACME")), "dramerix_btnLogin")))
    End Sub

    <Fact>
    Public Sub UnknownCertificateFailsAndResetSendsBackForAnother()
        Dim page As String = Text(Click(Text(Send("Certificate=UNKNOWN")), "dramerix_btnLogin"))
        Assert.Contains("btnFailedReset", page)
        Assert.DoesNotContain("dramerix_btnLogin", page)
        Assert.Contains("Username: Failed<", page)
        ' Reset starts the certificate round trip over.
        AssertSentForACertificate(Click(page, "btnFailedReset"))
    End Sub

    <Fact>
    Public Sub UntrustedClientGetsThePageWithNeitherButton()
        Using client As New TcpClient(New IPEndPoint(IPAddress.Parse("127.0.0.2"), 0))
            client.Connect("127.0.0.1", 8080)
            Dim request() As Byte = Encoding.ASCII.GetBytes("GET /test.aspx HTTP/1.0" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & vbCrLf)
            client.GetStream().Write(request, 0, request.Length)
            Dim answer As String = New StreamReader(client.GetStream()).ReadToEnd()
            Assert.StartsWith("HTTP/1.1 200", answer)
            Assert.DoesNotContain("dramerix_btnLogin", answer)
            Assert.DoesNotContain("btnFailedReset", answer)
        End Using
    End Sub

End Class
