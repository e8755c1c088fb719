' Stand-in for the mail web service that MaxEmail.SendMail posts to. It "sends" each mail by
' writing it into outbox/, one folder a mail, with its attached file beside it.
Module Program
    Sub Main(args As String())
        Dim app = WebApplication.Create(args)
        app.MapPost("/automail/send_mail_09082024.php", New RequestDelegate(AddressOf SendMail))
        app.Run()
    End Sub

    Private Async Function SendMail(context As HttpContext) As Task
        Dim form = Await context.Request.ReadFormAsync()
        If String.IsNullOrEmpty(form("info")) Then
            context.Response.StatusCode = 400
            Await context.Response.WriteAsync("info is missing")
            Return
        End If
        Dim info = JsonDocument.Parse(form("info").ToString()).RootElement
        Dim field = Function(name As String)
                        Dim value As JsonElement
                        Return If(info.TryGetProperty(name, value), value.ToString(), "")
                    End Function
        If field("mailto") = "" Then
            context.Response.StatusCode = 400
            Await context.Response.WriteAsync("mailto is empty")
            Return
        End If
        Dim folder = Directory.CreateDirectory(Path.Combine("outbox", $"{Now:yyyyMMdd-HHmmss}-{Guid.NewGuid():N}")).FullName
        File.WriteAllText(Path.Combine(folder, "mail.txt"),
            $"To: {field("mailto")}{vbLf}From: {field("sender_name")}{vbLf}Subject: {field("subject")}{vbLf}Device: {field("device_id")}{vbLf}{vbLf}{field("message")}{vbLf}")
        Dim installer = form.Files("installer")
        If installer IsNot Nothing Then
            Using output = File.Create(Path.Combine(folder, Path.GetFileName(installer.FileName)))
                Await installer.CopyToAsync(output)
            End Using
        End If
        Await context.Response.WriteAsync($"Mail sent to {field("mailto")}")
    End Function
End Module
