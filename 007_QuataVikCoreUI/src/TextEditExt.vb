' Adds an IsRequired flag to the text editor that colours the field and feeds validation. Changes
' to IsRequired, IsReadOnly and IsEnabled all go to IsRequiredChanged, which recomputes background
' and foreground. Validation rejects blank text only while the field is required.
' DoValidateWithoutRequired lifts that rule for a single DoValidate call by clearing
' ConsiderRequired.
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation.Native
Imports DevExpress.Xpf.Editors.Validation
Imports System.Resources
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.ComponentModel

Public Class TextEditExt
    Inherits TextEdit


    Private IsReadOnlyChangeNotifier As PropertyChangeNotifier
    Private IsRequiredChangeNotifier As PropertyChangeNotifier
    Private IsEnabledChangeNotifier As PropertyChangeNotifier
    ''' <summary>
    ''' True except inside DoValidateWithoutRequired, where the Validate handler bypasses its
    ''' required check.
    ''' </summary>
    Private ConsiderRequired As Boolean

    Public Shared ReadOnly IsRequiredProperty As DependencyProperty =
        DependencyProperty.Register("IsRequired", GetType(Boolean), GetType(TextEditExt))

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
        Me.IsRequired = False
        Me.Focusable = True
        AllowNullInput = True
        Me.InvalidValueBehavior = InvalidValueBehavior.AllowLeaveEditor

        Me.Template = DirectCast(FindResource(New ComponentResourceKey(GetType(TextEditExt), "TextEditExt")), ControlTemplate)
        Me.EditValue = ""
        Me.MaskUseAsDisplayFormat = True
        Me.CausesValidation = True
        Me.ValidateOnTextInput = False
        ' Together with ValidateOnTextInput being False, validation runs on commit or Enter rather
        ' than on every keystroke.
        Me.ValidateOnEnterKeyPressed = True
        ConsiderRequired = True

        IsRequiredChangeNotifier = New PropertyChangeNotifier(Me, TextEditExt.IsRequiredProperty)
        AddHandler IsRequiredChangeNotifier.ValueChanged, AddressOf IsRequiredChanged


        IsReadOnlyChangeNotifier = New PropertyChangeNotifier(Me, DevExpress.Xpf.Editors.BaseEdit.IsReadOnlyProperty)
        AddHandler IsReadOnlyChangeNotifier.ValueChanged, AddressOf IsRequiredChanged

        ' A third notifier is needed because the foreground rule in IsRequiredChanged also depends
        ' on IsEnabled.
        IsEnabledChangeNotifier = New PropertyChangeNotifier(Me, UIElement.IsEnabledProperty)
        AddHandler IsEnabledChangeNotifier.ValueChanged, AddressOf IsRequiredChanged
    End Sub


    Private Sub IsRequiredChanged(ByVal sender As Object, ByVal e As EventArgs)
        If IsRequired AndAlso Not IsReadOnly Then
            Me.Background = Settings.RequiredBush
        Else
            DependencyPropertyDescriptor.FromProperty(TextEditExt.BackgroundProperty, GetType(TextEditExt)).ResetValue(Me)
        End If
        ' The read-only brush goes only on enabled fields. A disabled read-only field has its
        ' Foreground reset and keeps whatever the template or style supplies.
        If IsReadOnly AndAlso Me.IsEnabled Then
            Me.Foreground = Settings.ReadOnlyBush
        Else
            DependencyPropertyDescriptor.FromProperty(TextEditExt.ForegroundProperty, GetType(TextEditExt)).ResetValue(Me)
        End If
    End Sub

    Private Sub TextEditExt_Validate(sender As Object, e As ValidationEventArgs) Handles Me.Validate
        If IsRequired AndAlso ConsiderRequired Then
            ' Null, "" and whitespace-only text such as "  " all count as empty and fail with
            ' FieldIsEmptyWithoutName.
            If e.Value Is Nothing OrElse e.Value.ToString.Trim = "" Then
                e.IsValid = False
                e.ErrorContent = My.Resources.FieldIsEmptyWithoutName
            End If
        End If
    End Sub

    Private Sub TextEditExt_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.Enter OrElse e.Key = Input.Key.Return Then
            Me.MoveFocus(New System.Windows.Input.TraversalRequest(Input.FocusNavigationDirection.Next))
        End If
    End Sub

    ''' <summary>
    ''' Try/Finally restores ConsiderRequired even when DoValidate throws, so the required rule is
    ''' back in force for the next validation.
    ''' </summary>
    Public Function DoValidateWithoutRequired() As Boolean
        Dim Answer As Boolean = False
        Try
            ConsiderRequired = False
            Answer = DoValidate()
        Finally
            ConsiderRequired = True
        End Try
        Return Answer
    End Function


End Class
