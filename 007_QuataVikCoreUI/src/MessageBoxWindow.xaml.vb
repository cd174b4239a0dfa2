' A modal message box on a DevExpress DXWindow offers OK, Yes/No or Yes/No/Cancel layouts, with an
' optional help button and an optional countdown. The constructor sets up the buttons, labels and
' images. For Yes/No layouts with a positive time to live, it also starts a DispatcherTimer whose
' ticks update the default button's caption and finally click that button. Each button handler
' stops the timer, stores its choice in result and sets DialogResult, which closes the window. The
' Closing handler then blocks an unanswered Yes/No dialog or fills in defaultResult for the rest.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Public Class MessageBoxWindow
    Inherits DevExpress.Xpf.Core.DXWindow

    ''' <summary>
    ''' Starts as None and changes only in a button handler or in the Closing handler; callers read
    ''' it once the dialog has closed.
    ''' </summary>
    Public Property result As MessageBoxResult
    Private defaultResult As MessageBoxResult
    Private messageButton As MessageBoxButton
    ''' <summary>
    ''' Focus is set only on the first Activated, so switching back to the window does not pull
    ''' focus off a button the user moved to.
    ''' </summary>
    Private firstActivation As Boolean = True

#Region "Timer"

    ''' <summary>
    ''' Stays Nothing unless a countdown was started, which is why every handler checks it before
    ''' calling Stop.
    ''' </summary>
    Private WithEvents Timer As DispatcherTimer

    Private TimerStart As DateTime
    Private SecondsToLive As Integer
    Private DefaultButton As Button
    Private DefaultButtonLabel As Label
    ''' <summary>
    ''' Plain caption kept apart so each tick rebuilds the label text instead of adding a second
    ''' suffix to the old one.
    ''' </summary>
    Private DefaultButtonLabelOld As String

#End Region

    Private HelpTopic As String

    Public Sub New(ByVal messageBoxText As String, ByVal caption As String, ByVal button As MessageBoxButton, ByVal icon As MessageBoxImage,
                    ByVal defaultResult As MessageBoxResult, ByVal timeToLive As Integer, Optional ByVal helpID As String = "")

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If String.IsNullOrWhiteSpace(caption) AndAlso Settings.HostingEnvironment() IsNot Nothing Then
            ' A blank caption falls back to the host application's name only when a hosting
            ' environment exists; otherwise the blank caption is used as given.
            Me.Title = Settings.HostingEnvironment.ApplicationName()
        Else
            Me.Title = caption
        End If

        InitImageSource(icon)
        MsgTextBlock.Text = messageBoxText

        If button = MessageBoxButton.OK Then
            YesButton.Visibility = Visibility.Collapsed
            NoButton.Visibility = Visibility.Collapsed
            CancelButton.Visibility = Visibility.Collapsed
            OkButton.IsDefault = True
            ' Being both default and cancel lets Enter and Escape each click OK.
            OkButton.IsCancel = True
            LabelOk.Content = "Ok"
        Else
            OkButton.Visibility = Visibility.Collapsed

            ' Every layout other than OK hides OK, and of those only YesNoCancel keeps Cancel
            ' visible.
            If button <> MessageBoxButton.YesNoCancel Then
                CancelButton.Visibility = Visibility.Collapsed
            End If

            LabelNo.Content = QuataVik.Core.Resources.No
            LabelYes.Content = QuataVik.Core.Resources.Yes
            LabelCancel.Content = QuataVik.Core.Resources.Cancel
        End If

        Me.defaultResult = defaultResult
        Me.messageButton = button
        result = MessageBoxResult.None

        Me.HelpTopic = helpID

        Settings.SetFonts(Me)

        ImageOK.Source = Settings.GetImage("accept_16.png", False, "")
        ImageYes.Source = Settings.GetImage("accept_16.png", False, "")
        ImageNo.Source = Settings.GetImage("cancel_16.png", False, "")
        ImageCancel.Source = Settings.GetImage("cancel_true_16.png", False, "")
        ImageHelp.Source = Settings.GetImage("help_16.png", False, "")

        If String.IsNullOrWhiteSpace(helpID) Then
            HelpButton.Visibility = Visibility.Collapsed
        Else
            LabelHelp.Content = QuataVik.Core.Resources.Help
        End If

        If button = MessageBoxButton.YesNo OrElse button = MessageBoxButton.YesNoCancel Then

            If timeToLive > 0 Then

                If defaultResult = MessageBoxResult.Yes Then
                    DefaultButton = YesButton
                    DefaultButtonLabel = LabelYes
                    DefaultButtonLabelOld = QuataVik.Core.Resources.Yes
                ElseIf defaultResult = MessageBoxResult.No Then
                    DefaultButton = NoButton
                    DefaultButtonLabel = LabelNo
                    DefaultButtonLabelOld = QuataVik.Core.Resources.No
                Else
                    DefaultButton = CancelButton
                    DefaultButtonLabel = LabelCancel
                    DefaultButtonLabelOld = QuataVik.Core.Resources.Cancel
                End If

                Timer = New DispatcherTimer()
                ' Ticks recompute elapsed time from TimerStart instead of counting ticks, so the
                ' 10 ms interval only sets how quickly the label reacts to a new second.
                Timer.Interval = New TimeSpan(0, 0, 0, 0, 10)

                Me.SecondsToLive = timeToLive
                TimerStart = Date.Now

                ' Shows the full count before the first tick, for example "Yes (5)".
                DefaultButtonLabel.Content = DefaultButtonLabelOld & " (" & timeToLive & ")"
                Timer.Start()
            End If
        End If
    End Sub

    Private Sub InitImageSource(icon As MessageBoxImage)
        Dim bIcon As String = String.Empty

        ' Error and Stop share Hand's value, Warning shares Exclamation's and Asterisk shares
        ' Information's, so those names map here too.
        Select Case icon
            Case MessageBoxImage.Question
                bIcon = "question_48.png"
            Case MessageBoxImage.Hand
                bIcon = "error_48.png"
            Case MessageBoxImage.Exclamation
                bIcon = "warning_48.png"
            Case MessageBoxImage.Information, MessageBoxImage.None
                bIcon = "information_48.png"
        End Select

        If Not String.IsNullOrWhiteSpace(bIcon) Then
            ImageIcon.Source = Settings.GetImage(bIcon, False, "")
        End If
    End Sub

    Private Sub MessageBoxWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If Me.firstActivation Then
            If messageButton = MessageBoxButton.YesNo OrElse messageButton = MessageBoxButton.YesNoCancel Then
                If defaultResult = MessageBoxResult.Yes Then
                    YesButton.Focus()
                ElseIf defaultResult = MessageBoxResult.No Then
                    NoButton.Focus()
                ElseIf defaultResult = MessageBoxResult.Cancel Then
                    CancelButton.Focus()
                Else
                    ' With None or OK as the default in a Yes/No layout, Yes gets the focus.
                    YesButton.Focus()
                End If
            Else
                OkButton.Focus()
            End If

            firstActivation = False
        End If
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles OkButton.Click
        ' Stopping first means no later tick can raise another click on a window that is closing.
        If Timer IsNot Nothing AndAlso Timer.IsEnabled Then
            Timer.Stop()
        End If

        result = MessageBoxResult.OK
        ' Setting DialogResult closes the dialog and runs the Closing handler, which now sees a
        ' result other than None.
        Me.DialogResult = True
    End Sub

    Private Sub NoButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles NoButton.Click
        If Timer IsNot Nothing AndAlso Timer.IsEnabled Then
            Timer.Stop()
        End If

        result = MessageBoxResult.No
        Me.DialogResult = True
    End Sub

    Private Sub YesButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles YesButton.Click
        If Timer IsNot Nothing AndAlso Timer.IsEnabled Then
            Timer.Stop()
        End If

        result = MessageBoxResult.Yes
        Me.DialogResult = True
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CancelButton.Click
        If Timer IsNot Nothing AndAlso Timer.IsEnabled Then
            Timer.Stop()
        End If

        result = MessageBoxResult.Cancel
        Me.DialogResult = True
    End Sub

    Private Sub MessageBoxWindow_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        If messageButton = MessageBoxButton.YesNo OrElse messageButton = MessageBoxButton.YesNoCancel Then
            ' A Yes/No dialog cannot be closed without a choice, whether by the title bar, Alt+F4
            ' or Ctrl+F4; other layouts take defaultResult instead.
            If result = MessageBoxResult.None Then
                e.Cancel = True
            End If
        Else
            If result = MessageBoxResult.None Then
                result = defaultResult
            End If
        End If

        ' A dialog that stays open keeps counting down.
        If Not e.Cancel AndAlso Timer IsNot Nothing AndAlso Timer.IsEnabled Then
            Timer.Stop()
        End If
    End Sub

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer.Tick
        Dim elapsed As Integer = CInt(DateDiff(DateInterval.Second, TimerStart, Date.Now))

        ' With SecondsToLive 3, elapsed 0, 1 and 2 show (3), (2) and (1), elapsed 3 shows the
        ' plain caption, and elapsed 4 stops the timer and clicks.
        If elapsed < SecondsToLive Then
            DefaultButtonLabel.Content = DefaultButtonLabelOld & " (" & (SecondsToLive - elapsed) & ")"
        ElseIf elapsed = SecondsToLive Then
            DefaultButtonLabel.Content = DefaultButtonLabelOld
        Else
            Timer.Stop()
            ' The routed Click reaches the matching _Click handler, which sets result and
            ' DialogResult exactly as a real click would.
            DefaultButton.RaiseEvent(New RoutedEventArgs(Primitives.ButtonBase.ClickEvent))
        End If
    End Sub

    Private Sub MessageBoxWindow_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Modifiers must equal Control alone, so Ctrl+Shift+F4 is not caught here. Close still
        ' passes through Closing, so an unanswered Yes/No dialog stays open.
        If e.Key = Input.Key.F4 AndAlso Input.Keyboard.Modifiers = Input.ModifierKeys.Control Then
            e.Handled = True
            Me.Close()
            Return
        End If

        If e.Key = Input.Key.F1 Then
            ' F1 is marked handled even when there is no help topic, so the key goes no further.
            e.Handled = True

            If Not String.IsNullOrWhiteSpace(HelpTopic) Then
                Settings.HostingEnvironment().ShowHelp(HelpTopic)
            End If
        End If
    End Sub

    Private Sub HelpButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles HelpButton.Click
        ' The button is visible only when helpID is not blank, so HelpTopic holds a value whenever
        ' this runs.
        Settings.HostingEnvironment().ShowHelp(HelpTopic)
    End Sub
End Class
