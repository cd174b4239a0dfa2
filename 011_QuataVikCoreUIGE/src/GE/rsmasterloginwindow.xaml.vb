' Login dialog that asks for RS service credentials and checks them by fetching the service user
' list. On success it remembers the login and closes with DialogResult True, and the caller reads
' UsersList and the entered credentials through the public members afterwards. A caps lock hint is
' refreshed on activation and on the CapsLock key.
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Core.UI

Namespace GE
Public Class RSMasterLoginWindow
    Inherits DevExpress.Xpf.Core.DXWindow

    ''' <summary>
    ''' Lets the first activation move focus to the password, since the login box is prefilled from
    ''' the stored RS login in Window_Loaded.
    ''' </summary>
    Private firstActivate As Boolean = True
    ''' <summary>
    ''' Filled only by a successful OK click; it stays Nothing when the dialog is cancelled or the
    ''' call fails.
    ''' </summary>
    Public UsersList As List(Of QuataVik.Core.GE.eWayBills.ServiceUser)
    Public Sub New(Owner As Window)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        MyBase.Owner = Owner
        Settings.SetFonts(Me)
    End Sub
    Public ReadOnly Property DlgLoginName As String
        Get
            Return LoginName.Text
        End Get
    End Property
    Public ReadOnly Property DlgPassword As String
        Get
            Return Password.Text
        End Get
    End Property
    Private Sub LoginWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If firstActivate Then
            Password.Focus()
            firstActivate = False
        End If
        ChanginglblCapsLockOn()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Title = QuataVik.Core.GE.Resources.RSMasterLoginWindow
        OkButton.Content = QuataVik.Core.Resources.Ok
        CancelButton.Content = QuataVik.Core.Resources.Cancel
        LILogin.Label = QuataVik.Core.GE.Resources.RSLogin
        LIPassword.Label = QuataVik.Core.Resources.Password
        LoginName.EditValue = QuataVik.Core.GE.Common.GECommon.BOSExtension.RSParams.RSLogin

    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Try

            ' The trimmed login is written back to the box so that DlgLoginName and the stored
            ' RSLogin match what was sent; the password is sent as typed.
            LoginName.Text = LoginName.Text.Trim()
            Using WCFService As New QuataVik.Core.GE.eWayBillsClient(QuataVik.Core.GE.eWayBillsClientBufferSize.Big)
                UsersList = WCFService.GetServiceUsers(LoginName.Text.Trim(), Password.Text)
                QuataVik.Core.GE.Common.GECommon.BOSExtension.RSParams.RSLogin = LoginName.Text
                ' DialogResult is set only after the service call returns, so an exception skips
                ' it and the window stays open for another try.
                DialogResult = True
            End Using

        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)

        End Try

    End Sub

    Private Sub LoginWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.CapsLock Then ChanginglblCapsLockOn()

    End Sub

    Private Sub ChanginglblCapsLockOn()
        ' The caps lock state is read through the Windows Forms API, and the hint collapses when
        ' it is off.
        If System.Windows.Forms.Control.IsKeyLocked(System.Windows.Forms.Keys.CapsLock) Then
            CapsLockOn.Text = QuataVik.Core.Resources.CapsLockIsOn
            CapsLockOn.Visibility = Visibility.Visible
        Else
            CapsLockOn.Text = ""
            CapsLockOn.Visibility = Visibility.Collapsed
        End If
    End Sub
End Class
End Namespace
