' Builds "change this field" rows inside a DialogWindow. Each row is its own horizontal layout
' group holding a check box named controlName & "ChB", which carries the caption, followed by an
' editor named controlName with no caption of its own. The public Add subs only construct a
' private helper class. That helper subscribes to its check box through WithEvents, so the check
' box's event delegate keeps the helper reachable after the Add call returns. While the box is
' unchecked, the editor is reset to a blank value, made read-only, made not required and
' revalidated. Checking the box unlocks the editor and restores the requirement the caller asked
' for, and IsFieldChanged later reads the box back by the same name suffix.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors

Public Module DialogChangeDemandControls

    ''' <summary>
    ''' Reads the check box that every Add sub registers under controlName &amp; "ChB", so
    ''' controlName must match the name used when the row was added. CBool turns a Nothing value
    ''' into False, so a name with no stored value reads as unchanged.
    ''' </summary>
    Public Function IsFieldChanged(dialog As DialogWindow, controlName As String) As Boolean
        Return CBool(dialog.Value(controlName & "ChB"))
    End Function

    ''' <summary>
    ''' Adds a check box plus single-value drop-down row. The isRequired flag only takes effect
    ''' while the box is checked, and codeLength, isShowComment and isCheckValue are handed to the
    ''' drop-down.
    ''' </summary>
    Public Sub AddChangeDemandDropDownControl(dialog As DialogWindow,
                                          controlName As String,
                                          controlCaption As String,
                                          idv As IDataView,
                                          Optional isRequired As Boolean = False,
                                          Optional allowAdditionButtons As Boolean = False,
                                          Optional storeValue As Boolean = False,
                                          Optional isShowComment As Boolean = True,
                                          Optional codeLength As Integer = -1,
                                          Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing,
                                          Optional isCheckValue As Boolean = True)

        ' The constructor's parameter order differs from this sub's own: isCheckValue comes before
        ' codeLength, so keep the positional arguments in this order when editing either
        ' signature.
        Dim CnDDC As New ChangeDemandDropDownControl(dialog, controlName, controlCaption, idv, isRequired, allowAdditionButtons,
                                                storeValue, isShowComment, isCheckValue, codeLength, changeLayout)

    End Sub

    ''' <summary>
    ''' Same pattern with a multi-select drop-down. This kind has no addition-button, comment or
    ''' code-length options.
    ''' </summary>
    Public Sub AddChangeDemandMultiSelectDropDownControl(dialog As DialogWindow,
                                          controlName As String,
                                          controlCaption As String,
                                          idv As IDataView,
                                          Optional isRequired As Boolean = False,
                                          Optional storeValue As Boolean = False,
                                          Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

        Dim CnDDC As New ChangeDemandMultiSelectDropDownControl(dialog, controlName, controlCaption, idv, isRequired, storeValue, changeLayout)

    End Sub

    ''' <summary>
    ''' String row. The length goes to AddStringControl, and isLeftAlign is used only to attach an
    ''' extra EditValueChanged handler in the helper.
    ''' </summary>
    Public Sub AddChangeDemandStringControl(dialog As DialogWindow,
                                            controlName As String,
                                            controlCaption As String,
                                            length As Short,
                                            Optional isRequired As Boolean = False,
                                            Optional storeValue As Boolean = False,
                                            Optional isLeftAlign As Boolean = False,
                                            Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

        Dim CnDDC As New ChangeDemandStringControl(dialog, controlName, controlCaption, length, isRequired, storeValue, isLeftAlign, changeLayout)

    End Sub

    ''' <summary>
    ''' Drop-down-with-comment row. The length defaults to 50 and horizontalAlignment to Left, and
    ''' both are forwarded unchanged to AddDropDownCommentControl.
    ''' </summary>
    Public Sub AddChangeDemandDropDownCommentControl(dialog As DialogWindow,
                                      controlName As String,
                                      controlCaption As String,
                                      idv As IDataView,
                                      Optional isRequired As Boolean = False,
                                      Optional storeValue As Boolean = False,
                                      Optional length As Short = 50,
                                      Optional horizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left,
                                      Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

        Dim CnDDC As New ChangeDemandDropDownCommentControl(dialog, controlName, controlCaption, idv, isRequired, storeValue, length, horizontalAlignment,
                                                                changeLayout)

    End Sub

    ''' <summary>
    ''' Boolean row made of two check boxes side by side, where the first decides whether the
    ''' second's value is to be changed. This kind has no isRequired option.
    ''' </summary>
    Public Sub AddChangeDemandBooleanControl(dialog As DialogWindow,
                                             controlName As String,
                                             controlCaption As String,
                                             Optional storeValue As Boolean = False,
                                             Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

        Dim CnDBC As New ChangeDemandBooleanControl(dialog, controlName, controlCaption, storeValue, changeLayout)

    End Sub

    ''' <summary>
    ''' Date row with useLongDate forwarded to AddDateControl. When isRequired is set, checking the
    ''' box pre-fills the date, as done in ChangeDemandDateEditControl.
    ''' </summary>
    Public Sub AddChangeDemandDateEditControl(dialog As DialogWindow,
                                             controlName As String,
                                             controlCaption As String,
                                             Optional useLongDate As Boolean = False,
                                             Optional isRequired As Boolean = False,
                                             Optional storeValue As Boolean = False,
                                             Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

        Dim CnDDC As New ChangeDemandDateEditControl(dialog, controlName, controlCaption, useLongDate, isRequired,
                                                        storeValue, changeLayout)

    End Sub

    ''' <summary>
    ''' Numeric row. The length, precision, allowNegativeNumbers and useCurrencyFormat values all go
    ''' straight to AddNumericControl, and an unchecked row holds 0D rather than an empty value.
    ''' </summary>
    Public Sub AddChangeDemandNumericControl(dialog As DialogWindow,
                                              controlName As String,
                                              controlCaption As String,
                                              length As Short,
                                              Optional precision As Short = 0,
                                              Optional isRequired As Boolean = False,
                                              Optional allowNegativeNumbers As Boolean = False,
                                              Optional useCurrencyFormat As Boolean = True,
                                              Optional storeValue As Boolean = False,
                                              Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

        Dim CnDNC As New ChangeDemandNumericControl(dialog, controlName, controlCaption, length, precision, isRequired, allowNegativeNumbers,
                                               useCurrencyFormat, storeValue, changeLayout)

    End Sub
    ''' <summary>
    ''' Time row. ShowSeconds decides whether the blank value the row is reset to is "00:00" or
    ''' "00:00:00".
    ''' </summary>
    Public Sub AddChangeDemandTimeControl(dialog As DialogWindow,
                                              controlName As String,
                                              controlCaption As String,
                                              Optional ShowSeconds As Boolean = False,
                                              Optional IsRequired As Boolean = False,
                                              Optional storeValue As Boolean = False,
                                              Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

        Dim CnDTC As New ChangeDemandTimeControl(dialog, controlName, controlCaption, ShowSeconds, IsRequired, storeValue, changeLayout)

    End Sub

    ''' <summary>
    ''' One check box governs two editors, registered as controlName &amp; "Date" and controlName
    ''' &amp; "Time". No editor is named plain controlName, so values must be read under the two
    ''' suffixed names.
    ''' </summary>
    Public Sub AddChangeDemandDateTimeEditControl(dialog As DialogWindow,
                                               controlName As String,
                                               controlCaption As String,
                                               Optional useLongDate As Boolean = False,
                                               Optional showSeconds As Boolean = False,
                                               Optional isRequired As Boolean = False,
                                               Optional storeValue As Boolean = False,
                                               Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

        Dim CnDDTC As New ChangeDemandDateTimeEditControl(dialog, controlName, controlCaption, useLongDate, showSeconds, isRequired,
                                                     storeValue, changeLayout)

    End Sub

    ''' <summary>
    ''' Combo-box row whose choices come from ItemsSource. The length and horizontalAlignment values
    ''' are passed on to AddComboBoxControl.
    ''' </summary>
    Public Sub AddAddChangeDemandComboBoxControl(dialog As DialogWindow,
                                              controlName As String,
                                              controlCaption As String,
                                              length As Short,
                                              ItemsSource As IEnumerable(Of String),
                                              Optional isRequired As Boolean = False,
                                              Optional storeValue As Boolean = False,
                                              Optional horizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left,
                                              Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

        Dim CnDCBC As New ChangeDemandComboBoxControl(dialog, controlName, controlCaption, length, ItemsSource, isRequired, storeValue,
                                                      horizontalAlignment, changeLayout)

    End Sub

    ''' <summary>
    ''' Forwards to the dialog's own AddLine, so a layout built through this module can add its line
    ''' without calling DialogWindow directly.
    ''' </summary>
    Public Sub AddLine(dialog As DialogWindow)

        dialog.AddLine()

    End Sub

    ''' <summary>
    ''' Backs AddChangeDemandDropDownControl by keeping the check box and the drop-down in step. The
    ''' other helper classes below share this constructor-and-handler shape and differ in the editor
    ''' type and in what counts as blank for it.
    ''' </summary>
    Private Class ChangeDemandDropDownControl

        ''' <summary>
        ''' Holds the caller's isRequired. The control's own IsRequired is forced to False while
        ''' unchecked, so this field is the only place the requirement can be restored from when the
        ''' box is checked again.
        ''' </summary>
        Private mIsControlRequired As Boolean

        Public Control As DropDownControl
        ''' <summary>
        ''' WithEvents lets the Handles clause below subscribe to whichever check box the
        ''' constructor assigns here.
        ''' </summary>
        Public WithEvents CheckControl As CheckEditExt

        Public Sub New(dialog As DialogWindow,
                                                   controlName As String,
                                                   controlCaption As String,
                                                   idv As IDataView,
                                                   Optional isRequired As Boolean = False,
                                                   Optional allowAdditionButtons As Boolean = False,
                                                   Optional storeValue As Boolean = False,
                                                   Optional isShowComment As Boolean = True,
                                                   Optional isCheckValue As Boolean = True,
                                                   Optional codeLength As Integer = -1,
                                                   Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

            ' Stored before the controls are created, so the same value reaches the factory call
            ' now and the handler later.
            mIsControlRequired = isRequired
            ' Each row gets its own horizontal group inside changeLayout, which keeps the check
            ' box and its editor together.
            Dim lgHor As DevExpress.Xpf.LayoutControl.LayoutGroup = dialog.AddHorizontalLayoutGroup(changeLayout, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            ' The check box is added first, so it precedes the editor in the group, and it carries
            ' the caption while the editor gets "". Because storeValue is passed, the box may not
            ' start unchecked, so its state is read below rather than assumed.
            CheckControl = dialog.AddBooleanControl(lgHor, controlName & "ChB", controlCaption, storeValue, False)
            ' Created with the caller's requirement. The block below overrides it when the row
            ' starts unchecked.
            Control = dialog.AddDropDownControl(lgHor, controlName, "", idv, mIsControlRequired, allowAdditionButtons, storeValue, isShowComment, codeLength)
            ' isCheckValue is set on the created control directly, because AddDropDownControl does
            ' not take it as an argument.
            Control.CheckValue = isCheckValue
            ' IsChecked is a Nullable(Of Boolean) read through .Value, so the box must hold True
            ' or False at this point. An unchecked start gives a blank code, read-only, not
            ' required, then a revalidation against the relaxed rule.
            If Not CheckControl.IsChecked.Value Then
                Control.Code = ""
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If

        End Sub

        ''' <summary>
        ''' Runs on every toggle in either direction, including any change to the check box made
        ''' from code.
        ''' </summary>
        Private Sub CheckControl_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CheckControl.EditValueChanged
            ' Clearing happens before the branch, so unchecking discards the entry and re-checking
            ' starts from an empty code rather than the value typed earlier.
            Control.Code = ""
            ' A Nullable Boolean in an If treats Nothing like False, so an indeterminate box falls
            ' to the Else branch and locks the editor.
            If CheckControl.IsChecked Then
                Control.IsReadOnly = False
                ' Restores the caller's requirement from mIsControlRequired. This branch does not
                ' call DoValidate.
                Control.IsRequired = mIsControlRequired
            Else
                Control.IsReadOnly = True
                Control.IsRequired = False
                ' DoValidate runs only when locking, so the now empty and no longer required value
                ' is checked again.
                Control.DoValidate()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Same shape as ChangeDemandDropDownControl, but the selection is blanked through
    ''' SelectedString instead of Code.
    ''' </summary>
    Private Class ChangeDemandMultiSelectDropDownControl

        ''' <summary>
        ''' Caller's isRequired, restored when the box is checked, as in the other helpers.
        ''' </summary>
        Private mIsControlRequired As Boolean

        Public Control As MultiSelectDropDownControl
        Public WithEvents CheckControl As CheckEditExt

        Public Sub New(dialog As DialogWindow,
                                                   controlName As String,
                                                   controlCaption As String,
                                                   idv As IDataView,
                                                   Optional isRequired As Boolean = False,
                                                   Optional storeValue As Boolean = False,
                                                   Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

            mIsControlRequired = isRequired
            Dim lgHor As DevExpress.Xpf.LayoutControl.LayoutGroup = dialog.AddHorizontalLayoutGroup(changeLayout, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            CheckControl = dialog.AddBooleanControl(lgHor, controlName & "ChB", controlCaption, storeValue, False)
            Control = dialog.AddMultiSelectDropDownControl(lgHor, controlName, "", idv, mIsControlRequired, storeValue)
            ' Same unchecked start as the single drop-down: an empty selection, locked, not
            ' required, then revalidated.
            If Not CheckControl.IsChecked.Value Then
                Control.SelectedString = ""
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If

        End Sub

        Private Sub CheckControl_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CheckControl.EditValueChanged
            ' Empties the selection on every toggle, so a re-enabled row starts with nothing
            ' selected.
            Control.SelectedString = ""
            If CheckControl.IsChecked Then
                Control.IsReadOnly = False
                Control.IsRequired = mIsControlRequired
            Else
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Variant for the drop-down with comment, where blank means an empty Text.
    ''' </summary>
    Private Class ChangeDemandDropDownCommentControl

        Private mIsControlRequired As Boolean

        Public Control As DropDownCommentControl
        Public WithEvents CheckControl As CheckEditExt

        Public Sub New(dialog As DialogWindow,
                                                   controlName As String,
                                                   controlCaption As String,
                                                   idv As IDataView,
                                                   Optional isRequired As Boolean = False,
                                                   Optional storeValue As Boolean = False,
                                                   Optional length As Short = 50,
                                                   Optional horizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left,
                                                   Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

            mIsControlRequired = isRequired
            Dim lgHor As DevExpress.Xpf.LayoutControl.LayoutGroup = dialog.AddHorizontalLayoutGroup(changeLayout, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            CheckControl = dialog.AddBooleanControl(lgHor, controlName & "ChB", controlCaption, storeValue, False)
            ' The length and horizontalAlignment values configure only this editor, since the
            ' check box is created without them.
            Control = dialog.AddDropDownCommentControl(lgHor, controlName, "", idv, mIsControlRequired, storeValue, length, horizontalAlignment)
            If Not CheckControl.IsChecked.Value Then
                Control.Text = ""
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If

        End Sub

        Private Sub CheckControl_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CheckControl.EditValueChanged
            ' Text is cleared on every toggle, so switching the row off and on again loses the
            ' text entered earlier.
            Control.Text = ""
            If CheckControl.IsChecked Then
                Control.IsReadOnly = False
                Control.IsRequired = mIsControlRequired
            Else
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Text editor variant, where blank means an empty Text.
    ''' </summary>
    Private Class ChangeDemandStringControl

        Private mIsControlRequired As Boolean

        Public Control As TextEditExt
        Public WithEvents CheckControl As CheckEditExt

        Public Sub New(dialog As DialogWindow,
                                                   controlName As String,
                                                   controlCaption As String,
                                                   length As Short,
                                                   Optional isRequired As Boolean = False,
                                                   Optional storeValue As Boolean = False,
                                                   Optional isLeftAlign As Boolean = False,
                                                   Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

            mIsControlRequired = isRequired
            Dim lgHor As DevExpress.Xpf.LayoutControl.LayoutGroup = dialog.AddHorizontalLayoutGroup(changeLayout, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            CheckControl = dialog.AddBooleanControl(lgHor, controlName & "ChB", controlCaption, storeValue, False)
            Control = dialog.AddStringControl(lgHor, controlName, "", length, mIsControlRequired, storeValue)
            ' The handler is attached before the reset below, so it is already in place when the
            ' editor is first blanked. Rows without isLeftAlign never get it.
            If isLeftAlign Then
                AddHandler Control.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
            End If
            If Not CheckControl.IsChecked.Value Then
                ' Unchecked start: empty text, locked, not required, revalidated.
                Control.Text = ""
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If

        End Sub

        Private Sub CheckControl_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CheckControl.EditValueChanged
            ' Runs before the branch, so both checking and unchecking leave the text empty.
            Control.Text = ""
            If CheckControl.IsChecked Then
                Control.IsReadOnly = False
                Control.IsRequired = mIsControlRequired
            Else
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' CheckControl enables the change and Control holds the value itself. There is no
    ''' mIsControlRequired field, because the value check box never gets a required flag here.
    ''' </summary>
    Private Class ChangeDemandBooleanControl

        Public Control As CheckEditExt
        Public WithEvents CheckControl As CheckEditExt

        Public Sub New(dialog As DialogWindow,
                                                   controlName As String,
                                                   controlCaption As String,
                                                   Optional storeValue As Boolean = False,
                                                   Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

            Dim lgHor As DevExpress.Xpf.LayoutControl.LayoutGroup = dialog.AddHorizontalLayoutGroup(changeLayout, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            CheckControl = dialog.AddBooleanControl(lgHor, controlName & "ChB", controlCaption, storeValue, False)
            ' Both boxes come from AddBooleanControl, and only the name suffix and the empty
            ' caption tell them apart.
            Control = dialog.AddBooleanControl(lgHor, controlName, "", storeValue, False)
            If Not CheckControl.IsChecked.Value Then
                ' Blank for a boolean is False, so an unchecked row reads as a False value from
                ' Control.
                Control.IsChecked = False
                Control.IsReadOnly = True
                Control.DoValidate()
            End If

        End Sub

        Private Sub CheckControl_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CheckControl.EditValueChanged
            ' Every toggle resets the value to False. Unlike the other helpers, this one never
            ' touches IsRequired.
            Control.IsChecked = False
            If CheckControl.IsChecked Then
                Control.IsReadOnly = False
            Else
                Control.IsReadOnly = True
                Control.DoValidate()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Date variant, where blank is Nothing and a required row gets a default date when checked.
    ''' </summary>
    Private Class ChangeDemandDateEditControl

        Private mIsControlRequired As Boolean

        Public Control As DateEditControl
        Public WithEvents CheckControl As CheckEditExt

        Public Sub New(dialog As DialogWindow,
                                                   controlName As String,
                                                   controlCaption As String,
                                                   Optional useLongDate As Boolean = False,
                                                   Optional isRequired As Boolean = False,
                                                   Optional storeValue As Boolean = False,
                                                   Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

            mIsControlRequired = isRequired
            Dim lgHor As DevExpress.Xpf.LayoutControl.LayoutGroup = dialog.AddHorizontalLayoutGroup(changeLayout, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            CheckControl = dialog.AddBooleanControl(lgHor, controlName & "ChB", controlCaption, storeValue, False)
            Control = dialog.AddDateControl(lgHor, controlName, "", useLongDate, mIsControlRequired, storeValue)
            If Not CheckControl.IsChecked.Value Then
                ' Setting Nothing leaves the date editor without a value.
                Control.EditValue = Nothing
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If

        End Sub

        Private Sub CheckControl_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CheckControl.EditValueChanged
            ' EditValue is a nullable date, as the HasValue test below relies on.
            Control.EditValue = Nothing
            If CheckControl.IsChecked Then
                Control.IsReadOnly = False
                Control.IsRequired = mIsControlRequired
                ' When the row is required, checking the box pre-fills
                ' Settings.HostingEnvironment.CurrentDate instead of leaving the required field
                ' empty. The HasValue test skips this if the editor already holds a date after the
                ' reset above.
                If mIsControlRequired Then
                    If Not Control.EditValue.HasValue Then
                        Control.EditValue = Settings.HostingEnvironment.CurrentDate
                    End If
                End If

            Else
                ' Locking does not assign a date, so an unchecked row stays at Nothing.
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Numeric variant, where blank is zero rather than an empty value.
    ''' </summary>
    Private Class ChangeDemandNumericControl

        Private mIsControlRequired As Boolean

        Public Control As PopupCalcEditExt
        Public WithEvents CheckControl As CheckEditExt

        Public Sub New(dialog As DialogWindow,
                                                   controlName As String,
                                                   controlCaption As String,
                                                   length As Short,
                                                   Optional precision As Short = 0,
                                                   Optional isRequired As Boolean = False,
                                                   Optional allowNegativeNumbers As Boolean = False,
                                                   Optional useCurrencyFormat As Boolean = True,
                                                   Optional storeValue As Boolean = False,
                                                   Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

            mIsControlRequired = isRequired
            Dim lgHor As DevExpress.Xpf.LayoutControl.LayoutGroup = dialog.AddHorizontalLayoutGroup(changeLayout, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            CheckControl = dialog.AddBooleanControl(lgHor, controlName & "ChB", controlCaption, storeValue, False)
            Control = dialog.AddNumericControl(lgHor, controlName, "", length, precision, mIsControlRequired, allowNegativeNumbers, useCurrencyFormat, storeValue)
            If Not CheckControl.IsChecked.Value Then
                ' Blank is the Decimal 0D rather than Nothing, so an unchecked numeric row still
                ' carries zero.
                Control.EditValue = 0D
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If

        End Sub

        Private Sub CheckControl_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CheckControl.EditValueChanged
            ' Reset to 0D on every toggle, so a re-enabled row starts at zero.
            Control.EditValue = 0D
            If CheckControl.IsChecked Then
                Control.IsReadOnly = False
                Control.IsRequired = mIsControlRequired
            Else
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If
        End Sub

    End Class
    ''' <summary>
    ''' Time variant, where blank is a zero time string and not an empty one.
    ''' </summary>
    Private Class ChangeDemandTimeControl

        Private mIsControlRequired As Boolean

        Public Control As TimeEditControl
        Public WithEvents CheckControl As CheckEditExt

        Public Sub New(dialog As DialogWindow, controlName As String, controlCaption As String,
                       Optional ShowSeconds As Boolean = False, Optional IsRequired As Boolean = False,
                       Optional storeValue As Boolean = False, Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

            mIsControlRequired = IsRequired
            Dim lgHor As DevExpress.Xpf.LayoutControl.LayoutGroup = dialog.AddHorizontalLayoutGroup(changeLayout, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            CheckControl = dialog.AddBooleanControl(lgHor, controlName & "ChB", controlCaption, storeValue, False)
            ' This call passes the IsRequired parameter directly instead of mIsControlRequired.
            ' Both hold the same value here.
            Control = dialog.AddTimeControl(lgHor, controlName, "", ShowSeconds, IsRequired, storeValue)
            If Not CheckControl.IsChecked.Value Then
                ' Builds the blank from the ShowSeconds argument: False gives "00:00" and True
                ' gives "00:00:00".
                Control.EditValue = "00:00" & If(ShowSeconds, ":00", "")
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If

        End Sub

        Private Sub CheckControl_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CheckControl.EditValueChanged
            ' The format comes from Control.ShowSeconds, the editor's own setting, because the
            ' constructor argument is not stored.
            Control.EditValue = "00:00" & If(Control.ShowSeconds, ":00", "")
            If CheckControl.IsChecked Then
                Control.IsReadOnly = False
                Control.IsRequired = mIsControlRequired
            Else
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' One check box governs a date editor and a time editor, which are blanked, locked and
    ''' pre-filled together.
    ''' </summary>
    Private Class ChangeDemandDateTimeEditControl

        Private mIsControlRequired As Boolean

        ''' <summary>
        ''' Both editor fields are set once in the constructor and both follow the single
        ''' CheckControl.
        ''' </summary>
        Public DateControl As DateEditControl
        Public TimeControl As TimeEditControl
        Public WithEvents CheckControl As CheckEditExt

        Public Sub New(dialog As DialogWindow,
                                                   controlName As String,
                                                   controlCaption As String,
                                                   Optional useLongDate As Boolean = False,
                                                   Optional showSeconds As Boolean = False,
                                                   Optional isRequired As Boolean = False,
                                                   Optional storeValue As Boolean = False,
                                                   Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

            mIsControlRequired = isRequired
            Dim lgHor As DevExpress.Xpf.LayoutControl.LayoutGroup = dialog.AddHorizontalLayoutGroup(changeLayout, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            CheckControl = dialog.AddBooleanControl(lgHor, controlName & "ChB", controlCaption, storeValue, False)
            ' Registered as controlName & "Date", while the time editor below uses controlName &
            ' "Time".
            DateControl = dialog.AddDateControl(lgHor, controlName & "Date", "", useLongDate, mIsControlRequired, storeValue)
            ' Both halves take the same requirement, so a required row needs a date and a time.
            TimeControl = dialog.AddTimeControl(lgHor, controlName & "Time", "", showSeconds, mIsControlRequired, storeValue)
            If Not CheckControl.IsChecked.Value Then
                DateControl.EditValue = Nothing
                DateControl.IsReadOnly = True
                DateControl.IsRequired = False
                DateControl.DoValidate()
                ' Blank time here is "", not the "00:00" used by ChangeDemandTimeControl.
                TimeControl.EditValue = ""
                TimeControl.IsReadOnly = True
                TimeControl.IsRequired = False
                TimeControl.DoValidate()
            End If

        End Sub

        Private Sub CheckControl_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CheckControl.EditValueChanged
            ' Both halves are cleared before the branch, so a toggle never leaves one half with an
            ' old value.
            DateControl.EditValue = Nothing
            TimeControl.EditValue = ""
            If CheckControl.IsChecked Then
                DateControl.IsReadOnly = False
                DateControl.IsRequired = mIsControlRequired
                TimeControl.IsReadOnly = False
                TimeControl.IsRequired = mIsControlRequired
                ' As in the date-only row, a required date is pre-filled with
                ' Settings.HostingEnvironment.CurrentDate when the editor has no value.
                If mIsControlRequired Then
                    If Not DateControl.EditValue.HasValue Then
                        DateControl.EditValue = Settings.HostingEnvironment.CurrentDate
                    End If
                End If
                ' Convert.ToString turns Nothing into "", and trimming spaces and colons makes a
                ' masked empty value such as " : " count as empty too. A value like "00:00" keeps
                ' its zeros and is not filled.
                If mIsControlRequired AndAlso Convert.ToString(TimeControl.EditValue).Trim(" "c, ":"c).Length = 0 Then
                    ' Fills the current clock time from DateTime.Now. For example, at 14:05:09
                    ' this gives "14:05", or "14:05:09" with ShowSeconds, while the date comes
                    ' from Settings.HostingEnvironment.CurrentDate instead.
                    TimeControl.EditValue = If(TimeControl.ShowSeconds, DateTime.Now.ToString("HH:mm:ss"), DateTime.Now.ToString("HH:mm"))
                End If
            Else
                ' Both editors are locked and revalidated together, so neither stays required on
                ' its own.
                DateControl.IsReadOnly = True
                DateControl.IsRequired = False
                DateControl.DoValidate()
                TimeControl.IsReadOnly = True
                TimeControl.IsRequired = False
                TimeControl.DoValidate()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Combo-box variant over a fixed list of strings, where blank means an empty Text.
    ''' </summary>
    Private Class ChangeDemandComboBoxControl

        Private mIsControlRequired As Boolean

        Public Control As ComboBoxEditExt
        Public WithEvents CheckControl As CheckEditExt

        Public Sub New(dialog As DialogWindow,
                                                   controlName As String,
                                                   controlCaption As String,
                                                   length As Short, itemsSource As IEnumerable(Of String),
                                                   Optional isRequired As Boolean = False,
                                                   Optional storeValue As Boolean = False,
                                                   Optional horizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left,
                                                   Optional changeLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)

            mIsControlRequired = isRequired
            Dim lgHor As DevExpress.Xpf.LayoutControl.LayoutGroup = dialog.AddHorizontalLayoutGroup(changeLayout, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            CheckControl = dialog.AddBooleanControl(lgHor, controlName & "ChB", controlCaption, storeValue, False)
            ' The itemsSource list and horizontalAlignment go only to the combo box, and the check
            ' box is created the same way as in every other row.
            Control = dialog.AddComboBoxControl(lgHor, controlName, "", length, itemsSource, mIsControlRequired, storeValue, horizontalAlignment)
            If Not CheckControl.IsChecked.Value Then
                ' Unchecked start: no text, locked, not required, revalidated.
                Control.Text = ""
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If

        End Sub

        Private Sub CheckControl_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CheckControl.EditValueChanged
            ' Clears the text before the branch, so a re-enabled row starts with no item chosen.
            Control.Text = ""
            If CheckControl.IsChecked Then
                Control.IsReadOnly = False
                Control.IsRequired = mIsControlRequired
            Else
                Control.IsReadOnly = True
                Control.IsRequired = False
                Control.DoValidate()
            End If
        End Sub

    End Class

End Module
