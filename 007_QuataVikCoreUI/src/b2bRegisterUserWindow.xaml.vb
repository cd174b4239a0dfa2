' Runs a small wizard that links the actor given to the constructor to a user account, either by
' registering a new user or by attaching an existing login, and sends the request through a B2B
' client. The mState field drives the whole flow: each button handler changes it and then calls
' State_Changed, which re-derives every caption, button state and field visibility from it. The
' path goes ModeChoice, then AddUser or AttachExistingUser, then Finish, where OK closes the
' dialog with DialogResult True. Exceptions from any step go to the hosting environment's error
' handler.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors

Public Class b2bRegisterUserWindow
    Private Enum State
        ModeChoice
        AddUser
        AttachExistingUser
        Finish
    End Enum
    Private mState As State
    Private mActorId As Integer
    Private mActorName As String
    ''' <summary>
    ''' Holds the login name returned by the login dialog. It is empty until a login succeeds, and
    ''' then it feeds both the info text and the attach request.
    ''' </summary>
    Private mExistsingUser As String

    Public Sub New(ActorId As Integer, ActorName As String, Owner As Window)
        ' Этот вызов является обязательным.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        If Owner Is Nothing Then
            ' With no owner passed, the hosting environment becomes the owner, so it must be a
            ' Window for this cast to succeed.
            Me.Owner = CType(Settings.HostingEnvironment, Window)
        Else
            Me.Owner = Owner
        End If

        mActorId = ActorId
        mActorName = ActorName
        TB_ActorName.Text = ActorName
        Title = QuataVik.Core.Resources.b2bRegisterAsUser
        BackButton.Content = QuataVik.Core.Resources.Back
        CancelButton.Content = QuataVik.Core.Resources.Cancel
        rb_NewUser.Content = QuataVik.Core.Resources.b2bRegisterAsNewUser

        TB_ExistingUser.Text = String.Format(QuataVik.Core.Resources.b2bRegisterAsExsitingUser, ActorName)
        LoginCaption.Text = QuataVik.Core.Resources.UserName
        EmailCaption.Text = QuataVik.Core.Resources.Email
        PasswordCaption.Text = QuataVik.Core.Resources.Password
        ConfirmPasswordCaption.Text = QuataVik.Core.Resources.ConfirmPassword
        mExistsingUser = ""
        ' The state is set before State_Changed so that the first screen is the mode choice, with
        ' Back shown but disabled.
        mState = State.ModeChoice
        Settings.SetFonts(Me)
        State_Changed()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole UI from mState on each call. Hidden, unlike Collapsed, keeps the layout
    ''' space of the unused fields. In Finish, Back and Cancel are collapsed, so only OK remains.
    ''' </summary>
    Private Sub State_Changed()
        Select Case mState
            Case State.ModeChoice
                BackButton.Visibility = Visibility.Visible
                BackButton.IsEnabled = False
                NextButton.Content = QuataVik.Core.Resources.NextWord2
                NextButton.Visibility = Visibility.Visible
                NextButton.IsEnabled = True
                CancelButton.Visibility = Visibility.Visible
                CancelButton.IsEnabled = True
            Case State.AddUser, State.AttachExistingUser
                BackButton.Visibility = Visibility.Visible
                BackButton.IsEnabled = True
                NextButton.Content = QuataVik.Core.Resources.b2bRegisterAsUser1
                NextButton.Visibility = Visibility.Visible
                NextButton.IsEnabled = True
                CancelButton.Visibility = Visibility.Visible
                CancelButton.IsEnabled = True
            Case State.Finish
                BackButton.Visibility = Visibility.Collapsed
                BackButton.IsEnabled = False
                NextButton.Content = "OK"
                NextButton.Visibility = Visibility.Visible
                NextButton.IsEnabled = True
                CancelButton.Visibility = Visibility.Collapsed
                CancelButton.IsEnabled = False
        End Select
        ' The radio buttons appear only in ModeChoice. Their IsChecked values are never reset, so
        ' going Back shows the earlier choice.
        rb_NewUser.Visibility = If(mState = State.ModeChoice, Visibility.Visible, Visibility.Hidden)
        rb_ExistingUser.Visibility = If(mState = State.ModeChoice, Visibility.Visible, Visibility.Hidden)

        LoginCaption.Visibility = If(mState = State.AddUser, Visibility.Visible, Visibility.Hidden)
        TE_LoginName.Visibility = If(mState = State.AddUser, Visibility.Visible, Visibility.Hidden)
        EmailCaption.Visibility = If(mState = State.AddUser, Visibility.Visible, Visibility.Hidden)
        TE_Email.Visibility = If(mState = State.AddUser, Visibility.Visible, Visibility.Hidden)
        PasswordCaption.Visibility = If(mState = State.AddUser, Visibility.Visible, Visibility.Hidden)
        PEB_Password.Visibility = If(mState = State.AddUser, Visibility.Visible, Visibility.Hidden)
        ConfirmPasswordCaption.Visibility = If(mState = State.AddUser, Visibility.Visible, Visibility.Hidden)
        PEB_ConfirmPassword.Visibility = If(mState = State.AddUser, Visibility.Visible, Visibility.Hidden)

        ' TB_Info is shared by two states that show different texts. In AttachExistingUser the
        ' message inserts the chosen login and the actor name.
        If (mState = State.Finish) OrElse (mState = State.AttachExistingUser) Then
            TB_Info.Visibility = Visibility.Visible
            If mState = State.Finish Then
                TB_Info.Text = QuataVik.Core.Resources.b2bRegistrationInProcess
            Else
                TB_Info.Text = String.Format(QuataVik.Core.Resources.b2bRegisterExistingUser, mExistsingUser, mActorName)
            End If

        Else
            TB_Info.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        ' Back from either input state returns to the choice screen. mExistsingUser is not cleared
        ' here, but a later successful login overwrites it.
        mState = State.ModeChoice
        State_Changed()

    End Sub

    Private Sub NextButton_Click(sender As Object, e As RoutedEventArgs) Handles NextButton.Click
        Try
            Select Case mState
                Case State.ModeChoice
                    ' IsChecked is a nullable Boolean, and an unset value counts as False. So
                    ' unless "new user" is checked, the existing-user login path runs.
                    If rb_NewUser.IsChecked Then
                        mState = State.AddUser
                        State_Changed()
                    Else
                        Dim lLoginWindow As New b2bLoginWindow(0, "", False, Me)
                        ' The wizard advances only when the login dialog returns True. Cancelling
                        ' it clears the name and leaves the state at ModeChoice.
                        If lLoginWindow.ShowDialog Then
                            mState = State.AttachExistingUser
                            mExistsingUser = lLoginWindow.UserName
                            State_Changed()
                        Else
                            mExistsingUser = ""
                        End If
                    End If
                Case State.AddUser
                    ' A mismatch throws, and the Catch below reports it. The state stays AddUser
                    ' and the typed values remain, so the user can correct them.
                    If PEB_Password.Text <> PEB_ConfirmPassword.Text Then
                        Throw New ASException(QuataVik.Core.Resources.b2bPasswordNotConfirmed)
                    End If
                    ' Using disposes the client even if the request throws. Because of that
                    ' exception path, Finish is reached only when the request returns normally.
                    Using lClient = Settings.HostingEnvironment.BOS.CreateB2BClient()
                        lClient.RequestRegisterUser(TE_LoginName.Text, TE_Email.Text, PEB_Password.Text, mActorId)
                    End Using
                    Me.mState = State.Finish
                    State_Changed()
                Case State.AttachExistingUser
                    Using lClient = Settings.HostingEnvironment.BOS.CreateB2BClient()
                        lClient.RequestAccessUserToActor(mExistsingUser, mActorId)
                    End Using
                    Me.mState = State.Finish
                    State_Changed()
                Case State.Finish
                    ' Setting DialogResult closes the modal window and returns True to the caller
                    ' of ShowDialog.
                    DialogResult = True
            End Select
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try


    End Sub
End Class
