Public Class clsError

    Public Shared Sub ShowError(ex As Exception)

        ' Shows the exception in a modal winError window and returns only once it closes.
        Dim win As New winError(ex)
        win.ShowDialog()

    End Sub

End Class
