' Shows a modal window for viewing or editing one block of text in the TE editor, with OK and
' Cancel buttons. The constructor sets the owner, length limit, captions and fonts. The caller
' then sets Text and IsReadOnly before showing it, and the first Activated event adapts the
' buttons. Key handling in the editor maps Enter to accept, Escape to cancel, and Shift+Enter or
' Alt+Enter to a line break.
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid

Public Class MemoWindow
    ''' <summary>
    ''' True until the first Activated event has run, so that setup is not repeated each time the
    ''' window regains focus.
    ''' </summary>
    Private firstActivateCall As Boolean
    Sub New(Owner As Window, MaxLength As Integer)

        ' Этот вызов необходим конструктору.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        If Owner Is Nothing Then
            Me.Owner = Settings.HostingEnvironment()
        Else
            Me.Owner = Owner
        End If
        Me.TE.MaxLength = MaxLength
        Me.OkButton.Content = QuataVik.Core.Resources.Ok
        Me.CancelButton.Content = QuataVik.Core.Resources.Cancel
        Me.firstActivateCall = True
        Settings.SetFonts(Me)
    End Sub

    Public Property Text() As String
        Get
            Return Me.TE.Text
        End Get
        Set(ByVal value As String)
            Me.TE.EditValue = value
        End Set
    End Property

    Public Property IsReadOnly() As Boolean
        Get
            Return Me.TE.IsReadOnly
        End Get
        Set(ByVal value As Boolean)
            Me.TE.IsReadOnly = value
        End Set
    End Property

    ''' <summary>
    ''' A read-only window never sets DialogResult here, so Enter and OK leave it open.
    ''' </summary>
    Private Sub ProcessEnter()
        If Not Me.IsReadOnly Then
            Me.DialogResult = True
        End If
    End Sub

    Private Sub DXWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If Me.firstActivateCall Then
            Me.firstActivateCall = False
            ' IsReadOnly is set by the caller after construction, so the buttons are adjusted here
            ' rather than in the constructor.
            If Me.IsReadOnly Then
                Me.ButtonsPanel.Visibility = Windows.Visibility.Collapsed
                Me.OkButton.IsEnabled = False
            End If
            Me.TE.Focus()
        End If
    End Sub


    Private Sub View_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles TE.PreviewKeyDown
        ' With Alt held, WPF reports Key.System and puts the real key in SystemKey. The break is
        ' inserted at the caret, which then moves past it; for example, caret 5 becomes 7 with a
        ' two-character newline.
        If (e.KeyboardDevice.Modifiers = ModifierKeys.Alt AndAlso e.SystemKey = Key.Return) OrElse (e.KeyboardDevice.Modifiers = ModifierKeys.Shift AndAlso e.Key = Key.Return) Then
            Dim index As Integer = Me.TE.CaretIndex
            Me.TE.Text = Me.TE.Text.Insert(index, Environment.NewLine)
            Me.TE.CaretIndex = index + Environment.NewLine.Length
            e.Handled = True
            Return
        End If

        Select Case e.Key

            Case Key.Enter, Key.Return
                Me.ProcessEnter()
                e.Handled = True

            Case Key.Escape
                e.Handled = True
                Me.DialogResult = False

            ' Tab is always handled, so focus leaves the editor only to OK (Tab) or Cancel
            ' (Shift+Tab).
            Case Key.Tab
                If (e.KeyboardDevice.Modifiers = ModifierKeys.None) Then
                    Me.OkButton.Focus()
                ElseIf e.KeyboardDevice.Modifiers = ModifierKeys.Shift Then
                    Me.CancelButton.Focus()
                End If
                e.Handled = True

        End Select
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Me.ProcessEnter()
    End Sub
End Class
