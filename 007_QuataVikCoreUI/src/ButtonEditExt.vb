' Extends the DevExpress ButtonEdit with a "required" flag and an optional extra button that
' raises MagicClick. A required field gets a highlighted background and fails validation when
' blank, and DoValidateWithoutRequired turns that check off for a single validation. The extra
' button exists only while the MagicButton field is set. AllowMagicButton creates or removes it,
' and the tooltip, enabled state and Ctrl+M shortcut all go through that field. A click and Ctrl+M
' both compute a screen position just below the editor and pass it to MagicClick subscribers.
' Enter moves focus to the next control.
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports System.ComponentModel

''' <summary>
''' Carries the window to use as owner and a position for a popup, in WPF device-independent units
''' as produced by GetCoordinatesForPopup.
''' </summary>
Public Class MagicClickEventArgs
    Inherits EventArgs
    Public Property Top As Double
    Public Property Left As Double
    Public Property Owner As Window
    Public Sub New(ByVal Owner As Window, ByVal Top As Double, ByVal Left As Double)
        Me.Owner = Owner
        Me.Top = Top
        Me.Left = Left
    End Sub


End Class

Public Class ButtonEditExt
    Inherits ButtonEdit
    ''' <summary>
    ''' Passed unchanged into every MagicClickEventArgs; nothing here assigns it, so it stays
    ''' Nothing unless a caller sets it.
    ''' </summary>
    Public Property Owner As Window
    Public Delegate Sub MagicClickEventHandler(ByVal sender As Object, ByVal e As MagicClickEventArgs)
    Public Event MagicClick As MagicClickEventHandler

    Public Shared ReadOnly IsRequiredProperty As DependencyProperty = _
       DependencyProperty.Register("IsRequired", _
           GetType(Boolean), _
           GetType(ButtonEditExt))

    ''' <summary>
    ''' Nothing means the editor has no extra button; AllowMagicButton reports True exactly when
    ''' this is set.
    ''' </summary>
    Private WithEvents MagicButton As ButtonInfo

    Private mMagicToolTip As String
    Public Property MagicToolTip As String
        Get
            Return mMagicToolTip
        End Get
        Set(value As String)
            mMagicToolTip = value
            ' Text set before the button exists is only stored; it is applied when
            ' AllowMagicButton creates the button.
            MakeMagicToolTip()
        End Set
    End Property

    Private Sub MakeMagicToolTip()
        ' Blank or whitespace text leaves any earlier tooltip in place; "Pick" becomes "Pick
        ' (Ctrl+M)".
        If MagicButton IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(MagicToolTip) Then
            MagicButton.ToolTip = MagicToolTip & " (Ctrl+M)"
        End If
    End Sub

    Public Property AllowMagicButton As Boolean
        Get
            Return MagicButton IsNot Nothing
        End Get
        Set(value As Boolean)
            If value Then
                ' Setting True again does not add a second button.
                If MagicButton Is Nothing Then
                    Dim vPath0 As New Path
                    vPath0.Style = FindResource(New ComponentResourceKey(GetType(ButtonEditExt), "WizardPath"))
                    vPath0.Fill = Settings.GetArrowBrush
                    MagicButton = New ButtonInfo
                    With MagicButton
                        .GlyphKind = GlyphKind.User
                        .Content = vPath0
                    End With
                    ' IsEnabled follows the inverse of IsReadOnly, so the button is disabled
                    ' whenever the editor is read-only.
                    Dim IsEnabledBinding = New Binding("IsReadOnly")
                    IsEnabledBinding.Source = Me
                    IsEnabledBinding.Mode = BindingMode.OneWay
                    IsEnabledBinding.Converter = New InverseBooleanConverter()
                    MagicButton.SetBinding(ContentElement.IsEnabledProperty, IsEnabledBinding)
                    MakeMagicToolTip()

                    Buttons.Add(MagicButton)
                End If
            Else
                If MagicButton IsNot Nothing Then
                    Buttons.Remove(MagicButton)
                    MagicButton = Nothing
                End If
            End If
        End Set
    End Property

    Public Property IsRequired() As Boolean
        Get
            Return CType(GetValue(IsRequiredProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsRequiredProperty, value)
        End Set
    End Property

    Private IsReadOnlyChangeNotifier As PropertyChangeNotifier
    Private IsRequiredChangeNotifier As PropertyChangeNotifier
    Private ConsiderRequired As Boolean

    Public Sub New()
        Me.IsRequired = False
        Me.Focusable = True
        Me.AllowNullInput = True
        Me.InvalidValueBehavior = DevExpress.Xpf.Editors.Validation.InvalidValueBehavior.AllowLeaveEditor
        Template = FindResource(New ComponentResourceKey(GetType(ButtonEditExt), "ButtonEditExt"))
        ' Starts with an empty string rather than Nothing as the edit value.
        EditValue = ""
        Me.MaskUseAsDisplayFormat = True
        Me.CausesValidation = True
        Me.ValidateOnTextInput = False
        Me.AllowDefaultButton = False
        ValidateOnEnterKeyPressed = True
        ConsiderRequired = True
        MagicButton = Nothing
        IsRequiredChangeNotifier = New PropertyChangeNotifier(Me, IsRequiredProperty)
        ' Both notifiers use one handler, so colours are recomputed from both flags whichever of
        ' them changes.
        AddHandler IsRequiredChangeNotifier.ValueChanged, AddressOf IsRequiredChanged
        IsReadOnlyChangeNotifier = New PropertyChangeNotifier(Me, DevExpress.Xpf.Editors.BaseEdit.IsReadOnlyProperty)
        AddHandler IsReadOnlyChangeNotifier.ValueChanged, AddressOf IsRequiredChanged
    End Sub
    Private Sub IsRequiredChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Background is highlighted only when the field is required and editable; ResetValue
        ' clears the local value so the style or default applies again.
        If Me.IsRequired AndAlso Not IsReadOnly Then
            Background = Settings.RequiredBush
        Else
            DependencyPropertyDescriptor.FromProperty(BackgroundProperty, GetType(ButtonEditExt)).ResetValue(Me)
        End If
        If Me.IsReadOnly = True Then
            Foreground = Settings.ReadOnlyBush
        Else
            DependencyPropertyDescriptor.FromProperty(ForegroundProperty, GetType(ButtonEditExt)).ResetValue(Me)
        End If
    End Sub
    Private Sub ButtonEditExt_Validate(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs) Handles Me.Validate
        If Me.IsRequired AndAlso ConsiderRequired Then
            ' Whitespace-only input such as "   " trims to "" and counts as empty.
            If e.Value Is Nothing OrElse e.Value.ToString().Trim() = "" Then
                e.IsValid = False
                e.ErrorContent = Core.Resources.FieldIsEmptyWithoutName
            End If
        End If
    End Sub
    Private Sub ButtonEditExt_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Enter Then
            Me.MoveFocus(New TraversalRequest(FocusNavigationDirection.[Next]))
        End If
    End Sub
    Private Sub ButtonEditExt_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If MagicButton IsNot Nothing AndAlso MagicButton.IsEnabled Then
            ' Modifiers must be exactly Control, so Ctrl+Shift+M does not trigger; marking it
            ' handled keeps the M out of the text.
            If e.Key = Key.M AndAlso Keyboard.Modifiers = ModifierKeys.Control Then

                Dim Top As Double, Left As Double
                GetCoordinatesForPopup(Top, Left)
                Dim MagicEventArgs As New MagicClickEventArgs(Owner, Top, Left)
                RaiseEvent MagicClick(Me, MagicEventArgs)
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub MagicButton_Click(sender As Object, e As RoutedEventArgs) Handles MagicButton.Click
        Dim Top As Double, Left As Double
        GetCoordinatesForPopup(Top, Left)
        Dim MagicEventArgs As New MagicClickEventArgs(Owner, Top, Left)
        RaiseEvent MagicClick(Me, MagicEventArgs)
    End Sub

    Public Sub GetCoordinatesForPopup(ByRef Top As Double, ByRef Left As Double)
        ' PointToScreen gives device pixels and TransformFromDevice converts them to WPF units, so
        ' the editor must be shown in a window; at 150% scaling, device (300,150) becomes
        ' (200,100), and a height of 24 gives Top 124 and Left 200.
        Dim ItemImagePosition As Point = PointToScreen(New Point(0, 0))
        Dim real As Point = PresentationSource.FromVisual(Me).CompositionTarget.TransformFromDevice.Transform(ItemImagePosition)


        Top = real.Y + Me.ActualHeight
        Left = real.X

    End Sub

    Public Function DoValidateWithoutRequired() As Boolean
        Dim Result As Boolean = False
        Try
            ' Finally restores the flag even if DoValidate throws, so later validations check the
            ' required rule again.
            ConsiderRequired = False
            Result = DoValidate()
        Finally
            ConsiderRequired = True
        End Try
        Return Result
    End Function

    Public Property IsEnabledMagicButton As Boolean
        Get
            Return MagicButton IsNot Nothing AndAlso MagicButton.IsEnabled
        End Get
        Set(value As Boolean)
            ' Ignored without a button or while read-only; SetCurrentValue keeps the IsReadOnly
            ' binding, so later read-only changes still control the button.
            If MagicButton IsNot Nothing AndAlso Not IsReadOnly Then
                MagicButton.SetCurrentValue(ContentElement.IsEnabledProperty, value)
            End If
        End Set
    End Property

End Class
