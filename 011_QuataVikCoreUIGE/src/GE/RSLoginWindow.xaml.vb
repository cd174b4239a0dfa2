' Login dialog for RS credentials: OK succeeds only when the service accepts the user and the tax
' identification number tied to that account matches the configured ParamTaxCode. A drop-down
' beside the login field lists the service users of a master account. The master credentials are
' asked for once in RSMasterLoginWindow and then kept in fields, so later openings of the list in
' the same window skip that prompt. The window also shows a Caps Lock hint and places its pop-ups
' directly under the login field.
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.Common
Imports QuataVik.Core.GE.eWayBills
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports System.Windows.Input

Namespace GE
    Partial Public Class RSLoginWindow

        ''' <summary>
        ''' Lets only the first activation move focus to the password, since Window_Loaded prefills
        ''' the login name.
        ''' </summary>
        Private firstActivate As Boolean = True

        Private MasterLogin As String
        Private MasterPassword As String

        Public Sub New(ByVal User As String, ByVal Owner As Window)
            InitializeComponent()
            Me.Owner = Owner
            Settings.SetFonts(Me)
        End Sub

        Private Sub LoginWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
            If firstActivate Then
                Password.Focus()
                firstActivate = False
            End If
            ' The Caps Lock state can change while the window is inactive, so it is rechecked on
            ' every activation.
            ChanginglblCapsLockOn()
        End Sub

        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

            Me.Title = QuataVik.Core.GE.Resources.RSLoginWindow
            OkButton.Content = QuataVik.Core.Resources.Ok
            CancelButton.Content = QuataVik.Core.Resources.Cancel
            LILogin.Label = QuataVik.Core.GE.Resources.RSUser
            LIPassword.Label = QuataVik.Core.Resources.Password

            LoginName.EditValue = GECommon.BOSExtension.RSParams.get_RSUser(Settings.HostingEnvironment.BOS.UserId)

        End Sub

        Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
            Try
                Using client As New eInvoicingClient(eWayBillsClientBufferSize.Big)
                    client.User = LoginName.Text
                    client.Password = Password.Text
                    ' A rejected user only shows an error and leaves the dialog open; DialogResult
                    ' is set to True, which closes the dialog, only after the trimmed TINs match.
                    If Not client.CheckServiceUser() Then
                        MessageBox.Show(QuataVik.Core.GE.Resources.RSLoginFailed, "", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, Me)
                    Else
                        Dim unid As Integer = client.GetUnId()
                        Dim RSTin As String = client.GetTINFromUnId(unid)
                        If RSTin.Trim = GECommon.BOSExtension.ParamTaxCode.Trim Then
                            DialogResult = True
                        Else
                            MessageBox.Show(String.Format(QuataVik.Core.GE.Resources.RSTINNotEquelTaxCode, RSTin, GECommon.BOSExtension.ParamTaxCode), "", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, Me)
                        End If
                    End If
                End Using
            Catch ex As Exception
                ' Service errors go to the hosting error handler and the dialog stays open.
                Settings.HostingEnvironment.ErrorHandler(ex)
            End Try
        End Sub

        Private Sub LoginWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
            If e.Key = Key.CapsLock Then ChanginglblCapsLockOn()
        End Sub

        Private Sub ChanginglblCapsLockOn()
            If System.Windows.Forms.Control.IsKeyLocked(System.Windows.Forms.Keys.CapsLock) Then
                CapsLockOn.Text = QuataVik.Core.Resources.CapsLockIsOn
                CapsLockOn.Visibility = Visibility.Visible
            Else
                CapsLockOn.Text = ""
                CapsLockOn.Visibility = Visibility.Collapsed
            End If
        End Sub

        Private Sub DropDown_Click(sender As Object, e As RoutedEventArgs) Handles DropDown.Click
            DropDownClick()
        End Sub
        Private Sub DropDownClick()
            Try
                Dim ServiceUsers As List(Of ServiceUser) = Nothing
                Dim Top As Double
                Dim Left As Double
                GetCoordinatesForPopup(Top, Left)
                ' A blank MasterLogin means no master credentials yet: the master login window
                ' collects them and returns the first user list, and cancelling it leaves without
                ' showing the list.
                If String.IsNullOrWhiteSpace(MasterLogin) Then
                    Dim mw As New RSMasterLoginWindow(Me)
                    mw.WindowStartupLocation = WindowStartupLocation.Manual
                    mw.Top = Top
                    mw.Left = Left
                    If mw.ShowDialog Then
                        ServiceUsers = mw.UsersList
                        MasterLogin = mw.LoginName.Text
                        MasterPassword = mw.Password.Text
                    Else
                        Exit Sub
                    End If
                Else
                    Using client As New eWayBillsClient(eWayBillsClientBufferSize.Big)
                        ' Later openings reuse the cached master credentials to reload the list.
                        ServiceUsers = client.GetServiceUsers(MasterLogin, MasterPassword)
                    End Using
                End If
                Dim dv As IDataView = New RSServiceUsersDataView(ServiceUsers)
                Dim mb As New ModalBrowser(dv, False) With {
                    .Top = Top, .Left = Left, .LookUpValue = LoginName.Text, .Owner = Me}
                ' The browser starts at the current login text; picking a row copies its value
                ' member into the login field.
                If mb.Show(False) Then
                    LoginName.Text = dv.ValueMember(mb.SelectedRowIndex)
                End If
            Catch ex As Exception
                Settings.HostingEnvironment.ErrorHandler(ex)
            End Try
        End Sub

        Private Sub GetCoordinatesForPopup(ByRef Top As Double, ByRef Left As Double)
            Dim relativePoint = LoginName.PointToScreen(New Point(0, 0))
            ' PointToScreen gives device pixels, which TransformFromDevice converts to WPF units;
            ' at 150% scaling, a screen point of (300, 450) becomes (200, 300), and with a
            ' 22-unit-high field Top is 322, just below it.
            Dim windowPoint = PresentationSource.FromVisual(Me).CompositionTarget.TransformFromDevice.Transform(relativePoint)
            Top = windowPoint.Y + LoginName.ActualHeight
            Left = windowPoint.X
        End Sub

        Private Sub CodeEdit_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles LoginName.PreviewKeyDown
            ' Page Down (Key.Next) or Ctrl+Down opens the list, and marking the key handled keeps
            ' the editor from also processing it.
            If e.Key = Key.Next OrElse (e.Key = Key.Down AndAlso Keyboard.Modifiers = ModifierKeys.Control) Then
                DropDownClick()
                e.Handled = True
            End If
        End Sub
    End Class
End Namespace
