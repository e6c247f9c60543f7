' Stand-in for the activation server, a licence server this machine lacks: it always refuses.
' It listens on 127.0.0.1 at the port given on its command line, prints each request's posted
' form on standard output, and answers every POST to /activate_trial.php with a result of 0
' and no expiry or signature, which the activation code reads as a refusal (-4).
Module ActivationServer

    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Console.WriteLine(New StreamReader(context.Request.InputStream).ReadToEnd())
            Dim answer As Byte() = {}
            If context.Request.HttpMethod = "POST" And context.Request.Url.AbsolutePath = "/activate_trial.php" Then
                answer = Encoding.UTF8.GetBytes("<activation><result>0</result></activation>")
                context.Response.ContentType = "text/xml"
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.OutputStream.Write(answer, 0, answer.Length)
            context.Response.Close()
        Loop
    End Sub

End Module
