' Backs a masked text editor that holds a date as "dd/mm/yy" or "dd/mm/yyyy" text and exposes it
' as a nullable Date. StringToDate and DateToString convert between the masked text and Date, and
' CheckMinMaxDate clamps results to the range for the active format. While the editor's
' date-navigator popup is open, text changes are cancelled and only recorded in SelectedDate. That
' value is written to the text only when AllowChangeValue is briefly raised, through Enter in the
' navigator or SetDateValue. Spin and Ctrl+arrow handlers use fixed caret positions, 0, 3 and 6,
' where the day, month and year segments of the text begin.
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Input
Imports QuataVik.Core.UI.Settings
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.DateNavigator

Public Class DateEditControl : Inherits System.Windows.Controls.UserControl
    Public Event EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs)

    ''' <summary>
    ''' Each segment accepts digits or spaces, so a partly typed date still fits the mask. An
    ''' untouched field is the all-space text in the empty-value constants below.
    ''' </summary>
    Private Const ShortDateMask As String = "[0123456789 ]{2}/[0123456789 ]{2}/[0123456789 ]{2}"
    Private Const LongDateMask As String = "[0123456789 ]{2}/[0123456789 ]{2}/[0123456789 ]{4}"

    Private Const ShortEmptyValue As String = "  /  /  "
    Private Const LongEmptyValue As String = "  /  /    "

    Private Shared MinShortDate As New DateTime(1950, 1, 1)
    Private Shared MaxShortDate As New DateTime(2049, 12, 31)
    Private Shared MinLongDate As New DateTime(1900, 1, 1)
    Private Shared MaxLongDate As New DateTime(2079, 6, 6)

    ''' <summary>
    ''' A two-digit year at or above this maps into the 1900s, and anything below maps into the
    ''' 2000s. For example, 49 becomes 2049 and 50 becomes 1950.
    ''' </summary>
    Private Const ShortFormatBeginYear As Integer = 50

    ''' <summary>
    ''' Raised only inside ShiftDate, so that the Validate handler does not rewrite text that
    ''' ShiftDate is setting.
    ''' </summary>
    Private SuppressValidation As Boolean

    ''' <summary>
    ''' Lowered by DoValidateWithoutRequired so that an empty value passes even when IsRequired is
    ''' set.
    ''' </summary>
    Private ConsiderRequired As Boolean
    ''' <summary>
    ''' While the popup is open, EditValueChanging cancels every change unless this is True. Code
    ''' that must commit a value sets it around the write.
    ''' </summary>
    Private AllowChangeValue As Boolean
    Private PopupDateNavigator As DevExpress.Xpf.Editors.DateNavigator.DateNavigator
    Private IsReadOnlyChangeNotifier As PropertyChangeNotifier
    Private IsRequiredChangeNotifier As PropertyChangeNotifier
    Private SelectedDatesChangeNotifier As PropertyChangeNotifier

    ''' <summary>
    ''' Holds the date chosen in the popup until Enter or SetDateValue commits it to the text.
    ''' </summary>
    Private SelectedDate As Date

    Public Shared ReadOnly IsRequiredProperty As DependencyProperty = DependencyProperty.Register("IsRequired", GetType(Boolean), GetType(DateEditControl))
    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(DateEditControl))

    Public Property IsReadOnly As Boolean
        Get
            Return CBool(GetValue(IsReadOnlyProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsReadOnlyProperty, value)
            ' This setter copies the flag to CodeEdit. The notifier set up in New also copies it
            ' and updates the colours.
            CodeEdit.IsReadOnly = value
        End Set
    End Property

    Public Property IsRequired As Boolean
        Get
            Return CBool(GetValue(IsRequiredProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsRequiredProperty, value)
        End Set
    End Property

    Public Overridable Property UseLongDate As Boolean
        Get
            ' The mask is the only record of the format, so this getter compares it with
            ' LongDateMask.
            Return CodeEdit.Mask = LongDateMask
        End Get
        Set(ByVal value As Boolean)
            ' The old value must be read before the mask changes, because StringToDate parses by
            ' the current format. It is then clamped to the new format's range and re-rendered.
            ' For example, a long-format year of 1920 is raised to MinShortDate on switching to
            ' short.
            Dim OldDate = EditValue
            CodeEdit.Mask = If(value, LongDateMask, ShortDateMask)
            If OldDate.HasValue Then
                Dim d As Date = OldDate.Value
                CheckMinMaxDate(d)
                OldDate = d
            End If
            EditValue = OldDate
        End Set
    End Property

    Public Overridable Property EditValue As Date?
        Get
            Dim s As String = DirectCast(CodeEdit.EditValue, String)
            ' Returns Nothing for empty text and for text that does not parse, such as a blank day
            ' or month 13.
            If isAcceptable(s) Then
                Return StringToDate(s)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Date?)
            CodeEdit.EditValue = DateToString(value)
        End Set
    End Property

    Public ReadOnly Property HasValidationError As Boolean
        Get
            Return CodeEdit.HasValidationError
        End Get
    End Property

    Public Sub SelectAll()
        CodeEdit.SelectAll()
    End Sub

    Public ReadOnly Property InnerControl As PopupBaseEdit
        Get
            Return CodeEdit
        End Get
    End Property

    Public Function DoValidate() As Boolean
        Return CodeEdit.DoValidate()
    End Function

    Private Sub CodeEdit_EditValueChanging(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangingEventArgs) Handles CodeEdit.EditValueChanging
        ' Cancels the change so that the text keeps its old value, and remembers the proposed date
        ' in SelectedDate, falling back to Today if it cannot be parsed. Navigator clicks reach
        ' here through SelectedDatesChanged, which writes EditValue.
        If CodeEdit.IsPopupOpen AndAlso Not AllowChangeValue Then
            If isAcceptable(e.NewValue.ToString) Then
                Dim d As Date? = StringToDate(e.NewValue.ToString)
                SelectedDate = If(d.HasValue, d.Value, Today)
            Else
                SelectedDate = Today
            End If
            e.IsCancel = True
            e.Handled = True
        End If
    End Sub

    Private Sub CodeEdit_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles CodeEdit.KeyDown
        If e.Key = Key.Enter Then
            CType(sender, UIElement).MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
        End If
    End Sub

    Private Sub CodeEdit_PopupOpening(ByVal sender As Object, ByVal e As OpenPopupEventArgs) Handles CodeEdit.PopupOpening
        If IsReadOnly Then e.Cancel = True
    End Sub

    Private Sub CodeEdit_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CodeEdit.EditValueChanged
        RaiseEvent EditValueChanged(Me, e)
    End Sub

    Private Sub CodeEdit_Validate(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.ValidationEventArgs) Handles CodeEdit.Validate
        ' A null value is treated as the empty mask text. The editor is then set to that text, so
        ' the field always shows the full mask.
        Dim value As String = ""
        Dim isEmpty As Boolean
        If e.Value Is Nothing Then
            isEmpty = True
            value = If(UseLongDate, LongEmptyValue, ShortEmptyValue)
        Else
            value = DirectCast(e.Value, String)
            If UseLongDate Then
                isEmpty = (value = LongEmptyValue)
            Else
                isEmpty = (value = ShortEmptyValue)
            End If
        End If
        If isEmpty Then
            If IsRequired AndAlso ConsiderRequired Then
                e.IsValid = False
                e.ErrorContent = QuataVik.Core.Resources.FieldIsEmptyWithoutName
            End If
            ' AllowChangeValue is raised so that the normalising write is not cancelled by
            ' EditValueChanging if the popup is open.
            AllowChangeValue = True
            CodeEdit.EditValue = value
            AllowChangeValue = False
        ElseIf (Not SuppressValidation) Then
            If Not isAcceptable(value) Then
                e.IsValid = False
                e.ErrorContent = QuataVik.Core.Resources.InvalidDate
            Else
                ' Round-trips acceptable text through Date to get its canonical form. A day beyond
                ' the month end or a date out of range comes back clamped, and the editor is
                ' updated only if the text differs.
                Dim s As String = DateToString(StringToDate(value))
                If s <> value Then CodeEdit.EditValue = s
            End If
        End If
    End Sub

    ''' <summary>
    ''' The unit is 1 for day, 2 for month and 3 for year. Blank or empty-mask text starts from
    ''' Today. Text with a validation error returns False without changing anything. The result is
    ''' True only if the editor ends up showing the new text.
    ''' </summary>
    Private Function ShiftDate(ByVal unit As Integer, ByVal increment As Boolean) As Boolean
        CodeEdit.DoValidate()
        Dim dateStr As String = DirectCast(CodeEdit.EditValue, String)
        Dim newDateStr As String = Nothing

        If String.IsNullOrWhiteSpace(dateStr) Then
            newDateStr = DateToString(Date.Today)
        ElseIf dateStr = If(UseLongDate, LongEmptyValue, ShortEmptyValue) Then
            newDateStr = DateToString(Date.Today)
        Else
            If CodeEdit.HasValidationError Then Return False
            If isAcceptable(dateStr) Then
                Dim newDate As Date = StringToDate(dateStr).Value
                Select Case unit
                    Case 1
                        ' DateAdd on months or years moves to the last valid day when the target
                        ' month is shorter, so a month step from day 31 can land on day 30.
                        newDate = DateAdd(DateInterval.Day, If(increment, 1, -1), newDate)
                    Case 2
                        newDate = DateAdd(DateInterval.Month, If(increment, 1, -1), newDate)
                    Case 3
                        newDate = DateAdd(DateInterval.Year, If(increment, 1, -1), newDate)
                End Select
                CheckMinMaxDate(newDate)
                newDateStr = DateToString(newDate)
            End If
        End If

        If newDateStr Is Nothing Then Return False
        Try
            ' Validation is suppressed while writing. If the editor does not keep the text, it is
            ' cleared and the text is written again. The Finally block restores validation even if
            ' a write throws.
            SuppressValidation = True
            CodeEdit.EditValue = newDateStr
            If CStr(CodeEdit.EditValue) <> newDateStr Then
                CodeEdit.Clear()
                CodeEdit.EditValue = newDateStr
            End If
        Finally
            SuppressValidation = False
        End Try
        Return newDateStr = DirectCast(CodeEdit.EditValue, String)
    End Function

    ''' <summary>
    ''' Any exception from StringToDate, such as a CInt failure on a blank day or an invalid month
    ''' in the Date constructor, counts as not acceptable.
    ''' </summary>
    Private Function isAcceptable(ByVal value As String) As Boolean
        Try
            StringToDate(value)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Slices the fixed positions: the day is at 0 to 1, the month at 3 to 4 and the year from 6. A
    ''' blank year or month takes the value from Today, while a blank day throws. It returns Nothing
    ''' for empty text and may throw on malformed text, which isAcceptable relies on.
    ''' </summary>
    Private Function StringToDate(ByVal value As String) As Date?
        Dim sMonth As String
        Dim sYear As String
        Dim iDay As Integer
        Dim iMonth As Integer
        Dim iYear As Integer
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        If (value = ShortEmptyValue OrElse value = LongEmptyValue) Then Return Nothing

        If UseLongDate Then
            ' In long format the year is trimmed, so one or two digits are still read as a
            ' two-digit year. "25" becomes 2025, while "202" stays 202 and is then clamped up to
            ' MinLongDate.
            sYear = value.Substring(6, 4).Trim()
            If String.IsNullOrWhiteSpace(sYear) Then
                iYear = Date.Today.Year
            Else
                If sYear.Length <= 2 Then
                    iYear = CInt(sYear)
                    If iYear >= ShortFormatBeginYear Then
                        iYear += 1900
                    Else
                        iYear += 2000
                    End If
                Else
                    iYear = CInt(sYear)
                End If
            End If
        Else
            sYear = value.Substring(6, 2)
            If String.IsNullOrWhiteSpace(sYear) Then
                iYear = Date.Today.Year
            Else
                iYear = CInt(sYear)
                If iYear >= ShortFormatBeginYear Then
                    iYear += 1900
                Else
                    iYear += 2000
                End If
            End If
        End If

        sMonth = value.Substring(3, 2)
        If String.IsNullOrWhiteSpace(sMonth) Then
            iMonth = Date.Today.Month
        Else
            iMonth = CInt(sMonth)
        End If

        iDay = CInt(value.Substring(0, 2))

        ' Clamps the day to the month length, so a day of 31 in a 30-day month becomes 30. An
        ' out-of-range month is left for the Date constructor to reject.
        If iMonth >= 1 AndAlso iMonth <= 12 Then
            Dim daysInMonth = Date.DaysInMonth(iYear, iMonth)
            If iDay > daysInMonth Then iDay = daysInMonth
        End If

        Dim result = New Date(iYear, iMonth, iDay)
        CheckMinMaxDate(result)
        Return result
    End Function

    Private Function DateToString(ByVal value As Date) As String
        If UseLongDate Then
            ' Prefixing "0000" and taking the rightmost digits gives a padded year: 2025 becomes
            ' "00002025", which yields "2025" in long format and "25" in short.
            Return Format(value.Day, "00") + "/" + Format(value.Month, "00") + "/" + Right(Format("0000" & value.Year, ""), 4)
        Else
            Return Format(value.Day, "00") + "/" + Format(value.Month, "00") + "/" + Right(Format("0000" & value.Year, ""), 2)
        End If
    End Function

    Private Function DateToString(ByVal value As Date?) As String
        If value.HasValue Then
            Return DateToString(value.Value)
        Else
            ' A null date renders as the empty mask text for the current format, never as an empty
            ' string.
            Return If(UseLongDate, LongEmptyValue, ShortEmptyValue)
        End If
    End Function

    Private Sub PopupDateNavigator_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Try
            ' Enter commits SelectedDate to the text and closes the popup. Escape closes the popup
            ' without committing.
            If Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Key.Enter Then
                AllowChangeValue = True
                EditValue = SelectedDate
                CodeEdit.ClosePopup()
                AllowChangeValue = False
                e.Handled = True
            ElseIf Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Key.Escape Then
                CodeEdit.CancelPopup()
            End If
        Catch ex As Exception
            ' Exceptions are passed to HostingEnvironment.ErrorHandler instead of escaping the key
            ' handler.
            HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Attaches the selection notifier when the navigator loads, then focuses the navigator on the
    ''' current date, or on Today if the text is empty or invalid. In that case Today is also
    ''' written to EditValue, and if the popup already counts as open, EditValueChanging turns it
    ''' into SelectedDate.
    ''' </summary>
    Private Sub PopupDateNavigator_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        PopupDateNavigator = CType(sender, DevExpress.Xpf.Editors.DateNavigator.DateNavigator)
        SelectedDatesChangeNotifier = New PropertyChangeNotifier(PopupDateNavigator, DevExpress.Xpf.Editors.DateNavigator.DateNavigator.SelectedDatesProperty)
        AddHandler SelectedDatesChangeNotifier.ValueChanged, AddressOf SelectedDatesChanged
        If DoValidate() Then
            Dim v As Date? = EditValue
            If v.HasValue Then
                PopupDateNavigator.FocusedDate = v.Value
            Else
                PopupDateNavigator.FocusedDate = Today
                EditValue = PopupDateNavigator.FocusedDate
            End If
        Else
            PopupDateNavigator.FocusedDate = Today
            EditValue = PopupDateNavigator.FocusedDate
        End If
        PopupDateNavigator.Focus()
    End Sub

    ''' <summary>
    ''' Uses the navigator's FocusedDate and clamps it. The EditValue write is then intercepted by
    ''' EditValueChanging while the popup is open.
    ''' </summary>
    Private Sub SelectedDatesChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim d = PopupDateNavigator.FocusedDate
        CheckMinMaxDate(d)
        EditValue = d
    End Sub

    ''' <summary>
    ''' Modifies the argument in place so that it lies within the range for the current format.
    ''' </summary>
    Private Sub CheckMinMaxDate(ByRef tmpDate As Date)
        If Not UseLongDate Then
            If tmpDate < MinShortDate Then
                tmpDate = MinShortDate
            ElseIf tmpDate > MaxShortDate Then
                tmpDate = MaxShortDate
            End If
        Else
            If tmpDate < MinLongDate Then
                tmpDate = MinLongDate
            ElseIf tmpDate > MaxLongDate Then
                tmpDate = MaxLongDate
            End If
        End If
    End Sub

    Private Sub PopupDateNavigator_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Injects a synthetic Space key press through the input manager's preview key-down route
        ' when the navigator gains focus.
        Dim args As New KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Space)
        args.RoutedEvent = Keyboard.PreviewKeyDownEvent
        InputManager.Current.ProcessInput(args)
    End Sub

    Private Sub CodeEdit_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles CodeEdit.PreviewKeyDown
        ' AndAlso binds tighter than OrElse, so this opens the popup on PageDown (Key.Next) alone,
        ' or on Ctrl+Down.
        If e.Key = Key.Next OrElse e.Key = Key.Down AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            CodeEdit.ShowPopup()
            e.Handled = True
        End If
    End Sub

    Private Sub DropDownControl_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized 'UserControl
        ' Applies SetFonts to the whole control once it has been initialised.
        SetFonts(Me)
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Replaces the editor's template with the one stored under the ButtonEditExt resource key.
        CodeEdit.Template = CType(FindResource(New ComponentResourceKey(GetType(ButtonEditExt), "ButtonEditExt")), System.Windows.Controls.ControlTemplate)
        ' Add any initialization after the InitializeComponent() call.
        IsRequired = False
        IsReadOnly = False
        ConsiderRequired = True

        IsRequiredChangeNotifier = New PropertyChangeNotifier(Me, IsRequiredProperty)
        AddHandler IsRequiredChangeNotifier.ValueChanged, AddressOf IsRequiredChanged
        IsReadOnlyChangeNotifier = New PropertyChangeNotifier(Me, IsReadOnlyProperty)
        ' Both properties share one handler, because the background and foreground depend on
        ' IsRequired and IsReadOnly together.
        AddHandler IsReadOnlyChangeNotifier.ValueChanged, AddressOf IsRequiredChanged
        AddHandler CodeEdit.MouseDoubleClick, AddressOf SelectAllValue
    End Sub

    Private Sub IsRequiredChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The required background applies only while the editor is editable. Otherwise the local
        ' Background and Foreground values are reset, so the editor falls back to its default
        ' styling.
        CodeEdit.IsReadOnly = IsReadOnly
        If IsRequired AndAlso Not IsReadOnly Then
            CodeEdit.Background = RequiredBush
        Else
            System.ComponentModel.DependencyPropertyDescriptor.FromProperty(System.Windows.Controls.Control.BackgroundProperty, GetType(PopupBaseEdit)).ResetValue(CodeEdit)
        End If
        If IsReadOnly Then
            CodeEdit.Foreground = ReadOnlyBush
        Else
            System.ComponentModel.DependencyPropertyDescriptor.FromProperty(System.Windows.Controls.Control.ForegroundProperty, GetType(PopupBaseEdit)).ResetValue(CodeEdit)
        End If
    End Sub

    Private Sub DateEditControl_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' Ctrl+Left moves to the start of the previous segment. A caret at 4 goes to 3, and a
        ' caret already at 3 goes to 0. The moved-to character is selected.
        If e.Key = Key.Left AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            Dim tmpPosition As Integer = CodeEdit.CaretIndex
            If tmpPosition <= 3 Then
                CodeEdit.CaretIndex = 0
            ElseIf tmpPosition <= 6 Then
                CodeEdit.CaretIndex = 3
            Else
                CodeEdit.CaretIndex = 6
            End If
            CodeEdit.Select(CodeEdit.CaretIndex, 1)
            e.Handled = True
        ElseIf e.Key = Key.Right AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            ' Ctrl+Right moves to the next segment start. From the year it goes to the year's last
            ' digit, which is 9 in long format and 7 in short.
            Dim tmpPosition As Integer = CodeEdit.CaretIndex
            If tmpPosition <= 2 Then
                CodeEdit.CaretIndex = 3
            ElseIf tmpPosition <= 5 Then
                CodeEdit.CaretIndex = 6
            Else
                CodeEdit.CaretIndex = If(UseLongDate, 9, 7)
            End If
            CodeEdit.Select(CodeEdit.CaretIndex, 1)
            e.Handled = True
        End If
    End Sub

    Private Sub CodeEdit_Spin(sender As Object, e As DevExpress.Xpf.Editors.SpinEventArgs) Handles CodeEdit.Spin
        ' The caret position picks the segment to step: 0–2 is the day, 3–5 the month, and beyond
        ' 5 the year. The handler always marks the event handled, so the editor's own spin never
        ' runs.
        Dim tmpPosition As Integer = CodeEdit.CaretIndex
        If tmpPosition >= 0 AndAlso tmpPosition <= 2 Then
            If ShiftDate(1, e.IsSpinUp) Then
                CodeEdit.CaretIndex = 1
                CodeEdit.Select(CodeEdit.CaretIndex, 1)
            End If
        ElseIf tmpPosition >= 3 AndAlso tmpPosition <= 5 Then
            If ShiftDate(2, e.IsSpinUp) Then
                CodeEdit.CaretIndex = 4
                CodeEdit.Select(CodeEdit.CaretIndex, 1)
            End If
        ElseIf tmpPosition > 5 Then
            If ShiftDate(3, e.IsSpinUp) Then
                CodeEdit.CaretIndex = If(UseLongDate, 9, 7)
                CodeEdit.Select(CodeEdit.CaretIndex, 1)
            End If
        End If
        e.Handled = True
    End Sub

    Public Function DoValidateWithoutRequired() As Boolean
        Dim result As Boolean = False
        ' The Finally block restores the required check even if validation throws.
        Try
            ConsiderRequired = False
            result = DoValidate()
        Finally
            ConsiderRequired = True
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Commits SelectedDate to the text and closes the popup, using the same AllowChangeValue
    ''' bracketing as the Enter key in the navigator.
    ''' </summary>
    Private Sub SetDateValue(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        AllowChangeValue = True
        EditValue = SelectedDate
        CodeEdit.ClosePopup()
        AllowChangeValue = False
    End Sub

    Private Sub DateChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Reads the DatePicker's text and updates SelectedDate only when that text parses with the
        ' current format.
        Dim val As String = CType(sender, System.Windows.Controls.DatePicker).Text
        If isAcceptable(val) Then
            Dim tmpD As Date? = StringToDate(val)
            If tmpD.HasValue Then SelectedDate = tmpD.Value
        End If
    End Sub

    ''' <summary>
    ''' Selects the whole text on a double-click, as wired in New.
    ''' </summary>
    Private Sub SelectAllValue(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        CodeEdit.SelectAll()
    End Sub
End Class
