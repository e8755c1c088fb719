' Sends mail requests to a remote HTTP endpoint, and also downloads a file with credentials, shows
' a waiting form, and converts objects and JSON into XML or DataTable form. SendMail packs a JSON
' info part and an optional binary attachment into one multipart POST. It reports the outcome as a
' MailResult instead of throwing. DisplayWaiting blocks until other code sets the public Finished
' property. FTPDownloadFile reports its outcome through the RedhatLog field.
Imports System.IO
Imports System.IO.Path
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Xml.Serialization
Imports maxmail.MaxEmail
Imports Newtonsoft.Json
Imports MaxRetailEventViewer


Public Class MaxEmail

#Region "Events"
    ''' <summary>
    ''' Each instance gets its own logger, and only FTPDownloadFile writes to it.
    ''' </summary>
    Dim RedhatLog As New MaxEvents
    Private CompanyName As String
#End Region
#Region "Class Variable"
    Dim frm As frm_waiting
    ''' <summary>
    ''' This is the only exit condition of the DisplayWaiting loop, so something else, such as
    ''' another thread or a callback, must set it to True.
    ''' </summary>
    Public Property Finished As Boolean = False
    Private StartUpPath As String
#End Region
    Public Structure AttachedFile
        Property FileName As String
        Property Data As Byte()
    End Structure

    Sub New(_CompanyName As String)
        CompanyName = _CompanyName
    End Sub

    ''' <summary>
    ''' The whole file is read into memory before anything is written. File.Create overwrites an
    ''' existing file at downloadpath.
    ''' </summary>
    Private Sub FTPDownloadFile(downloadpath As String, ftpuri As String, ftpusername As String, ftppassword As String)
        Dim wRequest As WebClient = New WebClient()
        wRequest.Credentials = New System.Net.NetworkCredential(ftpusername, ftppassword)

        Dim FileData As Byte()
        ' This call sits outside the Try block, so network and credential errors reach the caller.
        ' Only failures to create or write the local file are logged and swallowed.
        FileData = wRequest.DownloadData(ftpuri)
        Try
            Using downloadedFile As FileStream = File.Create(downloadpath)
                downloadedFile.Write(FileData, 0, FileData.Length)
            End Using
        Catch ex As Exception
            RedhatLog.Message(ex.Message, EventLogEntryType.Error)
            Exit Sub
        End Try
        RedhatLog.Message("Process Complete", EventLogEntryType.Information)
    End Sub

    Public Sub DisplayWaiting()
        frm = New frm_waiting()
        frm.Show()

        ' The loop never sleeps or yields. It repaints the form on every pass, on the calling
        ' thread, until Finished turns True. After that the form is disposed.
        While Not Finished
            frm.Refresh()
        End While
        frm.Dispose()
    End Sub
    Private Function Deserilaize(vl)
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(Object))
        Dim reader As StringReader = New StringReader(vl)
        Dim result = serializer.Deserialize(reader)
        reader.Close()
        reader.Dispose()
        Return result
    End Function
    Private Function Serialize(cl As Object) As String
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(Object))
        Dim writer As StringWriter = New StringWriter()
        serializer.Serialize(writer, cl)
        Dim result As String = writer.ToString()
        writer.Close()
        Return result
    End Function
    ''' <summary>
    ''' Columns whose names parse as numbers get Hidden mapping, so they are left out when the table
    ''' is written as XML. For example, a column named "2024" is hidden and "Total" is kept.
    ''' </summary>
    Private Function DeserializeDataTable(ByVal json As String) As DataTable
        Dim dt As DataTable = TryCast(JsonConvert.DeserializeObject(json, GetType(DataTable)), DataTable)
        For Each column As DataColumn In dt.Columns
            If IsNumeric(column.ColumnName) Then
                column.ColumnMapping = MappingType.Hidden
            End If
        Next
        Return dt
    End Function

    <Serializable>
    Public Class PostData
        Public Property device_id As String
        Public Property license_type As String
        Public Property receiver As String
        Public Property message As String
        Public Property subject As String
        Public Property host As String
        Public Property SMTPAuth As String
        Public Property Username As String
        Public Property Password As String
        Public Property port As String
        Public Property SMTPSecure As String
        Public Property SMTPAutoTLS As String
        Public Property sender_name As String
        Public Property attachement_path As String
        Public Property reply_to As String
        Public Property file_data As Object
        Public Property file_ext As String
        Public Property file_name As String
    End Class
    Public Class Response_Result
        Public Property success As Integer
        Public Property message As Integer
    End Class
    Private Structure POST
        Public Property file_name As String
        Public Property device_id As String
        Public Property file_ext As String
        Public Property mailto As String
        Public Property subject As String
        Public Property message As String

    End Structure

    ''' <summary>
    ''' success is 1 only when the server answered with a success status code. Otherwise it is 0,
    ''' and message holds the response body or the error text.
    ''' </summary>
    Public Class MailResult
        Public Property message As String
        Public Property success As Integer

    End Class
    ''' <summary>
    ''' This function does not throw. Any failure, whether a bad status or an exception, comes back
    ''' as success = 0 with an explanatory message.
    ''' </summary>
    Public Async Function SendMail(deviceId As String, License_type As String, mailTo As String, message As String, subject As String, sender_name As String, fileContent() As Byte, fileExtension As String) As Task(Of MailResult)
        Dim Result As New MailResult
        Result.success = 0
        Result.message = "Failed to send data"
        Try
            ' Create an object containing the data to be serialized
            Dim postData As New With {
                .device_id = deviceId,
                .license_type = License_type,
                .file_ext = fileExtension,
                .mailto = mailTo,
                .subject = subject,
                .message = message,
                .sender_name = sender_name
            }

            ' Serialize JSON
            Dim json As String = JsonConvert.SerializeObject(postData)

            ' Create multipart form data content
            Dim content As New MultipartFormDataContent()

            ' Add JSON data as a form field
            content.Add(New StringContent(json, Encoding.UTF8, "application/json"), "info")

            ' Add file content as a form field
            If fileContent IsNot Nothing Then
                Dim byteArrayContent As New ByteArrayContent(fileContent)
                byteArrayContent.Headers.ContentType = MediaTypeHeaderValue.Parse("application/octet-stream")
                ' The attachment part is named "installer" and its file name comes from the
                ' extension, so "pdf" gives "file.pdf". The same extension also travels in the
                ' JSON as file_ext. When fileContent is Nothing, only the info part is sent.
                content.Add(byteArrayContent, "installer", $"file.{fileExtension}")
            End If

            ' The MAXMAIL_URL environment variable overrides the built-in address. The fallback is
            ' used only when that variable is not set.
            Dim postUrl As String = If(Environment.GetEnvironmentVariable("MAXMAIL_URL"), "https://www.mailservice.example/automail/send_mail_09082024.php")

            ' Create HttpClient instance
            Using client As New HttpClient()
                ' Send POST request
                Dim response As HttpResponseMessage = Await client.PostAsync(postUrl, content)


                ' Read and handle the response content if needed
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()

                ' HttpClient does not throw on error status codes, so the status is checked here.
                ' The body is kept in the message in both branches to help diagnosis.
                If response.IsSuccessStatusCode Then
                    Result.success = 1
                    Result.message = "Data sent successfully: " & responseBody
                Else
                    Result.success = 0
                    Result.message = $"Error: {response.StatusCode} - {response.ReasonPhrase}. Response Body: {responseBody}"
                End If
            End Using
        Catch ex As Exception
            ' Exceptions such as connection failures or timeouts end up here and are reduced to
            ' their message text.
            Result.success = 0
            Result.message = "Exception: " & ex.Message
            ' Handle exceptions
        End Try
        Return Result
    End Function


End Class
