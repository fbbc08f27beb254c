Public Class clsError

    Public Shared Sub ShowError(ex As Exception)

        ' Shows the exception in a modal winError window and returns only once it closes. A
        ' window can only be made on the UI thread, so worker threads hand it to the Dispatcher.
        Application.Current.Dispatcher.Invoke(Sub()
                                                  Dim win As New winError(ex)
                                                  win.ShowDialog()
                                              End Sub)

    End Sub

End Class
