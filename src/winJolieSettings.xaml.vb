Imports System.Windows

Public Class winJolieSettings

    Private Sub winJolieSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try

            chkUseHttpJolie.IsChecked = clsSettings.UseHttpJolie
            txtJolieServer.Text = clsSettings.JolieServer
            txtJoliePort.Text = clsSettings.JoliePort

        Catch ex As Exception
            ' An error while filling the boxes is shown, but the window still opens with the boxes
            ' filled so far.
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        Try

            ' The port converts first, so a port that is not a number changes nothing.
            clsSettings.JoliePort = txtJoliePort.Text
            clsSettings.UseHttpJolie = chkUseHttpJolie.IsChecked
            clsSettings.JolieServer = txtJolieServer.Text
            ' Setting DialogResult closes the dialog and reports True to the caller; after an
            ' exception it stays open.
            Me.DialogResult = True

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        ' False closes the dialog without touching clsSettings, so the old values stay in force.
        Me.DialogResult = False

    End Sub

End Class
