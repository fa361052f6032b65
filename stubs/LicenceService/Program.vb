' Stand-in for the licence web service that LicenseManager.GetTrialCode posts to: it answers every
' request for a trial activation code with a refusal. Usage: LicenceServiceStandIn [port] (14331).
Imports System.Net
Imports System.Text

Module Program
    Sub Main(ByVal args() As String)
        Dim port As String = If(args.Length > 0, args(0), "14331")
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Licence service stand-in listening on 127.0.0.1:" & port)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim body As String = New IO.StreamReader(ctx.Request.InputStream).ReadToEnd()
            Dim trialID As String = Between(body, "<TrialID>", "</TrialID>")
            Dim reply As String = "<?xml version=""1.0"" encoding=""utf-8""?>" &
                "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                "<GetTrialActivationCodeResponse xmlns=""http://www.licensing.example/ncgen/""><GetTrialActivationCodeResult>" &
                "<TrialID>" & trialID & "</TrialID><ActivationCode></ActivationCode><Status>Refused: no trial is issued here</Status>" &
                "<ServerDate>" & Date.Today.ToString("yyyy-MM-dd") & "</ServerDate>" &
                "</GetTrialActivationCodeResult></GetTrialActivationCodeResponse></soap:Body></soap:Envelope>"
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(reply)
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Between(ByVal s As String, ByVal a As String, ByVal b As String) As String
        Dim i As Integer = s.IndexOf(a)
        If i < 0 Then Return ""
        i += a.Length
        Dim j As Integer = s.IndexOf(b, i)
        Return If(j < 0, "", s.Substring(i, j - i))
    End Function
End Module
