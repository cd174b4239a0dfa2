' Lets the user change their password in a window owned by the hosting environment, with fonts set
' from Settings. Labels and button texts come from resources when the window loads. OK passes the
' trimmed old, new and confirmation texts to BOS.ChangePassword. DialogResult is set to True only
' when that call does not throw. On failure the error is reported and the window stays open.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors

Partial Public Class PasswordChangeWindow

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        Owner = Settings.HostingEnvironment()
        Settings.SetFonts(Me)
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub PasswordChangeWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Title = Core.Resources.ChangePassword
        OkButton.Content = Core.Resources.Ok
        CancelButton.Content = Core.Resources.Cancel
        LIOldPassword.Label = Core.Resources.OldPassword
        LINewPassword.Label = Core.Resources.NewPassword
        LIConfirmPassword.Label = Core.Resources.ConfirmPassword
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Try
            ' All three values are trimmed, so leading or trailing spaces never reach
            ' ChangePassword.
            Settings.HostingEnvironment.BOS.ChangePassword(OldPassword.Text.Trim(), NewPassword.Text.Trim(), ConfirmPassword.Text.Trim())
            DialogResult = True
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

End Class
