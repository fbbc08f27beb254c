Imports System.Windows

Public Class winAbout

    Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Title and version come from the assembly information, so the window shows whatever the
        ' build records there.
        txtTitle.Text = My.Application.Info.Title
        txtVersion.Text = "Version " & My.Application.Info.Version.ToString

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        Me.Close()

    End Sub

End Class
