' Sends a mail through MaxEmail while its waiting form is shown: example mailto subject message [file]
Module Program
    Sub Main(args As String())
        Dim mail As New MaxEmail("Example")
        Dim waiting As New Thread(AddressOf mail.DisplayWaiting)
        waiting.Start()
        Dim fileContent As Byte() = Nothing
        Dim fileExtension As String = Nothing
        If args.Length > 3 Then
            fileContent = File.ReadAllBytes(args(3))
            fileExtension = Path.GetExtension(args(3)).TrimStart("."c)
        End If
        Dim result = mail.SendMail(Environment.MachineName, "", args(0), args(2), args(1), "Example", fileContent, fileExtension).Result
        mail.Finished = True
        waiting.Join()
        Console.WriteLine($"{result.success} {result.message}")
    End Sub
End Module
