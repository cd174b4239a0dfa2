' Defines three editors that move focus to the next control when Enter is pressed. MemoEditControl
' is a button editor whose single button, or PageDown or Ctrl+Down, opens a MemoWindow just below
' it for editing longer text. The result is copied back only when the dialog is confirmed. Its
' required and read-only state drives its colors, through two property-change notifiers that share
' one handler. It also drives validation, which rejects blank input while IsRequired and
' ConsiderRequired are both true.
Imports System.ComponentModel
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Core
Imports System
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Layout.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core.Native
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class MemoEditControl
    Inherits ButtonEdit

    ''' <summary>
    ''' Turned off only while DoValidateWithoutRequired runs, so that the Validate handler skips the
    ''' emptiness check.
    ''' </summary>
    Private ConsiderRequired As Boolean
    Private IsReadOnlyChangeNotifier As PropertyChangeNotifier
    Private IsRequiredChangeNotifier As PropertyChangeNotifier

    ''' <summary>
    ''' A dependency property, so it can be bound and the notifier set up in the constructor can
    ''' observe its changes.
    ''' </summary>
    Public Shared ReadOnly IsRequiredProperty As DependencyProperty = DependencyProperty.Register("IsRequired", GetType(Boolean), GetType(MemoEditControl))
    Private DropDownButton As ButtonInfo

    Public Property Owner As Window
    Public Property DropDownCaption As String
    Public Property IsRequired As Boolean
        Get
            Return CBool(GetValue(IsRequiredProperty))
        End Get

        Set(ByVal value As Boolean)
            SetValue(IsRequiredProperty, value)
        End Set
    End Property

    Public Sub New()
        MyBase.New()

        Me.IsRequired = False
        Me.Focusable = True
        Me.AllowNullInput = True
        Me.InvalidValueBehavior = InvalidValueBehavior.AllowLeaveEditor
        Me.Template = Me.FindResource(New ComponentResourceKey(GetType(ButtonEditExt), "ButtonEditExt"))
        Me.EditValue = ""
        Me.DropDownCaption = ""

        Me.MaskUseAsDisplayFormat = True
        Me.CausesValidation = True
        Me.ValidateOnTextInput = False
        ' The default button is suppressed, so the drop-down button added below is the only
        ' button.
        Me.AllowDefaultButton = False
        Me.ValidateOnEnterKeyPressed = True

        ConsiderRequired = True
        DropDownButton = New ButtonInfo With {.GlyphKind = GlyphKind.Regular}
        AddHandler DropDownButton.Click, AddressOf Button_DropDownClick
        Me.Buttons.Add(DropDownButton)

        ' Both notifiers call the same handler, because the colors depend on the combination of
        ' IsRequired and IsReadOnly.
        IsRequiredChangeNotifier = New PropertyChangeNotifier(Me, IsRequiredProperty)
        AddHandler IsRequiredChangeNotifier.ValueChanged, AddressOf IsRequiredChanged

        IsReadOnlyChangeNotifier = New PropertyChangeNotifier(Me, BaseEdit.IsReadOnlyProperty)
        AddHandler IsReadOnlyChangeNotifier.ValueChanged, AddressOf IsRequiredChanged

    End Sub
    Private Sub IsRequiredChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' A required, editable editor gets the required background. Otherwise the local value is
        ' cleared so the style or inherited value applies again. The read-only foreground is
        ' decided separately.
        If IsRequired AndAlso Not IsReadOnly Then
            Background = Settings.RequiredBush
        Else
            DependencyPropertyDescriptor.FromProperty(Control.BackgroundProperty, GetType(MemoEditControl)).ResetValue(Me)
        End If

        If IsReadOnly Then
            Foreground = Settings.ReadOnlyBush
        Else
            DependencyPropertyDescriptor.FromProperty(Control.ForegroundProperty, GetType(MemoEditControl)).ResetValue(Me)
        End If
    End Sub

    Private Sub MemoEditControl_Validate(ByVal sender As Object, ByVal e As ValidationEventArgs) Handles MyBase.Validate
        If (Me.IsRequired) AndAlso (Me.ConsiderRequired) Then
            ' Whitespace-only input such as "   " trims to empty and fails, just as null does.
            If e.Value Is Nothing OrElse e.Value.ToString.Trim = "" Then
                e.IsValid = False
                e.ErrorContent = Core.Resources.FieldIsEmptyWithoutName
            End If
        End If
    End Sub


    Private Sub MemoEditControl_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Return Then
            MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
        End If
    End Sub

    Private Sub MemoEditControl_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' Key.Next is PageDown in WPF. Marking the event handled keeps the base editor from also
        ' acting on the key.
        If e.Key = Key.Next OrElse (e.Key = Key.Down AndAlso Keyboard.Modifiers = ModifierKeys.Control) Then
            DropDownClick()
            e.Handled = True
        End If
    End Sub

    Public Function DoValidateWithoutRequired() As Boolean
        Dim result As Boolean = False
        Try
            ' The Finally restores the flag even if DoValidate throws, so later validations
            ' enforce IsRequired again.
            ConsiderRequired = False
            result = Me.DoValidate()
        Finally
            ConsiderRequired = True
        End Try
        Return result
    End Function

    Private Sub Button_DropDownClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DropDownClick()
    End Sub

    Private Sub GetCoordinatesForPopup(ByRef Top As Double, ByRef Left As Double)
        Dim LeftTop As Point = Me.PointToScreen(New Point(0, 0))
        ' PointToScreen yields device pixels, while Window.Top/Left use device-independent units.
        ' At 150% scaling, a corner at (300, 150) becomes (200, 100). Top is then pushed down by
        ' the control's height so the popup opens just below the control.
        Dim ScalingFactors As Point = PresentationSource.FromVisual(Me).CompositionTarget.TransformFromDevice.Transform(LeftTop)
        Top = ScalingFactors.Y + Me.ActualHeight
        Left = ScalingFactors.X
    End Sub

    Private Sub DropDownClick()
        Try
            Me.DoValidate()
            Dim Top As Double
            Dim Left As Double
            GetCoordinatesForPopup(Top, Left)

            ' The window gets the same Owner and MaxLength and opens at the control's width.
            Dim w As MemoWindow = New MemoWindow(Owner, MaxLength)

            w.Top = Top
            w.Left = Left
            w.Width = ActualWidth
            w.Text = MyBase.Text
            w.IsReadOnly = Me.IsReadOnly
            w.Title = DropDownCaption

            ' Only a confirmed dialog writes back; cancelling leaves EditValue untouched.
            If w.ShowDialog() Then
                MyBase.EditValue = w.Text
                Focus()
            End If

        Catch ex As Exception
            ' Any exception from validation, positioning or the dialog goes to the host's error
            ' handler instead of propagating out of the click or key handler.
            Settings.HostingEnvironment().ErrorHandler(ex)
        End Try
    End Sub
End Class

Public Class PopupColorEditExt
    Inherits PopupColorEdit
    Public Sub New()
        MyBase.New()
    End Sub

    Private Sub PopupColorEditExt_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Return Then
            MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
        End If
    End Sub
End Class

Public Class RadioButtonExt
    Inherits RadioButton
    Public Sub New()
        MyBase.New()
    End Sub

    Private Sub RadioButton_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Return Then
            MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
        End If
    End Sub
End Class
