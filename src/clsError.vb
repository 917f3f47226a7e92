''' <summary>
''' Shows an exception in the error window. The background workers call ShowError from their own
''' threads, so the window is opened through the application's dispatcher.
''' </summary>
Public Class clsError
    Public Shared Sub ShowError(ex As Exception)
        Application.Current.Dispatcher.Invoke(
            Sub()
                Dim win As New winError(ex)
                win.ShowDialog()
            End Sub)
    End Sub
End Class
