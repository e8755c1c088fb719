Namespace Global.MaxRetailEventViewer
    ''' <summary>
    ''' Event log writer: each message is appended as one line to MaxEvents.log in the program's folder.
    ''' </summary>
    Public Class MaxEvents
        Public Sub Message(text As String, type As EventLogEntryType)
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MaxEvents.log"), $"{Now:s} {type} {text}{Environment.NewLine}")
        End Sub
    End Class
End Namespace
