' Shows a modal login dialog for a b2b service, which can be tied to one actor (ActorId above
' zero) whose name and registration link are then displayed. The constructor localizes the
' captions and, when no actor name is supplied, fetches it from the service. The first Activated
' event restores the saved login name from the current user's registry and focuses the first empty
' field. LoginButton_Click authenticates through a short-lived b2b client. On success it checks
' access to the actor, saves the login name and sets DialogResult; on a challenge it swaps the
' credential fields for a challenge field, so the next click sends the challenge value.
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Core
Imports Microsoft.Win32

Public Class b2bLoginWindow
   Inherits DXWindow

#Region "Declarations"
   ''' <summary>
   ''' Set to True in the constructor and cleared on the first activation, so registry loading and
   ''' initial focus happen once.
   ''' </summary>
   Private firstActivate As Boolean
   ''' <summary>
   ''' Holds the text returned with a Challenged result; it starts empty.
   ''' </summary>
   Private mChallenge As String
   ''' <summary>
   ''' Above zero, this turns on the actor name, the registration link and the post-login access
   ''' check; zero or less hides them.
   ''' </summary>
   Private mActorId As Integer
   ''' <summary>
   ''' Gates both reading the saved login name on first activation and writing it after a successful
   ''' login.
   ''' </summary>
   Private mUseRegistry As Boolean
   Private WithEvents RegisterHL As Documents.Hyperlink
   Private Property HelpID As String = "b2bLogin"
#End Region ' Declarations

#Region "Constructor"
   Public Sub New(ActorId As Integer, ActorName As String, UseRegistry As Boolean, Optional Owner As Window = Nothing)

      ' InitializeComponent() calls its partial class (XAML-generated.)
      InitializeComponent()
      ' With no owner passed, the hosting environment's window becomes the owner.
      If Owner Is Nothing Then
         Me.Owner = HostingEnvironment()
      Else
         Me.Owner = Owner
      End If
      mActorId = ActorId
      mUseRegistry = UseRegistry
      Title = QuataVik.Core.Resources.b2bLogin

      LoginButton.Content = QuataVik.Core.Resources.b2bLoginButton
      CancelButton.Content = QuataVik.Core.Resources.Cancel
      LoginCaption.Text = QuataVik.Core.Resources.UserName
      PasswordCaption.Text = QuataVik.Core.Resources.Password
      If ActorId > 0 Then

         If String.IsNullOrWhiteSpace(ActorName) Then
            Using client As b2b.b2bClient = Settings.HostingEnvironment.BOS.CreateB2BClient()
               ' Armenian is chosen only when the UI culture is the same object as
               ' SettingsHelper.AM_Culture; any other culture gets English.
               If System.Threading.Thread.CurrentThread.CurrentUICulture Is SettingsHelper.AM_Culture Then
                  client.Language = ObjectLibrary.Language.Armenian
               Else
                  client.Language = ObjectLibrary.Language.English
               End If
               ' This runs synchronously inside the constructor, so a failing lookup propagates
               ' out of New.
               Dim Actor = client.GetActor(mActorId)
               TB_ActorName.Text = Actor.Name
            End Using
         Else
            TB_ActorName.Text = ActorName
         End If
         RegisterHL = New Documents.Hyperlink(New Documents.Run(QuataVik.Core.Resources.b2bRegisterAsUser1))
         ' A NavigateUri is needed for the hyperlink to raise RequestNavigate; the handler below
         ' cancels this address and opens one supplied by the service.
         RegisterHL.NavigateUri = New Uri("http://search.msn.com")
         TB_Register1.Inlines.Add(RegisterHL)
         TB_Register2.Inlines.Add(New Documents.Run(QuataVik.Core.Resources.b2bRegisterAsUser2))
      Else
         TB_ActorName.Visibility = Visibility.Collapsed
         TB_Register1.Visibility = Visibility.Collapsed
         TB_Register2.Visibility = Visibility.Collapsed
      End If
      SetFonts(Me)
      firstActivate = True
      ' Enter in any of the three input fields moves focus to the next control.
      AddHandler TE_LoginName.KeyDown, AddressOf CommonEventHandlers.OnKeyDownEnterMoveNext
      AddHandler PEB_Password.KeyDown, AddressOf CommonEventHandlers.OnKeyDownEnterMoveNext
      AddHandler TE_ChallengeValue.KeyDown, AddressOf CommonEventHandlers.OnKeyDownEnterMoveNext
      mChallenge = String.Empty
   End Sub

   Private Sub b2bLoginWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
      If firstActivate Then
         If mUseRegistry Then
            Dim LoginKey As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
            If LoginKey IsNot Nothing Then
               ' The empty default means a missing value leaves the field blank instead of
               ' failing.
               TE_LoginName.EditValue = LoginKey.GetValue("b2bLogin", "").ToString()
               LoginKey.Close()
            End If
         End If
         ' Focus goes to the first empty field. For example, a restored login name with an empty
         ' password focuses the password box, and with both filled the Login button gets focus.
         If String.IsNullOrWhiteSpace(TE_LoginName.Text) Then
            TE_LoginName.Focus()
         ElseIf String.IsNullOrWhiteSpace(PEB_Password.Text) Then
            PEB_Password.Focus()
         Else
            LoginButton.Focus()
         End If
         firstActivate = False
      End If
      ' Runs on every activation because Caps Lock may have toggled while the window was inactive.
      ChanginglblCapsLockOn()
   End Sub
#End Region ' Constructor

#Region "Properties"
   Public ReadOnly Property ActorName As String
      Get
         Return TB_ActorName.Text
      End Get
   End Property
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
#End Region ' Properties

#Region "Button Click Event Handlers"
   Private Sub LoginButton_Click(sender As Object, e As RoutedEventArgs) Handles LoginButton.Click
      Cursor = Cursors.Wait
      Try
         Dim result As Integer
         Dim errorText As String = ""
         Dim Actor As b2b.Actor = Nothing
         Dim accessToActor As Boolean
         Using client As b2b.b2bClient = Settings.HostingEnvironment.BOS.CreateB2BClient()
            If System.Threading.Thread.CurrentThread.CurrentUICulture Is SettingsHelper.AM_Culture Then
               client.Language = ObjectLibrary.Language.Armenian
            Else
               client.Language = ObjectLibrary.Language.English
            End If
            ' errorText comes back by reference and holds the challenge prompt for a Challenged
            ' result, otherwise the error message. The challenge field is sent on every attempt
            ' and is empty on the first.
            result = client.Authenticate(TE_LoginName.Text, PEB_Password.Text, TE_ChallengeValue.Text, errorText)
            If result = MethodResult.Success AndAlso mActorId > 0 Then
               Actor = client.GetActor(mActorId)
               ' The provider carries the same credentials, so AccessToActor is evaluated for the
               ' user who just authenticated.
               client.AuthenticationProvider = New AuthenticationProvider(TE_LoginName.Text, PEB_Password.Text)
               accessToActor = client.AccessToActor(mActorId)
            End If
         End Using
         If result = MethodResult.Success Then
            If mActorId > 0 Then
               If accessToActor Then
                  TB_ActorName.Text = Actor.Name
               Else
                  ' Throwing sends the denial to ErrorHandler in the Catch block, so the dialog
                  ' stays open and DialogResult is not set.
                  Throw New ASException(String.Format(QuataVik.Core.Resources.B2BActorNotAccessibleToUser, TE_LoginName.Text, Actor.Name))
               End If
            End If
            If mUseRegistry Then
               ' CreateSubKey opens the key or creates it, unlike the read-only OpenSubKey used on
               ' activation.
               Dim LoginKey As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
               If LoginKey IsNot Nothing Then
                  LoginKey.SetValue("b2bLogin", TE_LoginName.Text)
                  LoginKey.Close()
               End If
            End If
            DialogResult = True
         ElseIf result = MethodResult.Challenged Then
            ' The entered name and password remain in the hidden controls and are sent again
            ' together with the challenge value on the next click.
            LoginCaption.Visibility = Visibility.Collapsed
            TE_LoginName.Visibility = Visibility.Collapsed
            PasswordCaption.Visibility = Visibility.Collapsed
            PEB_Password.Visibility = Visibility.Collapsed
            Prompt.Visibility = Visibility.Visible
            ChallengeValueCaption.Visibility = Visibility.Visible
            TE_ChallengeValue.Visibility = Visibility.Visible
            mChallenge = errorText
            ' An empty challenge text falls back to the generic token-response caption.
            If String.IsNullOrWhiteSpace(errorText) Then
               ChallengeValueCaption.Text = QuataVik.Core.Resources.b2bTokenResponse
            Else
               ChallengeValueCaption.Text = errorText
            End If
            Prompt.Text = errorText
            TE_ChallengeValue.SelectAll()
         Else
            MessageBox.Show(errorText, QuataVik.Core.Resources.b2bSystem, MessageBoxButton.OK, MessageBoxImage.Error)
         End If
      Catch ex As Exception
         ErrorHandler(ex)
      Finally
         ' Runs on every path, including the thrown access denial, so the wait cursor is always
         ' restored.
         Cursor = Nothing
      End Try
   End Sub
#End Region ' Button Click Event Handlers

#Region "Window events"
   Private Sub LoginWindow_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
      If e.Key = Key.Capital Then
         ChanginglblCapsLockOn()
      End If
      ' F1 without modifiers opens help; MarketPlace systems use their own topic instead of
      ' HelpID.
      If Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Key.F1 Then
         If SettingsHelper.SystemType = SystemTypes.MarketPlace Then
            Settings.HostingEnvironment.ShowHelp("b2bQuatavikModule")
         Else
            Settings.HostingEnvironment.ShowHelp(HelpID)
         End If
      End If

   End Sub
   Private Sub ChanginglblCapsLockOn()
      ' The Windows Forms query reports the current Caps Lock toggle state.
      If System.Windows.Forms.Control.IsKeyLocked(System.Windows.Forms.Keys.CapsLock) Then
         CapsLockOn.Text = QuataVik.Core.Resources.CapsLockIsOn
         CapsLockOn.Visibility = Windows.Visibility.Visible
      Else
         CapsLockOn.Text = ""
         CapsLockOn.Visibility = Windows.Visibility.Collapsed
      End If
   End Sub

   Private Sub RegisterHL_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs) Handles RegisterHL.RequestNavigate
      Try
         ' Marking the event handled stops the hyperlink's own NavigateUri from being followed;
         ' the real address is requested from the service for this actor and application key.
         e.Handled = True
         Dim RegisterUrl As String = Nothing
         Using b2bClient As b2b.b2bClient = Settings.HostingEnvironment.BOS.CreateB2BClient()
            RegisterUrl = b2bClient.GetRegistrationUrl(mActorId, Settings.HostingEnvironment.GetAppKeyCode())
         End Using
         ' Process.Start opens the URL with the shell's default handler.
         Process.Start(New ProcessStartInfo(RegisterUrl))
      Catch ex As Exception
         Settings.HostingEnvironment.ErrorHandler(ex)
      End Try
   End Sub

#End Region ' Window events

#Region "AuthenticationProvider"
   ''' <summary>
   ''' Returns the stored user name and password through the ByRef parameters whenever the b2b
   ''' client calls IAuthenticate.Authenticate.
   ''' </summary>
   Friend Class AuthenticationProvider
      Implements b2b.IAuthenticate

      Private UserName As String
      Private Password As String

      Public Sub New(UserName As String, Password As String)
         Me.UserName = UserName
         Me.Password = Password
      End Sub

      Public Sub Authenticate(ByRef UserName As String, ByRef Password As String) Implements b2b.IAuthenticate.Authenticate
         UserName = Me.UserName
         Password = Me.Password
      End Sub
   End Class
#End Region ' AuthenticationProvider

End Class
