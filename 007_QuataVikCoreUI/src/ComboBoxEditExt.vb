' Extends the DevExpress ComboBoxEdit with the same required-field colouring and validation as
' ButtonEditExt, including a one-off validation that skips the required check. Every popup opening
' first passes through the ClickDropDown event, and subscribers can cancel it. PageDown or
' Ctrl+Down opens the popup, and Enter moves focus onward.
Imports System.Windows
Imports System.Windows.Input
Imports System.ComponentModel
Imports DevExpress.Xpf.Editors

''' <summary>
''' Passed to ClickDropDown subscribers; Cancel starts False and blocks the popup if it is still
''' True after all handlers run.
''' </summary>
Public Class ComboBoxEditExtEventArgs
    Inherits EventArgs

    Private _myControl As ComboBoxEditExt

    Public Property myControl() As ComboBoxEditExt
        Get
            Return _myControl
        End Get
        Set(value As ComboBoxEditExt)
            _myControl = value
        End Set
    End Property

    Private _Cancel As Boolean
    Public Property Cancel() As Boolean
        Get
            Return _Cancel
        End Get
        Set(value As Boolean)
            _Cancel = value
        End Set
    End Property

    Public Sub New(ByVal myControl As ComboBoxEditExt)
        Me.Cancel = False
        Me.myControl = myControl
    End Sub
End Class

Public Class ComboBoxEditExt
    Inherits ComboBoxEdit
    Public Shared ReadOnly IsRequiredProperty As DependencyProperty = _
       DependencyProperty.Register("IsRequired", _
           GetType(Boolean), _
           GetType(ComboBoxEditExt))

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
        Me.AutoComplete = True
        Me.ImmediatePopup = False
        ' The template is looked up under ButtonEditExt's resource key, so both editors share one
        ' template.
        Template = FindResource(New ComponentResourceKey(GetType(ButtonEditExt), "ButtonEditExt"))
        EditValue = ""
        Me.MaskUseAsDisplayFormat = True
        Me.CausesValidation = True
        Me.ValidateOnTextInput = False

        ConsiderRequired = True
        IsRequiredChangeNotifier = New PropertyChangeNotifier(Me, IsRequiredProperty)
        ' Both notifiers share one handler, so colours follow whichever of IsRequired and
        ' IsReadOnly changed.
        AddHandler IsRequiredChangeNotifier.ValueChanged, AddressOf IsRequiredChanged
        IsReadOnlyChangeNotifier = New PropertyChangeNotifier(Me, DevExpress.Xpf.Editors.BaseEdit.IsReadOnlyProperty)
        AddHandler IsReadOnlyChangeNotifier.ValueChanged, AddressOf IsRequiredChanged
    End Sub
    Private Sub IsRequiredChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Highlight only when required and editable; ResetValue drops the local value so the style
        ' or default brush returns.
        If Me.IsRequired AndAlso Not Me.IsReadOnly Then
            Background = Settings.RequiredBush
        Else
            DependencyPropertyDescriptor.FromProperty(BackgroundProperty, GetType(ComboBoxEditExt)).ResetValue(Me)
        End If
        If Me.IsReadOnly = True Then
            Foreground = Settings.ReadOnlyBush
        Else
            DependencyPropertyDescriptor.FromProperty(ForegroundProperty, GetType(ComboBoxEditExt)).ResetValue(Me)
        End If
    End Sub
    Private Sub ComboBoxEditExt_Validate(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs) Handles Me.Validate
        If Me.IsRequired AndAlso ConsiderRequired Then
            ' Nothing, "" and whitespace-only text all fail, with a message that names no field.
            If e.Value Is Nothing OrElse e.Value.ToString().Trim() = "" Then
                e.IsValid = False
                e.ErrorContent = Core.Resources.FieldIsEmptyWithoutName
            End If
        End If
    End Sub
    Private Sub ComboBoxEditExt_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Enter Then
            Me.MoveFocus(New TraversalRequest(FocusNavigationDirection.[Next]))
        End If
    End Sub

    Public Event ClickDropDown(sender As Object, e As ComboBoxEditExtEventArgs)

    Private Sub ComboBoxEditExt_PopupOpening(sender As Object, e As DevExpress.Xpf.Editors.OpenPopupEventArgs) Handles Me.PopupOpening
        ' A read-only editor cancels before the event is raised, so subscribers are not called.
        If Me.IsReadOnly Then
            e.Cancel = True
            Return
        End If
        Dim CBEE As New ComboBoxEditExtEventArgs(Me)
        RaiseEvent ClickDropDown(Me, CBEE)
        If CBEE.Cancel Then
            e.Cancel = True
        End If
    End Sub

    Private Sub ComboBoxEditExt_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' Key.Next is PageDown; only plain Ctrl counts with Down, and handling the key stops the
        ' normal selection change.
        If e.Key = Key.Next OrElse (e.Key = Key.Down AndAlso Keyboard.Modifiers = ModifierKeys.Control) Then
            ShowPopup()
            e.Handled = True
        End If
    End Sub

    Public Function DoValidateWithoutRequired() As Boolean
        Dim Result As Boolean = False
        Try
            ' The flag is restored in Finally, so an exception from DoValidate cannot leave the
            ' required check off.
            ConsiderRequired = False
            Result = DoValidate()
        Finally
            ConsiderRequired = True
        End Try
        Return Result
    End Function

End Class
