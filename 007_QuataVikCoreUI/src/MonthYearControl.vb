' Extends the DevExpress DateEdit into a month-and-year picker that snaps any chosen date to the
' first or last day of its month, depending on IsFirstMonthDay. Each EditValueChanged runs
' CalculateDay, which may write EditValue and so re-enter itself once. IsRequired and the
' inherited IsReadOnly feed IsRequiredChanged through PropertyChangeNotifier for colouring, and
' ConsiderRequired lets DoValidateWithoutRequired skip the empty-value check.
Imports DevExpress.Xpf.Editors
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Controls

Public Class MonthYearControl
    Inherits DateEdit

    Private IsReadOnlyChangeNotifier As PropertyChangeNotifier
    Private IsRequiredChangeNotifier As PropertyChangeNotifier
    Private ConsiderRequired As Boolean

    Public Shared ReadOnly IsRequiredProperty As DependencyProperty = DependencyProperty.Register("IsRequired", GetType(Boolean), GetType(MonthYearControl))

    Public Property IsRequired() As Boolean
        Get
            Return DirectCast(GetValue(IsRequiredProperty), Boolean)
        End Get

        Set(value As Boolean)
            MyBase.SetValue(IsRequiredProperty, value)
        End Set
    End Property

    Private mIsFirstMonthDay As Boolean
    ''' <summary>
    ''' Changing this re-snaps the current value at once; for example a value on the 1st becomes its
    ''' month's last day when set to False.
    ''' </summary>
    Public Property IsFirstMonthDay() As Boolean
        Get
            Return mIsFirstMonthDay
        End Get

        Set(value As Boolean)
            mIsFirstMonthDay = value
            CalculateDay()
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        IsRequired = False
        Focusable = True
        AllowNullInput = True
        ' Null input is allowed and an invalid value does not hold focus; emptiness is judged only
        ' by the Validate handler.
        InvalidValueBehavior = DevExpress.Xpf.Editors.Validation.InvalidValueBehavior.AllowLeaveEditor
        Template = DirectCast(FindResource(New ComponentResourceKey(GetType(ButtonEditExt), "ButtonEditExt")), ControlTemplate)
        ' Set through the field so the property setter's CalculateDay is bypassed during
        ' construction.
        mIsFirstMonthDay = True
        EditValue = Nothing
        Mask = "MMMM,yyyy"
        MaskUseAsDisplayFormat = True
        CausesValidation = True
        ValidateOnTextInput = False
        ValidateOnEnterKeyPressed = True
        ConsiderRequired = True
        PopupContentTemplate = DirectCast(FindResource(New ComponentResourceKey(GetType(MonthYearControl), "DateEditCalendarMonth")), ControlTemplate)

        IsRequiredChangeNotifier = New PropertyChangeNotifier(Me, IsRequiredProperty)
        AddHandler IsRequiredChangeNotifier.ValueChanged, New PropertyChangeNotifier.ValueChangedEventHandler(AddressOf IsRequiredChanged)
        IsReadOnlyChangeNotifier = New PropertyChangeNotifier(Me, IsReadOnlyProperty)
        AddHandler IsReadOnlyChangeNotifier.ValueChanged, New PropertyChangeNotifier.ValueChangedEventHandler(AddressOf IsRequiredChanged)
    End Sub

    ''' <summary>
    ''' Works on the control itself, with no inner editors to copy IsReadOnly onto: the required
    ''' brush shows only when required and editable, otherwise ResetValue clears the local
    ''' Background; the foreground follows read-only.
    ''' </summary>
    Private Sub IsRequiredChanged(ByVal sender As Object, ByVal e As EventArgs)
        If IsRequired AndAlso Not IsReadOnly Then
            Background = Settings.RequiredBush
        Else
            Dim descr As System.ComponentModel.DependencyPropertyDescriptor
            descr = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(DateEdit.BackgroundProperty, GetType(MonthYearControl))
            descr.ResetValue(Me)
        End If

        If IsReadOnly Then
            Foreground = Settings.ReadOnlyBush
        Else
            Dim descr As System.ComponentModel.DependencyPropertyDescriptor
            descr = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(DateEdit.ForegroundProperty, GetType(MonthYearControl))
            descr.ResetValue(Me)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing for a null or non-Date value. In the last-day case a date whose next day is the
    ''' 1st is already at month end; otherwise the result is the day before next month's 1st, with
    ''' December handled apart because Month + 1 would be 13 and the Date constructor would throw.
    ''' Example: the 15th of a 30-day month becomes the 30th.
    ''' </summary>
    Private Sub CalculateDay()
        If EditValue IsNot Nothing AndAlso TypeOf (EditValue) Is Date Then
            Dim insertDate As Date = DirectCast(EditValue, Date)
            If IsFirstMonthDay Then
                If insertDate.Day <> 1 Then EditValue = New Date(insertDate.Year, insertDate.Month, 1)
            Else
                If insertDate.AddDays(1).Day <> 1 Then
                    If insertDate.Month = 12 Then
                        EditValue = New Date(insertDate.Year, 12, 31)
                    Else
                        EditValue = (New Date(insertDate.Year, insertDate.Month + 1, 1)).AddDays(-1)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writing EditValue in CalculateDay raises this event again; the second call finds the day
    ''' already correct and changes nothing.
    ''' </summary>
    Private Sub MonthYearControl_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles Me.EditValueChanged
        CalculateDay()
    End Sub

    Private Sub MonthYearControl_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Return Then
            MoveFocus(New System.Windows.Input.TraversalRequest(FocusNavigationDirection.Next))
        End If
    End Sub

    Private Sub MonthYearControl_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Page Down or Ctrl+Down opens the month popup; the modifier must be Control alone.
        If (e.Key = Key.Next) OrElse (e.Key = Key.Down And Keyboard.Modifiers = ModifierKeys.Control) Then ShowPopup()
    End Sub

    Private Sub MonthYearControl_PopupOpening(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.OpenPopupEventArgs) Handles Me.PopupOpening
        If IsReadOnly Then e.Cancel = True
    End Sub

    Private Sub MonthYearControl_Validate(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.ValidationEventArgs) Handles Me.Validate
        ' Only a null value is checked, and only when required and not inside
        ' DoValidateWithoutRequired; any non-null date passes.
        If IsRequired AndAlso ConsiderRequired AndAlso e.Value Is Nothing Then
            e.IsValid = False
            e.ErrorContent = QuataVik.Core.UI.Resources.FieldIsEmptyWithoutName
        End If
    End Sub

    ''' <summary>
    ''' Clears ConsiderRequired for one DoValidate pass and restores it in Finally even if
    ''' validation throws.
    ''' </summary>
    Public Function DoValidateWithoutRequired() As Boolean
        Dim Result As Boolean = False
        Try
            ConsiderRequired = False
            Result = DoValidate()
        Finally
            ConsiderRequired = True
        End Try
        Return Result
    End Function

End Class
