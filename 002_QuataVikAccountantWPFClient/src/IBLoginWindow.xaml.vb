' Shows a sign-in dialog for one internet bank connection. It pre-fills the user name from the
' bank info or from a per-bank registry value, then sends the credentials through the bank's
' connection. A successful login saves the user name in the registry under the bank code and
' closes the dialog with a true result. When the server asks for secure authentication, the same
' window switches to a challenge step and keeps the challenge so the next click sends it with the
' typed answer. Other statuses and communication failures are reported with message boxes or the
' shared error handler, and the window stays open.
Imports QuataVik.Accountant.BusinessObjects.InternetBank
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Input
Imports Microsoft.Win32
Imports System.ServiceModel.Security
Imports System.ServiceModel
Imports QuataVik.Core
Imports AppResources = QuataVik.Core.Resources

#Disable Warning BC42016 ' Implicit conversion from 'String' to 'Object'.
#Disable Warning BC42016 ' Implicit conversion from 'String' to 'Object'.

Public Class IBLoginWindow
    Inherits DXWindow

    Private info As BankInfo
    Public Property BankIcon As ImageSource
    ''' <summary>
    ''' Activated fires each time the window regains focus, so this flag limits the pre-fill and
    ''' initial focus to the first activation.
    ''' </summary>
    Private firstActivate As Boolean
    ''' <summary>
    ''' Stays empty until the server returns SecureAuthenticationRequired, so the first login
    ''' attempt always sends an empty challenge.
    ''' </summary>
    Private mChallenge As String
    Sub New(info As BankInfo)
        InitializeComponent()
        Me.info = info
        Me.Owner = Settings.HostingEnvironment()

        LGMain.Header = info.BankName
        Me.BankIcon = Settings.GetImage(info.Icon, False, "")
        Me.Title = AppResources.IBLogin
        LoginButton.Content = AppResources.IBLoginButton
        CancelButton.Content = AppResources.Cancel
        LILogin.Label = AppResources.UserName
        LIPassword.Label = AppResources.Password
        Settings.SetFonts(Me)
        firstActivate = True
        AddHandler LoginName.KeyDown, AddressOf CommonEventHandlers.OnKeyDownEnterMoveNext
        AddHandler Password.KeyDown, AddressOf CommonEventHandlers.OnKeyDownEnterMoveNext
        AddHandler ChallengeValue.KeyDown, AddressOf CommonEventHandlers.OnKeyDownEnterMoveNext
        mChallenge = String.Empty
    End Sub

    Private Sub IBLoginWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If firstActivate Then
            ' An empty LastLogin falls back to the user name saved after the last successful
            ' login; the password is only ever taken from info.
            If String.IsNullOrWhiteSpace(info.LastLogin) Then
                Dim rk = Registry.CurrentUser.OpenSubKey(QuataVik.Core.SettingsHelper.RegistryKey & "\Internet Bank", False)
                If rk IsNot Nothing Then
                    ' The default of "" gives an empty name when this bank code has no saved
                    ' value.
                    LoginName.EditValue = rk.GetValue(info.BankCode, "").ToString()
                    rk.Close()
                End If
            Else
                LoginName.EditValue = info.LastLogin
                Password.EditValue = info.Password
            End If

            ' Focus goes to the first empty field, or to the login button when both the name and
            ' the password are filled.
            If String.IsNullOrWhiteSpace(LoginName.Text) Then
                LoginName.Focus()
            ElseIf String.IsNullOrWhiteSpace(Password.Text) Then
                Password.Focus()
            Else
                LoginButton.Focus()
            End If
            firstActivate = False
        End If

    End Sub
    Private Sub LoginButton_Click(sender As Object, e As RoutedEventArgs) Handles LoginButton.Click
        Me.Cursor = Cursors.Wait
        Try
            ' The same call serves both steps: the first sends an empty challenge and challenge
            ' text, and later calls send the stored challenge and the typed answer.
            Dim res As LoginResponse = info.Connection.Login(LoginName.Text, Password.Text, mChallenge, ChallengeValue.Text)
            If res.Status = LoginResponseStatus.Success Then
                ' CreateSubKey opens the key or creates it, and the bank code is the value name,
                ' so each bank remembers its own user name.
                Dim rk As RegistryKey = Registry.CurrentUser.CreateSubKey(QuataVik.Core.SettingsHelper.RegistryKey & "\Internet Bank")
                If rk IsNot Nothing Then
                    rk.SetValue(info.BankCode, LoginName.Text)
                    rk.Close()
                End If
                Me.DialogResult = True
            ElseIf res.Status = LoginResponseStatus.SecureAuthenticationRequired Then
                LILogin.Visibility = Windows.Visibility.Collapsed
                LIPassword.Visibility = Windows.Visibility.Collapsed
                LIPrompt.Visibility = Windows.Visibility.Visible
                LIChallengeValue.Visibility = Windows.Visibility.Visible
                mChallenge = res.Challenge
                ' An empty challenge means a token code is expected, so a generic label replaces
                ' the challenge text.
                If String.IsNullOrWhiteSpace(res.Challenge) Then
                    LIChallengeValue.Label = AppResources.IBTokenResponse
                Else
                    LIChallengeValue.Label = res.Challenge
                End If

                Prompt.Text = res.Prompt
                ChallengeValue.SelectAll()
            ElseIf res.Status = LoginResponseStatus.InvalidSecureAuthenticationCredentials Then
                QuataVik.Core.UI.MessageBox.Show(AppResources.IBTokenResponseInvalid, AppResources.InternetBank, MessageBoxButton.OK, MessageBoxImage.Error)
            ElseIf res.Status = LoginResponseStatus.InvalidUsernameOrPassword Then
                QuataVik.Core.UI.MessageBox.Show(AppResources.IBLoginFailedInvalidUsernamePassword, AppResources.InternetBank, MessageBoxButton.OK, MessageBoxImage.Error)
            ElseIf res.Status = LoginResponseStatus.UnallowableIPAddress Then
                QuataVik.Core.UI.MessageBox.Show(AppResources.IBLoginFailedUnallowableIPAddress, AppResources.InternetBank, MessageBoxButton.OK, MessageBoxImage.Error)
            ElseIf res.Status = LoginResponseStatus.ChangePasswordRequired Then
                QuataVik.Core.UI.MessageBox.Show(AppResources.IBLoginFailedMustChangePassword, AppResources.InternetBank, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As EndpointNotFoundException
            Settings.ErrorHandler(New ASException(AppResources.IBEndpointNotFound))
        Catch ex As MessageSecurityException
            ' Without an inner exception the original exception goes to the handler unchanged.
            If ex.InnerException Is Nothing Then
                Settings.ErrorHandler(ex)
                Exit Sub
            End If
            ' Matches the inner message text exactly; any other wording gets the repeat-operation
            ' message.
            If ex.InnerException.Message = "An error occurred when verifying security for the message." Then
                Settings.ErrorHandler(New ASException(AppResources.IBSecurityErrors))
            Else
                Settings.ErrorHandler(New ASException(AppResources.IBRepeatOperationErrors))
            End If

        Catch ex As CommunicationException
            ' EndpointNotFoundException and MessageSecurityException derive from
            ' CommunicationException, so their catches must stay above this one to be reached.
            Settings.ErrorHandler(New ASException(AppResources.IBCommunicationErrors))
        Catch ex As Exception
            Settings.ErrorHandler(New ASException(AppResources.IBConnectionFailedUnknownErrors))
        Finally
            ' Runs on every path, including the early Exit Sub, so the wait cursor is always
            ' cleared.
            Me.Cursor = Nothing
        End Try
    End Sub

End Class
#Enable Warning BC42016 ' Implicit conversion from 'String' to 'Object'.
#Enable Warning BC42016 ' Implicit conversion from 'String' to 'Object'.
