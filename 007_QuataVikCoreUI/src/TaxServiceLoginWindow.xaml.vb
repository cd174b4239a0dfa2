' A dialog that takes a user name and password for a fixed taxpayer number and checks them by
' creating a TaxServiceClient. The constructor fills captions from resources, shows the number
' read-only and pre-fills the user name. The first activation then focuses the first empty field.
' Login closes the dialog with DialogResult True only when the client is created without an
' exception; the caller then reads UserName and UserPassword. The Caps Lock hint is refreshed on
' each activation and on each Caps Lock key press.
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports System.Windows.Input

Public Class TaxServiceLoginWindow
    Inherits DevExpress.Xpf.Core.DXWindow

    Private Property HelpID As String = "TaxServiceLogin"

    Private firstActivate As Boolean

    Sub New(Tin As String, User As String, Optional ByVal Owner As Window = Nothing)
        ' This call is required by the designer.
        InitializeComponent()

        ' Without an explicit owner, the hosting environment window becomes the owner.
        If Owner Is Nothing Then
            Me.Owner = Settings.HostingEnvironment()
        Else
            Me.Owner = Owner
        End If

        Me.Title = QuataVik.Core.Resources.EInvoicing
        Me.LoginButton.Content = QuataVik.Core.Resources.b2bLoginButton
        Me.CancelButton.Content = QuataVik.Core.Resources.Cancel
        Me.TinCaption.Text = QuataVik.Core.Resources.OptionsTaxCode
        Me.LoginCaption.Text = QuataVik.Core.Resources.UserName
        Me.PasswordCaption.Text = QuataVik.Core.Resources.Password

        Me.TE_TIN.EditValue = Tin
        Me.TE_TIN.IsReadOnly = True

        Me.TE_LoginName.EditValue = User

        Settings.SetFonts(Me)

        ' Makes the focus choice in the Activated handler run once, not each time the window
        ' regains focus.
        firstActivate = True

        AddHandler TE_TIN.KeyDown, AddressOf CommonEventHandlers.OnKeyDownEnterMoveNext
        AddHandler TE_LoginName.KeyDown, AddressOf CommonEventHandlers.OnKeyDownEnterMoveNext
        AddHandler PEB_Password.KeyDown, AddressOf CommonEventHandlers.OnKeyDownEnterMoveNext
    End Sub

    Private Sub b2bLoginWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Focuses the first empty field. For example, with a user name given and the password
        ' empty, focus goes to the password box; with both filled, it goes to the login button.
        If firstActivate Then
            If String.IsNullOrWhiteSpace(TE_LoginName.Text) Then
                TE_LoginName.Focus()
            ElseIf String.IsNullOrWhiteSpace(PEB_Password.Text) Then
                PEB_Password.Focus()
            Else
                LoginButton.Focus()
            End If
            firstActivate = False
        End If
        ' Runs on every activation, since Caps Lock may have been toggled while another window had
        ' focus.
        ChanginglblCapsLockOn()
    End Sub

    Public ReadOnly Property UserName As String
        Get
            Return TE_LoginName.Text
        End Get
    End Property

    Public ReadOnly Property UserPassword As String
        Get
            Return PEB_Password.Text
        End Get
    End Property

    Private Sub LoginButton_Click(sender As Object, e As RoutedEventArgs) Handles LoginButton.Click
        Me.Cursor = Cursors.Wait
        Try
            ' Creating the client with the credentials is the whole check. It is disposed at once,
            ' and only whether creation throws matters. Setting DialogResult then closes the
            ' dialog.
            Using svcClient = New TaxService.TaxServiceClient(TE_TIN.Text, TE_LoginName.Text, PEB_Password.Text)
            End Using
            Me.DialogResult = True
        Catch ex As QuataVik.TaxService.TaxServiceException
            MessageBox.Show(ex.Message, QuataVik.Core.Resources.EInvoicing, MessageBoxButton.OK, MessageBoxImage.Error)
            ' A tax-service error shows its message and leaves the dialog open so the user can
            ' retry. Any other exception goes to the general handler and also leaves the dialog
            ' open.
            e.Handled = False
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        Finally
            ' The wait cursor is cleared on success and on failure alike.
            Me.Cursor = Nothing
        End Try
    End Sub

    'Капс лок
    Private Sub LoginWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.CapsLock Then ChanginglblCapsLockOn()
        ' F1 with no modifier keys opens the help topic named by HelpID.
        If Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Key.F1 Then Settings.HostingEnvironment().ShowHelp(HelpID)
    End Sub

    Private Sub ChanginglblCapsLockOn()
        ' The state is read from the keyboard rather than tracked, so it is correct however Caps
        ' Lock was toggled.
        If System.Windows.Forms.Control.IsKeyLocked(Forms.Keys.CapsLock) Then
            CapsLockOn.Text = QuataVik.Core.Resources.CapsLockIsOn
            CapsLockOn.Visibility = Visibility.Visible
        Else
            CapsLockOn.Text = ""
            CapsLockOn.Visibility = Visibility.Collapsed
        End If
    End Sub

End Class
