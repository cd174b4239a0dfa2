' Turns the calculator popup editor into a decimal field that starts at 0, refuses null input and
' enforces required and non-negative rules. Changes to IsRequired and IsReadOnly share one handler
' that sets or resets the background and foreground brushes. The Validate handler treats 0 as
' empty on required fields and rejects negatives unless AllowNegativeNumbers is set, but it defers
' both value checks while the update source is ValueChanging. DoValidateWithoutRequired runs the
' normal validation with only the required rule switched off, through the ConsiderRequired flag.
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Editors.Validation.Native
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Resources

Public Class PopupCalcEditExt
    Inherits PopupCalcEdit


    ''' <summary>
    ''' True except inside DoValidateWithoutRequired. While it is False, the Validate handler skips
    ''' the required check, but the negative-number check still runs.
    ''' </summary>
    Private ConsiderRequired As Boolean


    Public Shared ReadOnly IsRequiredProperty As DependencyProperty =
 DependencyProperty.Register("IsRequired", GetType(Boolean), GetType(PopupCalcEditExt))

    Public Property IsRequired() As Boolean
        Get
            Return GetValue(IsRequiredProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsRequiredProperty, value)
        End Set
    End Property


#Region "AllowNegativeNumbers"
    Public Shared ReadOnly AllowNegativeNumbersProperty _
     As DependencyProperty =
     DependencyProperty.Register("AllowNegativeNumbers",
     GetType(Boolean),
     GetType(PopupCalcEditExt))

    Public Property AllowNegativeNumbers() As Boolean
        Get
            Return GetValue(AllowNegativeNumbersProperty)
        End Get
        Set(value As Boolean)
            SetValue(AllowNegativeNumbersProperty, value)
        End Set
    End Property

#End Region


    Private IsReadOnlyChangeNotifier As PropertyChangeNotifier
    Private IsRequiredChangeNotifier As PropertyChangeNotifier


    Public Sub New()
        MyBase.New()

        Me.IsRequired = False
        Me.AllowNegativeNumbers = False
        Me.Focusable = True
        Me.AllowNullInput = False
        Me.InvalidValueBehavior = InvalidValueBehavior.AllowLeaveEditor

        ' Reuses the control template registered under the ButtonEditExt key rather than one
        ' registered for this type.
        Me.Template = DirectCast(FindResource(New ComponentResourceKey(GetType(ButtonEditExt), "ButtonEditExt")), ControlTemplate)

        ' Starts as Decimal zero, which is the value the CDec checks compare against; with
        ' IsRequired set, this initial value fails the required check once validated outside
        ' ValueChanging.
        Me.EditValue = 0D
        Me.MaskUseAsDisplayFormat = True

        Me.CausesValidation = True
        Me.ValidateOnTextInput = False
        ConsiderRequired = True


        IsRequiredChangeNotifier = New PropertyChangeNotifier(Me, PopupCalcEditExt.IsRequiredProperty)
        AddHandler IsRequiredChangeNotifier.ValueChanged, AddressOf IsRequiredChanged


        IsReadOnlyChangeNotifier = New PropertyChangeNotifier(Me, DevExpress.Xpf.Editors.BaseEdit.IsReadOnlyProperty)
        AddHandler IsReadOnlyChangeNotifier.ValueChanged, AddressOf IsRequiredChanged


        ' Устанавливаем стиль и конкретно его
        ' именно здесь, чтобы не обладать ссылкой на
        ' управляющий элемент (Me.Style = ...)
        ' это мешает повторному созданию
        ' элемента
        Me.Style = DirectCast(FindResource(New ComponentResourceKey(GetType(PopupCalcEditExt), "PopupCalcEditExtStyle")), System.Windows.Style)


    End Sub


    Private Sub IsRequiredChanged(ByVal sender As Object, ByVal e As EventArgs)
        If IsRequired AndAlso Not IsReadOnly Then
            Me.Background = Settings.RequiredBush
        Else
            DependencyPropertyDescriptor.FromProperty(PopupCalcEditExt.BackgroundProperty, GetType(PopupCalcEditExt)).ResetValue(Me)
        End If
        If IsReadOnly Then
            Me.Foreground = Settings.ReadOnlyBush
        Else
            DependencyPropertyDescriptor.FromProperty(PopupCalcEditExt.ForegroundProperty, GetType(PopupCalcEditExt)).ResetValue(Me)
        End If
    End Sub


    Private Sub PopupCalcEditExt_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Enter OrElse e.Key = Key.Return Then
            Me.MoveFocus(New System.Windows.Input.TraversalRequest(FocusNavigationDirection.Next))
        End If
    End Sub
    Private Sub PopupCalcEditExt_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' PageDown or Ctrl+Down opens the calculator from the keyboard; the PopupOpening handler
        ' below still cancels it on read-only fields.
        If e.Key = Key.PageDown OrElse (e.Key = Key.Down And Keyboard.Modifiers = ModifierKeys.Control) Then
            ShowPopup()
        End If
    End Sub
    Private Sub PopupCalcEditExt_PopupOpening(sender As Object, e As DevExpress.Xpf.Editors.OpenPopupEventArgs) Handles Me.PopupOpening
        ' Cancelling here keeps read-only fields from showing the calculator by any route,
        ' including the keys handled above.
        If Me.IsReadOnly Then e.Cancel = True
    End Sub

    Private Sub PopupCalcEditExt_Validate(sender As Object, e As ValidationEventArgs) Handles Me.Validate

        ' Zero counts as an empty entry, but only when UpdateSource is not ValueChanging, so
        ' intermediate values are not flagged; committing 0 on a required field fails with
        ' FieldIsEmptyWithoutName.
        If Me.IsRequired AndAlso ConsiderRequired Then
            If e.Value Is Nothing Then
                e.IsValid = False
                e.ErrorContent = My.Resources.FieldIsEmptyWithoutName
            Else
                If CDec(e.Value) = 0 AndAlso e.UpdateSource <> UpdateEditorSource.ValueChanging Then
                    e.IsValid = False
                    e.ErrorContent = My.Resources.FieldIsEmptyWithoutName
                End If
            End If
        End If

        ' This runs after the required check and can overwrite its ErrorContent. A null value
        ' fails here whenever AllowNullInput is False, as the constructor sets it; for example, -5
        ' fails with ValueIsNegative even on a required field.
        If Not Me.AllowNegativeNumbers Then
            If e.Value Is Nothing Then
                If Not Me.AllowNullInput Then
                    e.IsValid = False
                    e.ErrorContent = My.Resources.FieldIsEmptyWithoutName
                End If
            Else
                If CDec(e.Value) < 0 AndAlso e.UpdateSource <> UpdateEditorSource.ValueChanging Then
                    e.IsValid = False
                    e.ErrorContent = My.Resources.ValueIsNegative
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Try/Finally restores ConsiderRequired even if DoValidate throws, so later validations
    ''' enforce IsRequired again; the result is DoValidate's own answer.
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
