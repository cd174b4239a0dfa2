' Adds an IsRequired flag to the password editor; the flag both colours the field and drives
' validation. The constructor applies defaults, a component-resource template and the shared
' fonts. It then hooks one handler, IsRequiredChanged, to change notifications for both IsRequired
' and IsReadOnly, so background and foreground are recomputed whenever either flips. The Validate
' handler rejects blank input only while IsRequired is set, and Enter moves focus onward as Tab
' does.
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports DevExpress.Xpf.Editors.Validation

Imports System.Resources

Public Class PasswordBoxEditExt
    Inherits PasswordBoxEdit

    Private IsReadOnlyChangeNotifier As PropertyChangeNotifier
    Private IsRequiredChangeNotifier As PropertyChangeNotifier
    ''' <summary>
    ''' Registered without metadata, so the default is False and a change has no callback of its
    ''' own; the brush update depends on the notifier wired up in the constructor.
    ''' </summary>
    Public Shared ReadOnly IsRequiredProperty As DependencyProperty =
        DependencyProperty.Register("IsRequired", GetType(Boolean), GetType(PasswordBoxEditExt))

    Public Property IsRequired() As Boolean
        Get
            Return GetValue(IsRequiredProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsRequiredProperty, value)
        End Set
    End Property


    Public Sub New()
        MyBase.New()
        ' This is assigned before the notifiers are created and hooked, so this first value does
        ' not pass through IsRequiredChanged.
        Me.IsRequired = False
        Me.Focusable = True
        AllowNullInput = True
        Me.InvalidValueBehavior = InvalidValueBehavior.AllowLeaveEditor
        Me.Template = DirectCast(FindResource(New ComponentResourceKey(GetType(PasswordBoxEditExt), "PasswordBoxEditExt")), ControlTemplate)
        Me.EditValue = ""
        Me.CausesValidation = True
        Me.ValidateOnTextInput = False
        Settings.SetFonts(Me)


        IsRequiredChangeNotifier = New PropertyChangeNotifier(Me, PasswordBoxEditExt.IsRequiredProperty)
        AddHandler IsRequiredChangeNotifier.ValueChanged, AddressOf IsRequiredChanged


        IsReadOnlyChangeNotifier = New PropertyChangeNotifier(Me, DevExpress.Xpf.Editors.BaseEdit.IsReadOnlyProperty)
        AddHandler IsReadOnlyChangeNotifier.ValueChanged, AddressOf IsRequiredChanged
    End Sub

    ''' <summary>
    ''' A required, editable field gets the required brush; otherwise ResetValue drops the local
    ''' Background so the template or style value shows again. Read-only alone decides the
    ''' foreground, independent of IsRequired.
    ''' </summary>
    Private Sub IsRequiredChanged(ByVal sender As Object, ByVal e As EventArgs)
        If IsRequired AndAlso Not IsReadOnly Then
            Me.Background = Settings.RequiredBush
        Else
            DependencyPropertyDescriptor.FromProperty(PasswordBoxEditExt.BackgroundProperty, GetType(PasswordBoxEditExt)).ResetValue(Me)
        End If
        If IsReadOnly Then
            Me.Foreground = Settings.ReadOnlyBush
        Else
            DependencyPropertyDescriptor.FromProperty(PasswordBoxEditExt.ForegroundProperty, GetType(PasswordBoxEditExt)).ResetValue(Me)
        End If
    End Sub

    Private Sub PasswordBoxEditExt_Validate(sender As Object, e As ValidationEventArgs) Handles Me.Validate
        If Me.IsRequired Then
            ' Whitespace counts as empty: "   " trims to "" and fails with the
            ' FieldIsEmptyWithoutName text.
            If e.Value Is Nothing OrElse e.Value.ToString.Trim = "" Then
                e.IsValid = False
                e.ErrorContent = My.Resources.FieldIsEmptyWithoutName
            End If
        End If
    End Sub

    Private Sub PasswordBoxEditExt_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.Enter OrElse e.Key = Input.Key.Return Then
            Me.MoveFocus(New System.Windows.Input.TraversalRequest(Input.FocusNavigationDirection.Next))
        End If
    End Sub

End Class
