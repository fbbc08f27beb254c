Imports System.Windows

Public Class winError

    Public Sub New(ex As Exception)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        txtMessage.Text = ex.Message
        txtDetails.Text = ex.ToString

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        Me.Close()

    End Sub

End Class
