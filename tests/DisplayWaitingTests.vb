''' <summary>
''' Starts DisplayWaiting on a background thread and polls for up to ten seconds until a form opens,
''' then checks that the form is a frm_waiting. It then sets Finished and expects the thread to end
''' within five seconds, leaving the form disposed.
''' </summary>
Public Class DisplayWaitingTests
    <Fact>
    Public Sub ShowsTheWaitingFormUntilFinished()
        Dim mail As New MaxEmail("Test")
        Dim waiting As New Thread(AddressOf mail.DisplayWaiting)
        waiting.IsBackground = True
        waiting.Start()
        Dim deadline = Now.AddSeconds(10)
        While Application.OpenForms.Count = 0 AndAlso Now < deadline
            Thread.Sleep(50)
        End While
        Dim form As Form = Application.OpenForms(0)
        Assert.Equal("frm_waiting", form.GetType().Name)
        mail.Finished = True
        Assert.True(waiting.Join(5000))
        Assert.True(form.IsDisposed)
    End Sub
End Class
