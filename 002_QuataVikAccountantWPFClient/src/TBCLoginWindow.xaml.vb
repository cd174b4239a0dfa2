' A modal WPF dialog that collects TBC internet bank input in one of three modes: user name and
' password, a one-time token response, or a password change. The mode given to the constructor
' decides, on first activation, which layout items are shown and which field gets focus. The OK
' click checks the fields for that mode and writes them into shared Main.BOS properties for the
' caller to read after a True DialogResult. In change-password mode the click calls the bank
' through ExporterGE itself, and on SOAP faults it reshapes the form so the user can retry without
' closing it.
Imports System.Windows
Imports QuataVik.Core.UI
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.InternetBank
Imports QuataVik.Core.GE.Common
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports Microsoft.Win32
Imports DevExpress.Xpf.Core

Public Class TBCLoginWindow

    Public Property BankIcon As Windows.Media.ImageSource

    ''' <summary>
    ''' Fixed at construction and read by both the Activated and the click handlers, so the layout
    ''' and the validation always follow the same mode.
    ''' </summary>
    Private mDialogMode As GEConst.TBCDialogMode

    Sub New(ByVal DialogMode As GEConst.TBCDialogMode)

        InitializeComponent()
        mDialogMode = DialogMode
        'setting controls properties
        Me.Owner = HostingEnvironment()
        LGMain.Header = BusinessObjects.Resources.Resources.Bank_TBC
        BankIcon = GetImage("Bank/tbc.jpg")
        Me.Title = Core.Resources.IBLogin
        LoginButton.Content = Core.Resources.IBLoginButton
        CancelButton.Content = Core.Resources.Cancel
        SetFonts(Me)

        ' Set here so the layout setup in the Activated handler runs on the first activation only.
        firstActivate = True
        ' Enter in each text field moves focus on to the next input.
        AddHandler LoginName.KeyDown, AddressOf CommonEventHandlers.OnKeyDownEnterMoveNext
        AddHandler Password.KeyDown, AddressOf CommonEventHandlers.OnKeyDownEnterMoveNext
        AddHandler ChallengeValue.KeyDown, AddressOf CommonEventHandlers.OnKeyDownEnterMoveNext
    End Sub

    Private firstActivate As Boolean
    Private Sub IBLoginWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Activated fires every time the window regains focus; without this guard a later
        ' activation would undo the fields the click handler shows or hides after a fault.
        If Not firstActivate Then Exit Sub
        Select Case mDialogMode
            Case GEConst.TBCDialogMode.LoginPassword
                LINewPassword.Visibility = Visibility.Collapsed
                LIConfirmNewPassword.Visibility = Visibility.Collapsed
                LIChallengeValue.Visibility = Visibility.Collapsed
                LILogin.Label = Core.Resources.UserName
                LIPassword.Label = Core.Resources.Password
                ' Opened read-only; if the key is missing the login field keeps its value, and the
                ' "" default keeps ToString from failing when the value is absent.
                Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey & "\Internet Bank", False)
                If key IsNot Nothing Then
                    LoginName.EditValue = key.GetValue("TB", "").ToString()
                    key.Close()
                End If
                ' Focus goes to the first empty field, so a remembered user name puts the cursor
                ' in the password box.
                If String.IsNullOrWhiteSpace(LoginName.Text) Then
                    LoginName.Focus()
                ElseIf String.IsNullOrWhiteSpace(Password.Text) Then
                    Password.Focus()
                Else
                    LoginButton.Focus()
                End If

            Case GEConst.TBCDialogMode.RequestToken
                LILogin.Visibility = Visibility.Collapsed
                LIPassword.Visibility = Visibility.Collapsed
                LINewPassword.Visibility = Visibility.Collapsed
                LIConfirmNewPassword.Visibility = Visibility.Collapsed
                LIChallengeValue.Label = Core.Resources.IBTokenResponse
                LoginButton.Content = Core.Resources.Ok
                ChallengeValue.Focus()
            Case GEConst.TBCDialogMode.ChangePassword
                LILogin.Visibility = Visibility.Collapsed
                ' The token field starts hidden in this mode and appears only after an OTP_FAILED
                ' fault.
                LIChallengeValue.Visibility = Visibility.Collapsed
                LIChallengeValue.Label = Core.Resources.IBTokenResponse
                LIPassword.Label = BusinessObjects.Resources.Resources.CurrentPassword
                LINewPassword.Label = BusinessObjects.Resources.Resources.NewPassword
                LIConfirmNewPassword.Label = BusinessObjects.Resources.Resources.ConfirmNewPassword
                LoginButton.Content = Core.Resources.Ok
                Password.Focus()
        End Select
        firstActivate = False
    End Sub

    Private Sub LoginButton_Click(sender As Object, e As RoutedEventArgs) Handles LoginButton.Click
        Try
            Select Case mDialogMode
                Case GEConst.TBCDialogMode.LoginPassword
                    ' Validation errors reach the general Catch and ErrorHandler, so the dialog
                    ' stays open and nothing is written to Main.BOS.
                    If String.IsNullOrWhiteSpace(LoginName.Text) Then Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.UserName))
                    If String.IsNullOrWhiteSpace(Password.Text) Then Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Password))
                    Main.BOS.TBCUserName = LoginName.Text
                    Main.BOS.TBCPassword = Password.Text
                Case GEConst.TBCDialogMode.RequestToken
                    If String.IsNullOrWhiteSpace(ChallengeValue.Text) Then Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.IBTokenResponse))
                    Main.BOS.TBCNonce = ChallengeValue.Text
                Case GEConst.TBCDialogMode.ChangePassword
                    If String.IsNullOrWhiteSpace(Password.Text) Then Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Password))
                    If String.IsNullOrWhiteSpace(NewPassword.Text) Then Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, BusinessObjects.Resources.Resources.NewPassword))
                    ' This is an exact, case-sensitive string comparison.
                    If NewPassword.Text <> ConfirmNewPassword.Text Then Throw New ASException(Core.Resources.PasswordNotConfirmed)
                    Me.Cursor = Input.Cursors.Wait
                    Main.BOS.TBCPassword = Password.Text
                    ' The token field is visible only after an OTP_FAILED fault, so the nonce is
                    ' sent only on that retry.
                    If ChallengeValue.IsVisible Then Main.BOS.TBCNonce = ChallengeValue.Text
                    Dim exp As New ExporterGE(Main.BOS)
                    exp.ChangePassword(NewPassword.Text)
                    ' After a successful change, the stored password becomes the new one for later
                    ' bank calls.
                    Main.BOS.TBCPassword = NewPassword.Text
            End Select
            ' This is reached only when no exception was thrown, so a failed call never closes the
            ' dialog.
            Me.DialogResult = True
            Me.Close()
        Catch ex As System.Web.Services.Protocols.SoapHeaderException
            ' Faults are matched by code name, and in every case the dialog stays open for another
            ' try.
            Select Case ex.Code.Name
                Case "INCORRECT_CREDENTIALS"
                    Core.UI.MessageBox.Show(Core.Resources.IBLoginFailedInvalidUsernamePassword, Core.Resources.InternetBank, MessageBoxButton.OK, MessageBoxImage.Error)
                Case "OTP_FAILED"
                    ' The hidden password boxes keep their text, so the next click resends them
                    ' together with the entered token.
                    LIPassword.Visibility = Visibility.Collapsed
                    LINewPassword.Visibility = Visibility.Collapsed
                    LIConfirmNewPassword.Visibility = Visibility.Collapsed
                    LIChallengeValue.Visibility = Visibility.Visible
                ' The bank's own message is shown, and the password fields come back so a
                ' different new password can be entered.
                Case "SECURITY_POLICIES_NOT_MET"
                    Core.UI.MessageBox.Show(ex.Message, Core.Resources.InternetBank, MessageBoxButton.OK, MessageBoxImage.Error)
                    LIPassword.Visibility = Visibility.Visible
                    LINewPassword.Visibility = Visibility.Visible
                    LIConfirmNewPassword.Visibility = Visibility.Visible
                    LIChallengeValue.Visibility = Visibility.Collapsed
                Case Else
                    Core.UI.MessageBox.Show(ex.Message, Core.Resources.InternetBank, MessageBoxButton.OK, MessageBoxImage.Error)
            End Select
        Catch ex As Exception
            ErrorHandler(ex)
        Finally
            ' This runs on every path, including validation failures, so the wait cursor set for
            ' the bank call never sticks.
            Me.Cursor = Nothing
        End Try
    End Sub
End Class
