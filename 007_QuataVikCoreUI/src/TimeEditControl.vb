' Edits a time of day as "HH:mm" or "HH:mm:ss" text under a regex mask whose two-character fields
' accept digits or blanks, and exposes the parsed value as a nullable TimeSpan. The mask is the
' only record of the seconds mode: ShowSeconds compares it with LongTimeMask, and every parse,
' format and empty template follows that answer. The Validate handler treats blank or template
' text as empty, enforces IsRequired, rejects text that StringToTimeSpan cannot parse and rewrites
' the rest in zero-padded form. Spin buttons and Ctrl+arrow keys choose the hours, minutes or
' seconds field from the caret position.
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation.Native
Imports DevExpress.Xpf.Editors.Validation
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Resources
Imports System.ComponentModel

Public Class TimeEditControl
    Inherits TextEdit

    Private IsReadOnlyChangeNotifier As PropertyChangeNotifier
    Private IsRequiredChangeNotifier As PropertyChangeNotifier
    ''' <summary>
    ''' True except during DoValidateWithoutRequired; only the required check reads it, so parsing
    ''' and reformatting still run when it is False.
    ''' </summary>
    Private ConsiderRequired As Boolean
    ''' <summary>
    ''' Set around EditValue writes made by the control itself. While it is True, the Validate
    ''' handler still replaces null with the template but skips every other check and rewrite.
    ''' </summary>
    Private SuppressValidation As Boolean

    Public Shared ReadOnly IsRequiredProperty As DependencyProperty =
     DependencyProperty.Register("IsRequired", GetType(Boolean), GetType(TimeEditControl))

    Public Sub New()
        MyBase.New()

        'Default properties
        Me.IsRequired = False
        Me.Focusable = True
        AllowNullInput = True
        ConsiderRequired = True
        Me.InvalidValueBehavior = InvalidValueBehavior.AllowLeaveEditor
        Me.Template = DirectCast(FindResource(New ComponentResourceKey(GetType(TextEditExt), "TextEditExt")), ControlTemplate)

        Me.MaskUseAsDisplayFormat = True
        Me.CausesValidation = True
        Me.ValidateOnTextInput = False
        Me.ValidateOnEnterKeyPressed = True

        Me.MaskAutoComplete = AutoCompleteType.Optimistic

        Me.MaskType = MaskType.RegEx
        Me.Mask = ShortTimeMask

        Me.AllowSpinOnMouseWheel = False

        ' Don't treat embedded blanks as undefined characters.
        ' (Otherwise, inserting a character at the beginning
        ' of the time strings while all characters are selected
        ' will produce a resulting string with a blank before the
        ' inserted character instead of after it.)
        Me.MaskIgnoreBlank = False

        ' Make the placeholder a blank.
        Me.MaskPlaceHolder = " "c

        Me.MaskUseAsDisplayFormat = True

        ' Mask was just set to the short form, so ShowSeconds is False and the field starts as "
        ' :  " rather than Nothing.
        Me.EditValue = If(ShowSeconds, LongEmptyValue, ShortEmptyValue)

        IsRequiredChangeNotifier = New PropertyChangeNotifier(Me, TimeEditControl.IsRequiredProperty)
        AddHandler IsRequiredChangeNotifier.ValueChanged, AddressOf IsRequiredChanged


        IsReadOnlyChangeNotifier = New PropertyChangeNotifier(Me, DevExpress.Xpf.Editors.BaseEdit.IsReadOnlyProperty)
        AddHandler IsReadOnlyChangeNotifier.ValueChanged, AddressOf IsRequiredChanged

    End Sub


    Public Property IsRequired() As Boolean
        Get
            Return GetValue(IsRequiredProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsRequiredProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Computed from Mask rather than stored, so assigning Mask directly also switches the mode.
    ''' </summary>
    Public Overridable Property ShowSeconds() As Boolean
        Get
            Return (Me.Mask = LongTimeMask)
        End Get
        Set(ByVal value As Boolean)
            ' The old value is parsed before Mask changes, because isAcceptable and
            ' StringToTimeSpan read ShowSeconds and must see the old layout. For example, "08:30"
            ' switched to seconds becomes "08:30:00", and "08:30:15" switched back becomes
            ' "08:30".
            Dim EditValue = Me.EditValue
            Dim Text As String = TryCast(EditValue, String)
            ' Null converts to the new mode's empty template; a non-string or unparsable value is
            ' written back unchanged.
            Dim CanConvert As Boolean = EditValue Is Nothing OrElse (Text IsNot Nothing AndAlso isAcceptable(Text))
            Dim Converted As Nullable(Of TimeSpan) = If(CanConvert, StringToTimeSpan(Text), Nothing)
            Me.Mask = If(value, LongTimeMask, ShortTimeMask)
            'Setting value of the control according to the Mask
            Me.EditValue = If(CanConvert, TimeSpanToString(Converted), EditValue)
        End Set
    End Property

#Region "Validation"

    ''' <summary>
    ''' Editable required fields get the required brush, and read-only fields get the read-only
    ''' foreground. In the other cases, ResetValue drops the local value so the template or style
    ''' value applies again.
    ''' </summary>
    Private Sub IsRequiredChanged(ByVal sender As Object, ByVal e As EventArgs)
        If IsRequired AndAlso Not IsReadOnly Then
            Me.Background = Settings.RequiredBush
        Else
            DependencyPropertyDescriptor.FromProperty(TimeEditControl.BackgroundProperty, GetType(TimeEditControl)).ResetValue(Me)
        End If
        If IsReadOnly Then
            Me.Foreground = Settings.ReadOnlyBush
        Else
            DependencyPropertyDescriptor.FromProperty(TimeEditControl.ForegroundProperty, GetType(TimeEditControl)).ResetValue(Me)
        End If
    End Sub

    Private Sub TextEditExt_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.Enter OrElse e.Key = Input.Key.Return Then
            Me.MoveFocus(New System.Windows.Input.TraversalRequest(Input.FocusNavigationDirection.Next))
        End If
    End Sub


    Private Sub TextEditExt_Validate(sender As Object, e As ValidationEventArgs) Handles Me.Validate

        'Check the empty values, check the validity only for a non-empty non-null value.
        Dim s As String = ""
        Dim isNullOrEmpty As Boolean

        ' Null is replaced by the empty template first, even while SuppressValidation is set.
        If e.Value Is Nothing Then
            isNullOrEmpty = True
            s = If(ShowSeconds, LongEmptyValue, ShortEmptyValue)
            EditValue = s
        Else
            ' DirectCast requires a String here. Both the current mode's template and
            ' whitespace-only text count as empty.
            s = DirectCast(e.Value, String)
            If ShowSeconds Then
                isNullOrEmpty = (s = LongEmptyValue)
            Else
                isNullOrEmpty = (s = ShortEmptyValue)
            End If

            ' Handle the case of a valid string with separator characters
            ' omitted, which should evaluate to the same null value.
            If String.IsNullOrWhiteSpace(s) Then
                isNullOrEmpty = True
            End If
        End If

        ' Skipped while the control is writing EditValue itself, so any Validate raised by the
        ' writes below returns without further changes.
        If Not SuppressValidation Then
            If isNullOrEmpty Then
                If IsRequired AndAlso ConsiderRequired Then
                    e.IsValid = False
                    e.ErrorContent = My.Resources.FieldIsEmptyWithoutName
                End If
                If String.IsNullOrWhiteSpace(s) Then
                    EditValue = If(ShowSeconds, LongEmptyValue, ShortEmptyValue)
                ElseIf CStr(EditValue) <> s Then
                    'Strip separator characters from the input, but ensure
                    'that the backing store is updated.
                    SuppressValidation = True
                    EditValue = s
                    SuppressValidation = False
                End If
            Else
                ' Unparsable text fails with InvalidTime. An example is a blank hour before filled
                ' minutes, "  :30", where CInt on the blanks throws.
                If Not isAcceptable(s) Then
                    e.IsValid = False
                    e.ErrorContent = My.Resources.InvalidTime
                Else
                    ' Parsing clamps and defaults fields, so the rewrite can change digits as well
                    ' as layout: "25:70" becomes "23:59", and "08:  " becomes "08:00".
                    Dim result = TimeSpanToString(StringToTimeSpan(s))

                    ' If the string was not already formatted, add the
                    ' proper field delimiters.
                    If (result <> s) Then
                        EditValue = result
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports only whether StringToTimeSpan succeeds. Any exception gives False, whether it comes
    ''' from CInt on non-digits or from Substring on text too short for the mode.
    ''' </summary>
    Private Function isAcceptable(value As String) As Boolean
        Try
            StringToTimeSpan(value)
            isAcceptable = True
        Catch ex As Exception
            isAcceptable = False
        End Try
        Return isAcceptable

    End Function

    ''' <summary>
    ''' Convert a string to a nullable TimeSpan value.  Return a null
    ''' TimeSpan for the empty string or an empty stripped string.
    ''' Supply defaults for omitted fields.
    ''' </summary>
    Private Function StringToTimeSpan(value As String) As Nullable(Of TimeSpan)
        ' Fields sit at fixed offsets: hours at 0, minutes at 3 and seconds at 6. Blank minutes or
        ' seconds read as 0 and every field is clamped into range, but blank hours get no default
        ' and make CInt throw.
        If String.IsNullOrWhiteSpace(value) Then
            Return Nothing
        ElseIf ShowSeconds = True AndAlso value = LongEmptyValue Then
            Return Nothing
        ElseIf ShowSeconds = False AndAlso value = ShortEmptyValue Then
            Return Nothing
        Else
            Dim hours As Integer
            Dim minutes As Integer
            Dim seconds As Integer
            Dim temp As String

            'Hours
            hours = CInt(value.Substring(0, 2))
            If hours < 0 Then
                hours = 0
            End If
            If hours > 23 Then
                hours = 23
            End If

            'Minutes
            temp = value.Substring(3, 2)
            If String.IsNullOrWhiteSpace(temp) Then
                minutes = 0
            Else
                minutes = CInt(temp)
            End If
            If minutes < 0 Then
                minutes = 0
            End If
            If minutes > 59 Then
                minutes = 59
            End If

            'Seconds
            If ShowSeconds Then
                temp = value.Substring(6, 2)
                If String.IsNullOrWhiteSpace(temp) Then
                    seconds = 0
                Else
                    seconds = CInt(temp)
                End If
                If seconds < 0 Then
                    seconds = 0
                End If
                If seconds > 59 Then
                    seconds = 59
                End If
            Else
                ' In the short mode, text after the minutes is ignored and seconds are 0.
                seconds = 0
            End If

            Return New TimeSpan(hours, minutes, seconds)
        End If
    End Function

#End Region

    Public ReadOnly Property TimSpanValue() As Nullable(Of TimeSpan)
        Get
            ' Unlike isAcceptable, this has no Try, so text that cannot be parsed raises its
            ' exception to the caller; empty text gives Nothing.
            Return StringToTimeSpan(DirectCast(EditValue, String))
        End Get
    End Property

    ''' <summary>
    ''' Prints only the Hours, Minutes and Seconds components, each padded to two digits; for
    ''' example, 8 h 5 min gives "08:05".
    ''' </summary>
    Private Function TimeSpanToString(value As TimeSpan) As String
        If ShowSeconds Then
            Return Format(value.Hours, "00") & ":" & Format(value.Minutes, "00") & ":" & Format(value.Seconds, "00")
        Else
            Return Format(value.Hours, "00") & ":" & Format(value.Minutes, "00")
        End If
    End Function

    Private Function TimeSpanToString(value As Nullable(Of TimeSpan)) As String
        If value.HasValue Then
            Return TimeSpanToString(value.Value)
        Else
            Return If(ShowSeconds, LongEmptyValue, ShortEmptyValue)
        End If
    End Function

    ''' <summary>
    ''' Try/Finally restores ConsiderRequired even if DoValidate throws; apart from the required
    ''' check, the Validate handler runs as usual, including reformatting.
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


#Region "Spin buttons"

    ''' <summary>
    ''' Caret 0 to 2 picks hours, 3 to 5 minutes, and beyond 5 seconds. On success, the caret lands
    ''' on that field's second digit (1, 4 or 7) with the digit selected; e.Handled is set even when
    ''' the shift fails.
    ''' </summary>
    Private Sub SpinHandler(sender As Object, e As SpinEventArgs) Handles Me.Spin

        Dim Caret As Integer = CaretIndex
        If Caret >= 0 AndAlso Caret <= 2 Then
            'Edit hours
            If ShiftTime(1, e.IsSpinUp) Then
                CaretIndex = 1
                Me.Select(CaretIndex, 1)
            End If
        ElseIf Caret >= 3 AndAlso Caret <= 5 Then
            'Edit minutes
            If ShiftTime(2, e.IsSpinUp) Then
                CaretIndex = 4
                Me.Select(CaretIndex, 1)
            End If
        ElseIf Caret > 5 Then
            'Edit seconds
            If ShiftTime(3, e.IsSpinUp) Then
                CaretIndex = 7
                Me.Select(CaretIndex, 1)
            End If
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Returns True only when EditValue ends up equal to the computed string; SpinHandler uses that
    ''' result to decide whether to move the caret.
    ''' </summary>
    Private Function ShiftTime(unit As Integer, increment As Boolean) As Boolean

        ' Validate before calculating the new date.
        ' Otherwise, spin actions and keyboard shortcuts
        ' will be ignored.
        DoValidate()

        'Shift date and time by a selected amount

        Dim s As String = DirectCast(EditValue, String)
        Dim strResult As String = Nothing
        ' An empty field, whether whitespace or the mode's template, is filled with the current
        ' clock time instead of being shifted, whatever the unit or direction.
        If String.IsNullOrWhiteSpace(s) Then
            strResult = Format(DateTime.Now, If(ShowSeconds, "HH:mm:ss", "HH:mm"))
        ElseIf ShowSeconds = True AndAlso s = LongEmptyValue Then
            strResult = Format(DateTime.Now, "HH:mm:ss")
        ElseIf ShowSeconds = False AndAlso s = ShortEmptyValue Then
            strResult = Format(DateTime.Now, "HH:mm")
        Else
            If HasValidationError Then
                Return False
            ElseIf isAcceptable(s) Then

                Dim hours As Integer
                Dim minutes As Integer


                If ShowSeconds Then
                    Dim seconds As Integer

                    ' Fields are read with plain CInt, without the blank defaults of
                    ' StringToTimeSpan, so this expects the zero-padded form the Validate handler
                    ' writes.
                    hours = CInt(s.Substring(0, 2))
                    minutes = CInt(s.Substring(3, 2))
                    seconds = CInt(s.Substring(6, 2))

                    ' Steps stop at the limits instead of wrapping or carrying. Spinning minutes
                    ' up at "09:59" leaves "09:59", while spinning hours up gives "10:59".
                    Select Case unit
                        Case 1
                            If increment AndAlso hours < 23 Then
                                hours += 1
                            ElseIf Not increment AndAlso hours > 0 Then
                                hours -= 1
                            End If
                        Case 2
                            If increment AndAlso minutes < 59 Then
                                minutes += 1
                            ElseIf Not increment AndAlso minutes > 0 Then
                                minutes -= 1
                            End If
                        Case 3
                            If increment AndAlso seconds < 59 Then
                                seconds += 1
                            ElseIf Not increment AndAlso seconds > 0 Then
                                seconds -= 1
                            End If
                    End Select

                    strResult = Format(hours, "00") & ":" & Format(minutes, "00") & ":" & Format(seconds, "00")
                Else
                    hours = CInt(s.Substring(0, 2))
                    minutes = CInt(s.Substring(3, 2))

                    Select Case unit
                        Case 1
                            If increment AndAlso hours < 23 Then
                                hours += 1
                            ElseIf Not increment AndAlso hours > 0 Then
                                hours -= 1
                            End If
                        Case 2
                            If increment AndAlso minutes < 59 Then
                                minutes += 1
                            ElseIf Not increment AndAlso minutes > 0 Then
                                minutes -= 1
                            End If
                    End Select

                    strResult = Format(hours, "00") & ":" & Format(minutes, "00")
                End If

            End If
        End If

        If (strResult Is Nothing) Then
            Return False
        End If

        Try
            ' The guard stops the Validate handler from reformatting this write. If the editor did
            ' not take the text, the field is cleared and the write is tried once more, and
            ' Finally always drops the flag.
            SuppressValidation = True
            EditValue = strResult
            If CStr(EditValue) <> strResult Then
                Clear()
                EditValue = strResult
            End If
        Finally
            SuppressValidation = False
        End Try

        Return strResult = DirectCast(EditValue, String)

    End Function

#End Region

#Region "Keyboard shortcuts"

    Private Sub PreviewKeyDownHandler(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' Ctrl+Left moves to the start of the current field, or of the previous field when the
        ' caret already sits at a field start: caret 4 goes to 3, and caret 3 goes to 0.
        If e.Key = Key.Left AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            Dim Caret As Integer = CaretIndex

            If Caret <= 3 Then
                'The selected field is hours
                CaretIndex = 0
            ElseIf Caret <= 6 Then
                'The selected field is minutes
                CaretIndex = 3
            Else
                'The selected field is seconds
                CaretIndex = 6
            End If

            Me.Select(CaretIndex, 1)
            e.Handled = True
        ElseIf e.Key = Key.Right AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            Dim Caret As Integer = CaretIndex

            If Caret <= 2 Then
                'The selected field is hours
                CaretIndex = 3
            ElseIf Caret <= 5 Then
                'The selected field is minutes
                CaretIndex = 6
            Else
                'The selected field is seconds
                CaretIndex = 7
            End If

            Me.Select(CaretIndex, 1)
            e.Handled = True
        End If
    End Sub

#End Region

#Region "Time"
    ''' <summary>
    ''' The empty templates are the masks with every digit position blank, and they double as the
    ''' null value: Nothing formats as "  :  " in the short mode.
    ''' </summary>
    Public Const ShortEmptyValue As String = "  :  "
    Private Const LongEmptyValue As String = "  :  :  "

    ''' <summary>
    ''' Each field is exactly two characters, digits or blanks, which is what the fixed offsets in
    ''' StringToTimeSpan, ShiftTime and the caret handlers rely on.
    ''' </summary>
    Private Const ShortTimeMask As String = "[0123456789 ]{2}:[0123456789 ]{2}"
    Private Const LongTimeMask As String = "[0123456789 ]{2}:[0123456789 ]{2}:[0123456789 ]{2}"
#End Region

End Class
