' A settings dialog that copies values from the shared clsSettings into its controls on load,
' writes them back when OK is pressed and closes with DialogResult True; Cancel closes with False
' and writes nothing. The number text boxes save their text in Tag when they get focus and put it
' back when they lose focus if the new text is not a non-negative integer. The flag passed to the
' constructor only decides whether a slipcover change shows a reload warning. Errors in each
' handler go to clsError.ShowError.
Imports System.Windows
Imports System.Windows.Controls

Public Class winSettings

    ''' <summary>
    ''' Set once by the constructor and read only by btnOK_Click to decide whether the slipcover
    ''' warning is shown.
    ''' </summary>
    Dim m_CollectionLoaded As Boolean

    Public Sub New(CollectionLoaded As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_CollectionLoaded = CollectionLoaded

    End Sub

    Private Sub winSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try

            txtImagePath.Text = clsSettings.ImagePath
            txtDvdMinWidth.Text = clsSettings.DvdMinWidth
            txtDvdMinHeight.Text = clsSettings.DvdMinHeight
            txtBdMinWidth.Text = clsSettings.BdMinWidth
            txtBdMinHeight.Text = clsSettings.BdMinHeight
            chkColorCode.IsChecked = clsSettings.ColorCode
            txtMinsize.Text = clsSettings.MinSize.ToString
            txtMaxsize.Text = clsSettings.MaxSize.ToString
            chkSlipcover.IsChecked = clsSettings.UseSlipCover
            udTasks.Value = clsSettings.MaxTasks

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        Try

            ' Text is converted to each setting's type on assignment; if a conversion throws, the
            ' catch shows the error, DialogResult is never set and the dialog stays open with the
            ' earlier settings already written.
            clsSettings.ImagePath = txtImagePath.Text
            clsSettings.DvdMinWidth = txtDvdMinWidth.Text
            clsSettings.DvdMinHeight = txtDvdMinHeight.Text
            clsSettings.BdMinWidth = txtBdMinWidth.Text
            clsSettings.BdMinHeight = txtBdMinHeight.Text
            clsSettings.ColorCode = chkColorCode.IsChecked
            clsSettings.MinSize = txtMinsize.Text
            clsSettings.MaxSize = txtMaxsize.Text

            clsSettings.MaxTasks = udTasks.Value

            ' The warning appears only when the slipcover option actually changes and a collection
            ' is already loaded.
            If clsSettings.UseSlipCover <> chkSlipcover.IsChecked Then
                clsSettings.UseSlipCover = chkSlipcover.IsChecked
                If m_CollectionLoaded Then MessageBox.Show("You need to reload your covers for the" & vbCrLf &
                                                           "change in ""Show slipcover"" to take effect.",
                                                           "CoverInfo",
                                                           MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If

            ' The row style is reset on every OK from the colour-coding choice: the standard style
            ' when it is on, Nothing when it is off.
            If clsSettings.ColorCode Then
                clsSettings.RowStyle = clsSettings.StandardRowStyle
            Else
                clsSettings.RowStyle = Nothing
            End If

            ' Setting DialogResult closes the dialog, so this stays last in the Try.
            Me.DialogResult = True

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        Me.DialogResult = False

    End Sub

    Private Sub btnImagePath_Click(sender As Object, e As RoutedEventArgs) Handles btnImagePath.Click

        Try

            Dim fldr As New System.Windows.Forms.FolderBrowserDialog
            fldr.SelectedPath = clsSettings.ImagePath
            ' A trailing backslash is added to the chosen folder, e.g. C:\Covers becomes
            ' C:\Covers\. If the dialog is cancelled, the text box keeps its value.
            If fldr.ShowDialog = System.Windows.Forms.DialogResult.OK Then txtImagePath.Text = fldr.SelectedPath & "\"
            fldr.Dispose()
            fldr = Nothing

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Shared by the six number boxes. Text that does not parse as an Integer, or is negative (e.g.
    ''' "12a" or "-5"), is replaced by the text saved in Tag by txtNumber_GotFocus, and a beep
    ''' sounds.
    ''' </summary>
    Private Sub txtNumber_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtBdMinHeight.LostFocus, txtBdMinWidth.LostFocus, txtDvdMinHeight.LostFocus, txtDvdMinWidth.LostFocus, txtMaxsize.LostFocus, txtMinsize.LostFocus

        Try

            Dim tb As TextBox = sender
            Dim iNum As Integer
            If Not Integer.TryParse(tb.Text, iNum) OrElse iNum < 0 Then
                tb.Text = tb.Tag
                Beep()
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub btnJolie_Click(sender As Object, e As RoutedEventArgs) Handles btnJolie.Click

        ' Owned by this window and shown modally; its result is ignored.
        Dim win As New winJolieSettings With {.Owner = Me}
        win.ShowDialog()

    End Sub

    ''' <summary>
    ''' Saves the text held at focus time so txtNumber_LostFocus can restore it after bad input.
    ''' </summary>
    Private Sub txtNumber_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtDvdMinWidth.GotFocus, txtDvdMinHeight.GotFocus, txtBdMinWidth.GotFocus, txtBdMinHeight.GotFocus, txtMinsize.GotFocus, txtMaxsize.GotFocus

        Try

            Dim tb As TextBox = sender
            tb.Tag = tb.Text

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

End Class
