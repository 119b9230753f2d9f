'/**********************************************
'* Stand-in for the DRAMERIX certificate server that the login control calls (DRAMERIX_Request_URL and
'* DRAMERIX_Response_URL in the site's Web.config); the real sign-in service can't be had here.
'* GET /request: a form that posts the field Certificate to the site page (first argument).
'* POST /response, body certificate=...: "TRUE," and the rest of the certificate's line in certificates.txt, or "FALSE".
'**********************************************/
Module CertificateServer

    Sub Main(ByVal args() As String)
        Dim sitePage As String = If(args.Length > 0, args(0), "http://127.0.0.1:8080/test.aspx")
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:8081/")
        listener.Start()
        Console.WriteLine("Certificate server stand-in on http://127.0.0.1:8081/, posting back to " & sitePage)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As String
            If context.Request.Url.AbsolutePath = "/response" Then
                Dim body As String = New StreamReader(context.Request.InputStream).ReadToEnd()
                answer = Validate(HttpUtility.ParseQueryString(body)("certificate"))
                context.Response.ContentType = "text/plain"
            Else
                answer = "<html><body><form method=""post"" action=""" & HttpUtility.HtmlAttributeEncode(sitePage) & """>" &
                    "Certificate: <input type=""text"" name=""Certificate"" /> <input type=""submit"" value=""Send"" /></form></body></html>"
                context.Response.ContentType = "text/html"
            End If
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(answer)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Validate(ByVal certificate As String) As String
        Dim line As String
        For Each line In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "certificates.txt"))
            Dim fields() As String = Split(line, ",", 2)
            If UBound(fields) = 1 AndAlso fields(0) = certificate Then Return "TRUE," & fields(1)
        Next
        Return "FALSE"
    End Function

End Module
