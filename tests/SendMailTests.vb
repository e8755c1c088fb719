''' <summary>
''' Tests MaxEmail.SendMail against a one-shot local HTTP server. Send finds a free loopback port by
''' binding a TcpListener to port 0, serves that port with HttpListener and points MAXMAIL_URL
''' there, and a background task answers the one request with the given status and the body "queued"
''' and returns the request body text. A 200 reply must give success 1, the message "Data sent
''' successfully: queued", the JSON fields and an installer part named file.pdf. A 400 reply with no
''' file must give success 0, an "Error: " message and no installer part, and a probed port with
''' nothing listening gives an "Exception: " message.
''' </summary>
Public Class SendMailTests
    Private Shared ReadOnly Pdf As Byte() = {37, 80, 68, 70}

    ' Serves one reply with the given status on 127.0.0.1, points MAXMAIL_URL at it, and gives back the request's headers and body.
    Private Shared Async Function Send(status As Integer, fileContent As Byte()) As Task(Of (Result As MaxEmail.MailResult, Request As String))
        Dim port = FreePort()
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Environment.SetEnvironmentVariable("MAXMAIL_URL", $"http://127.0.0.1:{port}/send")
        Dim serve = Task.Run(Function()
                                 Dim context = listener.GetContext()
                                 Dim request = New StreamReader(context.Request.InputStream).ReadToEnd()
                                 context.Response.StatusCode = status
                                 Dim reply = Encoding.UTF8.GetBytes("queued")
                                 context.Response.OutputStream.Write(reply, 0, reply.Length)
                                 context.Response.Close()
                                 Return request
                             End Function)
        Dim result = Await New MaxEmail("Test").SendMail("device1", "", "to@example.org", "Hello", "Invoice", "Shop", fileContent, "pdf")
        listener.Stop()
        Return (result, Await serve)
    End Function

    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    <Fact>
    Public Async Function SendsTheMailWithItsFile() As Task
        Dim sent = Await Send(200, Pdf)
        Assert.Equal(1, sent.Result.success)
        Assert.Equal("Data sent successfully: queued", sent.Result.message)
        Assert.Contains("""mailto"":""to@example.org""", sent.Request)
        Assert.Contains("""subject"":""Invoice""", sent.Request)
        Assert.Contains("name=installer; filename=file.pdf", sent.Request)
    End Function

    <Fact>
    Public Async Function ReportsRefusalsAndFailures() As Task
        Dim refused = Await Send(400, Nothing)
        Assert.DoesNotContain("installer", refused.Request)
        Assert.Equal(0, refused.Result.success)
        Assert.StartsWith("Error: ", refused.Result.message)

        Environment.SetEnvironmentVariable("MAXMAIL_URL", $"http://127.0.0.1:{FreePort()}/send")
        Dim failed = Await New MaxEmail("Test").SendMail("device1", "", "to@example.org", "Hello", "Invoice", "Shop", Nothing, "pdf")
        Assert.Equal(0, failed.success)
        Assert.StartsWith("Exception: ", failed.message)
    End Function
End Class
