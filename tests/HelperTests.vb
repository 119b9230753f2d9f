''' <summary>
''' Unit tests for three helper classes, each test standing alone. The web-data test runs a local
''' HttpListener on a background task that serves two prepared responses while Conector.GetWebData
''' fetches them. The certificate-policy test and the two SafeSQL tests call the helpers directly,
''' with no server.
''' </summary>
Public Class HelperTests

    <Fact>
    Public Sub GetWebDataDecodesTheTextByTheCharsetOfItsContentTypeAndUtf8WithoutOne()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:8090/")
        listener.Start()
        ' The task answers exactly two requests, in order: Latin-1 bytes with the charset named,
        ' then UTF-8 bytes with none. "é" is one byte in Latin-1 and two in UTF-8, so decoding
        ' either response with the wrong encoding would not give "Café".
        Dim server As Task = Task.Run(
            Sub()
                For Each charset As String In {"iso-8859-1", Nothing}
                    Dim context As HttpListenerContext = listener.GetContext()
                    Dim bytes() As Byte = Encoding.GetEncoding(If(charset, "utf-8")).GetBytes("Café")
                    context.Response.ContentType = "text/html" & If(charset Is Nothing, "", "; charset=" & charset)
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                    context.Response.Close()
                Next
            End Sub)
        Try
            Assert.Equal("Café", New Conector().GetWebData("http://127.0.0.1:8090/"))
            Assert.Equal("Café", New Conector().GetWebData("http://127.0.0.1:8090/"))
        Finally
            ' Stopping in Finally frees the 8090 prefix even when an assertion fails.
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub CertPolicyAcceptsOnlyACertificateWithNoProblem()
        Dim policy As New CertPolicy()
        ' No certificate or request objects are needed here; only the problem code changes, and
        ' zero is the only value accepted.
        Assert.True(policy.CheckValidationResult(Nothing, Nothing, Nothing, 0))
        Assert.False(policy.CheckValidationResult(Nothing, Nothing, Nothing, &H800B0109)) ' untrusted root
        Assert.False(policy.CheckValidationResult(Nothing, Nothing, Nothing, &H800B0101)) ' expired
        Assert.False(policy.CheckValidationResult(Nothing, Nothing, Nothing, &H800B010F)) ' name mismatch
    End Sub

    <Fact>
    Public Sub SimpleSafeSQLDoublesAQuote()
        Assert.Equal("O''Brien", New SafeSQL().SimpleSafeSQL("O'Brien"))
    End Sub

    <Fact>
    Public Sub SafeSQLEncodesQuoteCommentSlashAndAsteriskAndDecodeGivesTheOriginalBack()
        Dim escaper As New SafeSQL()
        Dim encoded As String = escaper.SafeSQL("x' -- /* y */")
        ' Each quote, hyphen, slash and asterisk becomes % plus its two-digit hex ASCII code,
        ' while letters and spaces are unchanged.
        Assert.Equal("x%27 %2D%2D %2F%2A y %2A%2F", encoded)
        Assert.Equal("x' -- /* y */", escaper.decodeSafeSQL(encoded))
    End Sub

End Class
