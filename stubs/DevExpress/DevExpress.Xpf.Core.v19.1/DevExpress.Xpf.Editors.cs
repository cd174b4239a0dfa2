// Stand-in for the DevExpress.Xpf.Editors namespace (DevExpress.Xpf.Core.v19.1): the data editors (text, button,
// combo box, check, spin, date, calculator, password, progress bar, list box...), their buttons, event
// arguments and localizer. Each editor keeps its edit value and raises EditValueChanged and Validate when the
// value changes; nothing is drawn.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Markup;
using DevExpress.Xpf.Editors.Validation;
using DevExpress.XtraEditors.DXErrorProvider;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors", "DevExpress.Xpf.Editors")]
[assembly: XmlnsPrefix("http://schemas.devexpress.com/winfx/2008/xaml/editors", "dxe")]

namespace DevExpress.Xpf.Editors
{
    public delegate void EditValueChangedEventHandler(object sender, EditValueChangedEventArgs e);
    public delegate void EditValueChangingEventHandler(object sender, EditValueChangingEventArgs e);
    public delegate void ValidationEventHandler(object sender, ValidationEventArgs e);
    public delegate void OpenPopupEventHandler(object sender, OpenPopupEventArgs e);
    public delegate void SpinEventHandler(object sender, SpinEventArgs e);

    public class EditValueChangedEventArgs : RoutedEventArgs
    {
        public EditValueChangedEventArgs(object oldValue, object newValue) { OldValue = oldValue; NewValue = newValue; }
        public object OldValue { get; private set; }
        public object NewValue { get; private set; }
    }

    public class EditValueChangingEventArgs : RoutedEventArgs
    {
        public EditValueChangingEventArgs(object oldValue, object newValue) { OldValue = oldValue; NewValue = newValue; }
        public object OldValue { get; private set; }
        public object NewValue { get; private set; }
        public bool IsCancel { get; set; }
    }

    /// <summary>What Validate hands its handlers: the value, and the verdict they set.</summary>
    public class ValidationEventArgs : RoutedEventArgs
    {
        public ValidationEventArgs(object value) : this(value, UpdateEditorSource.DoValidate) { }
        public ValidationEventArgs(object value, UpdateEditorSource updateSource) { Value = value; IsValid = true; UpdateSource = updateSource; }
        public UpdateEditorSource UpdateSource { get; private set; }
        public object Value { get; private set; }
        public bool IsValid { get; set; }
        public object ErrorContent { get; set; }
        public ErrorType ErrorType { get; set; } = ErrorType.Default;
        public void SetError(object errorContent) { SetError(errorContent, ErrorType.Default); }
        public void SetError(object errorContent, ErrorType errorType) { IsValid = false; ErrorContent = errorContent; ErrorType = errorType; }
    }

    public class OpenPopupEventArgs : RoutedEventArgs
    {
        public bool Cancel { get; set; }
    }

    public class SpinEventArgs : RoutedEventArgs
    {
        public SpinEventArgs(bool isSpinUp) { IsSpinUp = isSpinUp; }
        public bool IsSpinUp { get; private set; }
    }

    public enum ContentDisplayMode { None, Value, Content }
    public enum MaskType { None, Simple, Numeric, DateTime, DateTimeAdvancingCaret, RegEx, Regular, TimeSpan }
    public enum ShowLoadDialogOnClickMode { Auto, Always, Empty, Never }
    public enum ShowMenuMode { Always, Hover, Never }
    public enum EditMode { Standalone, InplaceInactive, InplaceActive }
    public enum UpdateEditorSource { DoValidate, ValueChanging, EnterKeyPressed, LostFocus, TextInput }
    public enum GlyphKind { None, User, Regular, Cancel, Apply, Up, Down, Left, Right, Plus, Minus, Redo, Undo, Refresh, Search, Edit, NextPage, PrevPage, Last, First, DropDown }

    /// <summary>Base of the editors: the edit value, read-only state and validation.</summary>
    public class BaseEdit : Control
    {
        public static readonly DependencyProperty EditValueProperty = DependencyProperty.Register("EditValue", typeof(object), typeof(BaseEdit),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((BaseEdit)d).OnEditValueChanged(e.OldValue, e.NewValue)));
        public static readonly DependencyProperty IsReadOnlyProperty = DependencyProperty.Register("IsReadOnly", typeof(bool), typeof(BaseEdit), new PropertyMetadata(false));
        public static readonly DependencyProperty DisplayFormatStringProperty = DependencyProperty.Register("DisplayFormatString", typeof(string), typeof(BaseEdit), new PropertyMetadata(null));
        public static readonly DependencyProperty EditTemplateProperty = DependencyProperty.Register("EditTemplate", typeof(ControlTemplate), typeof(BaseEdit), new PropertyMetadata(null));
        public ControlTemplate EditTemplate { get { return (ControlTemplate)GetValue(EditTemplateProperty); } set { SetValue(EditTemplateProperty, value); } }
        public static readonly RoutedEvent EditValueChangedEvent = EventManager.RegisterRoutedEvent("EditValueChanged", RoutingStrategy.Direct, typeof(EditValueChangedEventHandler), typeof(BaseEdit));

        public object EditValue { get { return GetValue(EditValueProperty); } set { SetValue(EditValueProperty, value); } }
        public bool IsReadOnly { get { return (bool)GetValue(IsReadOnlyProperty); } set { SetValue(IsReadOnlyProperty, value); } }
        public bool ShowBorder { get; set; } = true;
        public string DisplayFormatString { get { return (string)GetValue(DisplayFormatStringProperty); } set { SetValue(DisplayFormatStringProperty, value); } }
        public string DisplayText { get { return EditValue == null ? NullText : string.Format("{0:" + DisplayFormatString + "}", EditValue); } }
        public string NullText { get; set; }
        public bool ShowNullText { get; set; }
        public bool AllowNullInput { get; set; } = true;
        public bool ValidateOnTextInput { get; set; }
        public bool ValidateOnEnterKeyPressed { get; set; } = true;
        public InvalidValueBehavior InvalidValueBehavior { get; set; }
        public bool CausesValidation { get; set; } = true;
        public bool HasValidationError { get; private set; }
        public object ValidationError { get; private set; }
        /// <summary>True while the editor holds the keyboard focus.</summary>
        public bool IsEditorActive { get { return IsKeyboardFocusWithin; } }
        public HorizontalAlignment EditorHorizontalAlignment { get; set; }
        public VerticalAlignment EditorVerticalAlignment { get; set; }

        public event EditValueChangedEventHandler EditValueChanged { add { AddHandler(EditValueChangedEvent, value); } remove { RemoveHandler(EditValueChangedEvent, value); } }
        public event EditValueChangingEventHandler EditValueChanging;
        public event ValidationEventHandler Validate;

        protected virtual void OnEditValueChanged(object oldValue, object newValue)
        {
            // This stub raises EditValueChanging after the new value is already stored and never
            // reads IsCancel. In DevExpress the event comes before the change, and setting
            // IsCancel keeps the old value.
            EditValueChanging?.Invoke(this, new EditValueChangingEventArgs(oldValue, newValue));
            RaiseEvent(new EditValueChangedEventArgs(oldValue, newValue) { RoutedEvent = EditValueChangedEvent });
            // This is the only place the stub validates on its own. DevExpress also validates when
            // the editor loses focus or Enter is pressed. Here ValidateOnEnterKeyPressed,
            // InvalidValueBehavior and CausesValidation are never read, and a rejected value stays
            // in EditValue.
            if (ValidateOnTextInput) DoValidate(UpdateEditorSource.ValueChanging);
        }

        /// <summary>Runs the Validate handlers on the current value; false when one of them rejects it.</summary>
        public bool DoValidate() { return DoValidate(UpdateEditorSource.DoValidate); }
        bool DoValidate(UpdateEditorSource source)
        {
            var e = new ValidationEventArgs(EditValue, source);
            Validate?.Invoke(this, e);
            HasValidationError = !e.IsValid;
            ValidationError = e.IsValid ? null : e.ErrorContent;
            return e.IsValid;
        }

        public void ClearError() { HasValidationError = false; ValidationError = null; }
        /// <summary>
        /// Empty in this stub, so no text gets selected, unlike DevExpress, where SelectAll selects
        /// the editor's text.
        /// </summary>
        public void SelectAll() { }
    }

    /// <summary>Text-holding editor: the text is the edit value as a string.</summary>
    public class TextEditBase : BaseEdit
    {
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register("Text", typeof(string), typeof(TextEditBase),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => { var t = (TextEditBase)d; if (!Equals(t.EditValue, e.NewValue)) t.EditValue = e.NewValue; }));
        public static readonly DependencyProperty MaxLengthProperty = DependencyProperty.Register("MaxLength", typeof(int), typeof(TextEditBase), new PropertyMetadata(0));
        public static readonly DependencyProperty IsPrintingModeProperty = DependencyProperty.Register("IsPrintingMode", typeof(bool), typeof(TextEditBase), new PropertyMetadata(false));
        public static readonly DependencyProperty PrintTextWrappingProperty = DependencyProperty.Register("PrintTextWrapping", typeof(TextWrapping), typeof(TextEditBase), new PropertyMetadata(TextWrapping.NoWrap));

        public string Text { get { return (string)GetValue(TextProperty); } set { SetValue(TextProperty, value); } }
        /// <summary>
        /// MaxLength, Mask, MaskType and CharacterCasing are stored but never applied to the text
        /// in this stub. DevExpress uses them to limit, mask and case typed input.
        /// </summary>
        public int MaxLength { get { return (int)GetValue(MaxLengthProperty); } set { SetValue(MaxLengthProperty, value); } }
        public TextWrapping TextWrapping { get; set; }
        public TextTrimming TextTrimming { get; set; }
        public bool AcceptsReturn { get; set; }
        public bool AcceptsTab { get; set; }
        public ScrollBarVisibility VerticalScrollBarVisibility { get; set; }
        public ScrollBarVisibility HorizontalScrollBarVisibility { get; set; }
        public int CaretIndex { get; set; }
        public int SelectionStart { get; set; }
        public int SelectionLength { get; set; }
        public string SelectedText { get; set; }
        public string Mask { get; set; }
        public MaskType MaskType { get; set; }
        public bool MaskUseAsDisplayFormat { get; set; }
        public bool ShowNullTextForEmptyValue { get; set; }
        public bool MaskAutoComplete { get; set; }
        public bool MaskIgnoreBlank { get; set; } = true;
        public char MaskPlaceHolder { get; set; } = '_';
        public bool MaskSaveLiteral { get; set; } = true;
        public bool MaskShowPlaceHolders { get; set; } = true;
        public bool SelectAllOnGotFocus { get; set; }
        public bool AllowSpinOnMouseWheel { get; set; } = true;
        public CharacterCasing CharacterCasing { get; set; }

        public event SpinEventHandler Spin;
        /// <summary>Raises Spin; true when a handler took care of it.</summary>
        protected bool RaiseSpin(bool up) { var e = new SpinEventArgs(up); Spin?.Invoke(this, e); return e.Handled; }

        /// <summary>Selects part of the text.</summary>
        public void Select(int start, int length) { SelectionStart = start; SelectionLength = length; }
        public void Clear() { EditValue = null; }

        protected override void OnEditValueChanged(object oldValue, object newValue)
        {
            string text = newValue == null ? null : Convert.ToString(newValue);
            if (Text != text) Text = text;
            base.OnEditValueChanged(oldValue, newValue);
        }
    }

    public class TextEdit : TextEditBase
    {
        public object LineStyle { get; set; }
    }

    public class ButtonInfoBase : FrameworkContentElement
    {
        public bool IsLeft { get; set; }
        public bool IsDefaultButton { get; set; }
        public Visibility Visibility { get; set; }
        public object Content { get; set; }
        public ICommand Command { get; set; }
        public object CommandParameter { get; set; }
    }

    /// <summary>A button of a ButtonEdit; Click runs the handlers and the command.</summary>
    public class ButtonInfo : ButtonInfoBase
    {
        public static readonly DependencyProperty GlyphKindProperty = DependencyProperty.Register("GlyphKind", typeof(GlyphKind), typeof(ButtonInfo), new PropertyMetadata(GlyphKind.None));
        public GlyphKind GlyphKind { get { return (GlyphKind)GetValue(GlyphKindProperty); } set { SetValue(GlyphKindProperty, value); } }
        public ImageSource Glyph { get; set; }
        public bool IsChecked { get; set; }
        public event RoutedEventHandler Click;
        public void RaiseClick()
        {
            Click?.Invoke(this, new RoutedEventArgs());
            if (Command != null && Command.CanExecute(CommandParameter)) Command.Execute(CommandParameter);
        }
    }

    public class ButtonInfoCollection : ObservableCollection<ButtonInfoBase> { }

    public class ButtonEdit : TextEdit
    {
        readonly ButtonInfoCollection buttons = new ButtonInfoCollection();
        public ButtonInfoCollection Buttons { get { return buttons; } }
        public bool AllowDefaultButton { get; set; } = true;
        public bool IsTextEditable { get; set; } = true;
        public event RoutedEventHandler DefaultButtonClick;
        protected void OnDefaultButtonClick() { DefaultButtonClick?.Invoke(this, new RoutedEventArgs()); }
    }

    /// <summary>Editor with a drop-down; IsPopupOpen tells whether it is shown.</summary>
    public class PopupBaseEdit : ButtonEdit
    {
        public ControlTemplate PopupContentTemplate { get; set; }
        public bool IsPopupOpen { get; private set; }
        public double PopupWidth { get; set; }
        public double PopupHeight { get; set; }
        public bool FocusPopupOnOpen { get; set; }
        public event OpenPopupEventHandler PopupOpening;
        public event RoutedEventHandler PopupOpened;
        public event RoutedEventHandler PopupClosed;
        /// <summary>
        /// Nothing is drawn in this stub: only the events are raised and IsPopupOpen is set, while
        /// DevExpress opens a drop-down window.
        /// </summary>
        public void ShowPopup()
        {
            var e = new OpenPopupEventArgs();
            PopupOpening?.Invoke(this, e);
            if (e.Cancel) return;
            IsPopupOpen = true;
            PopupOpened?.Invoke(this, new RoutedEventArgs());
        }
        /// <summary>
        /// This stub treats cancel like close. In DevExpress, CancelPopup discards the changes made
        /// in the drop-down, and ClosePopup keeps them.
        /// </summary>
        public void CancelPopup() { ClosePopup(); }
        public void ClosePopup()
        {
            if (!IsPopupOpen) return;
            IsPopupOpen = false;
            PopupClosed?.Invoke(this, new RoutedEventArgs());
        }
    }

    /// <summary>Combo box: the edit value is the selected item's ValueMember (or the item).</summary>
    public class ComboBoxEdit : PopupBaseEdit
    {
        readonly ObservableCollection<object> items = new ObservableCollection<object>();
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register("ItemsSource", typeof(object), typeof(ComboBoxEdit), new PropertyMetadata(null));
        public object ItemsSource { get { return GetValue(ItemsSourceProperty); } set { SetValue(ItemsSourceProperty, value); } }
        public ObservableCollection<object> Items { get { return items; } }
        public string DisplayMember { get; set; }
        public string ValueMember { get; set; }
        /// <summary>
        /// AutoComplete, ImmediatePopup and IncrementalFiltering are stored but never read in this
        /// stub, so typing neither completes nor filters items as DevExpress does.
        /// </summary>
        public bool AutoComplete { get; set; }
        public bool ImmediatePopup { get; set; }
        public bool IncrementalFiltering { get; set; }
        public object StyleSettings { get; set; }
        public object ItemTemplate { get; set; }
        public event RoutedEventHandler SelectedIndexChanged;
        protected override void OnEditValueChanged(object oldValue, object newValue)
        {
            base.OnEditValueChanged(oldValue, newValue);
            SelectedIndexChanged?.Invoke(this, new RoutedEventArgs());
        }
        IEnumerable Source { get { return ItemsSource as IEnumerable ?? items; } }
        public object SelectedItem
        {
            get { foreach (var i in Source) if (Equals(ValueOf(i), EditValue)) return i; return null; }
            set { EditValue = ValueOf(value); }
        }
        public int SelectedIndex
        {
            get { int n = 0; foreach (var i in Source) { if (Equals(ValueOf(i), EditValue)) return n; n++; } return -1; }
            set { int n = 0; foreach (var i in Source) { if (n++ == value) { EditValue = ValueOf(i); return; } } EditValue = null; }
        }
        object ValueOf(object item)
        {
            if (item == null || string.IsNullOrEmpty(ValueMember)) return item;
            var p = item.GetType().GetProperty(ValueMember);
            return p == null ? item : p.GetValue(item, null);
        }
    }

    public class FontEdit : ComboBoxEdit { }

    /// <summary>An item of a combo box list: what it shows (text or an element) and the value it stands for.</summary>
    public class CustomComboBoxItem
    {
        public object DisplayValue { get; set; }
        public object EditValue { get; set; }
    }

    public enum AutoCompleteType { Default, None, Strong, Optimistic }

    public static class ComboBoxEditItemsExtensions
    {
        /// <summary>Adds the values to a combo box's Items in their order.</summary>
        public static void AddRange(this ObservableCollection<object> items, IEnumerable values)
        {
            foreach (var v in values) items.Add(v);
        }
    }

    public class DateEdit : PopupBaseEdit
    {
        public DateTime DateTime { get { return EditValue is DateTime ? (DateTime)EditValue : DateTime.MinValue; } set { EditValue = value; } }
        public DateTime? MinValue { get; set; }
        public DateTime? MaxValue { get; set; }
        public bool ShowClearButton { get; set; }
    }

    public class TimeEdit : TextEdit
    {
        public DateTime DateTime { get { return EditValue is DateTime ? (DateTime)EditValue : DateTime.MinValue; } set { EditValue = value; } }
    }

    /// <summary>Number editors: the value is the edit value as a decimal.</summary>
    public class PopupCalcEdit : PopupBaseEdit
    {
        public decimal Value { get { return EditValue == null ? 0m : Convert.ToDecimal(EditValue); } set { EditValue = value; } }
        public int Precision { get; set; } = 2;
        public bool IsPopupAutoWidth { get; set; }
    }

    public class SpinEdit : TextEdit
    {
        /// <summary>The edit value as a number, bindable; the two are kept in step.</summary>
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register("Value", typeof(decimal), typeof(SpinEdit),
            new FrameworkPropertyMetadata(0m, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => { var s = (SpinEdit)d; decimal v; if (!ToDecimal(s.EditValue, out v) || v != (decimal)e.NewValue) s.EditValue = e.NewValue; }));
        public decimal Value { get { return (decimal)GetValue(ValueProperty); } set { SetValue(ValueProperty, value); } }
        static bool ToDecimal(object value, out decimal result)
        {
            result = 0m;
            if (value == null) return true;
            try { result = Convert.ToDecimal(value); return true; } catch (FormatException) { return false; } catch (InvalidCastException) { return false; } catch (OverflowException) { return false; }
        }
        protected override void OnEditValueChanged(object oldValue, object newValue)
        {
            decimal v;
            if (ToDecimal(newValue, out v) && Value != v) Value = v;
            base.OnEditValueChanged(oldValue, newValue);
        }
        public decimal? MinValue { get; set; }
        public decimal? MaxValue { get; set; }
        public decimal Increment { get; set; } = 1m;
        public bool IsFloatValue { get; set; } = true;
        public bool AllowRoundOutOfRangeValue { get; set; }
        public void SpinUp() { DoSpin(true); }
        public void SpinDown() { DoSpin(false); }
        void DoSpin(bool up)
        {
            if (RaiseSpin(up)) return;
            decimal v = Value + (up ? Increment : -Increment);
            if (MinValue.HasValue && v < MinValue.Value) v = MinValue.Value;
            if (MaxValue.HasValue && v > MaxValue.Value) v = MaxValue.Value;
            Value = v;
        }
    }

    public class CheckEdit : BaseEdit
    {
        public static readonly DependencyProperty IsThreeStateProperty = DependencyProperty.Register("IsThreeState", typeof(bool), typeof(CheckEdit), new PropertyMetadata(false));
        public bool IsThreeState { get { return (bool)GetValue(IsThreeStateProperty); } set { SetValue(IsThreeStateProperty, value); } }
        public bool? IsChecked { get { return EditValue as bool?; } set { EditValue = value; } }
        public object Content { get; set; }
        public event RoutedEventHandler Checked;
        public event RoutedEventHandler Unchecked;
        public event RoutedEventHandler Indeterminate;
        protected override void OnEditValueChanged(object oldValue, object newValue)
        {
            base.OnEditValueChanged(oldValue, newValue);
            if (newValue is bool && (bool)newValue) Checked?.Invoke(this, new RoutedEventArgs());
            else if (newValue == null && IsThreeState) Indeterminate?.Invoke(this, new RoutedEventArgs());
            else Unchecked?.Invoke(this, new RoutedEventArgs());
        }
    }

    public class PasswordBoxEdit : TextEditBase
    {
        public string Password { get { return Text; } set { EditValue = value; } }
        public char PasswordChar { get; set; } = '*';
        public event RoutedEventHandler PasswordChanged;
        protected override void OnEditValueChanged(object oldValue, object newValue)
        {
            base.OnEditValueChanged(oldValue, newValue);
            PasswordChanged?.Invoke(this, new RoutedEventArgs());
        }
    }

    public class ProgressBarStyleSettings { }
    public class ProgressBarMarqueeStyleSettings : ProgressBarStyleSettings { }

    /// <summary>Progress bar: the value between Minimum and Maximum is the edit value.</summary>
    public class ProgressBarEdit : BaseEdit
    {
        public double Minimum { get; set; }
        public double Maximum { get; set; } = 100;
        public double Value { get { return EditValue == null ? 0 : Convert.ToDouble(EditValue); } set { EditValue = value; } }
        public object StyleSettings { get; set; }
        public ContentDisplayMode ContentDisplayMode { get; set; }
        public bool IsPercent { get; set; }
        public bool IsIndeterminate { get; set; }
        public object Text { get; set; }
        public object Position { get; set; }
        public double SmallStep { get; set; } = 1;
        public double LargeStep { get; set; } = 10;
        public object Content { get; set; }
        public object StepProgress { get; set; }
        public object TrackerPosition { get; set; }
    }

    public class ColorEdit : BaseEdit
    {
        public Color Color { get { return EditValue is Color ? (Color)EditValue : Colors.Transparent; } set { EditValue = value; } }
        public bool ShowMoreColorsButton { get; set; }
        public Color DefaultColor { get; set; }
        public event RoutedEventHandler ColorChanged;
        protected override void OnEditValueChanged(object oldValue, object newValue)
        {
            base.OnEditValueChanged(oldValue, newValue);
            ColorChanged?.Invoke(this, new RoutedEventArgs());
        }
    }

    public class PopupColorEdit : PopupBaseEdit
    {
        public Color Color { get { return EditValue is Color ? (Color)EditValue : Colors.Transparent; } set { EditValue = value; } }
    }

    public class ImageEdit : BaseEdit
    {
        public ImageSource Source { get { return EditValue as ImageSource; } set { EditValue = value; } }
        public Stretch Stretch { get; set; }
        public bool ShowMenu { get; set; } = true;
        public ShowLoadDialogOnClickMode ShowLoadDialogOnClickMode { get; set; }
        public ShowMenuMode ShowMenuMode { get; set; }
        public EditMode EditMode { get; set; }
        public void Copy() { var s = Source as System.Windows.Media.Imaging.BitmapSource; if (s != null) Clipboard.SetImage(s); }
        public void Paste() { if (Clipboard.ContainsImage()) Source = Clipboard.GetImage(); }
    }

    public class CheckedListBoxEditStyleSettings
    {
        public void ApplyToEdit(ListBoxEdit editor) { editor.StyleSettings = this; editor.SelectionMode = SelectionMode.Multiple; }
    }
    public class RadioListBoxEditStyleSettings { }

    /// <summary>List box editor: the selected items of ItemsSource.</summary>
    public class ListBoxEdit : BaseEdit
    {
        readonly ObservableCollection<object> selected = new ObservableCollection<object>();
        readonly ObservableCollection<object> items = new ObservableCollection<object>();
        public object ItemsSource { get; set; }
        public ObservableCollection<object> Items { get { return items; } }
        public ObservableCollection<object> SelectedItems { get { return selected; } }
        public object SelectedItem { get { return selected.Count > 0 ? selected[0] : null; } set { selected.Clear(); if (value != null) selected.Add(value); } }
        /// <summary>
        /// In this stub SelectedIndex is a plain value tied neither to SelectedItem nor to
        /// SelectedItems, and selecting items does not change EditValue, unlike DevExpress, where
        /// these stay in step.
        /// </summary>
        public int SelectedIndex { get; set; } = -1;
        public string DisplayMember { get; set; }
        public string ValueMember { get; set; }
        public object StyleSettings { get; set; }
        public SelectionMode SelectionMode { get; set; }
        public object ItemTemplate { get; set; }
        public bool ShowCustomItems { get; set; }
    }

    public enum EditorStringId
    {
        Apply, BlankFilterBarIsBlankCriteriaName, BlankFilterBarIsntBlankCriteriaName, CalcButtonAdd, CalcButtonBack, CalcButtonClearAll, CalcButtonClearEntry, CalcButtonDivide,
        CalcButtonEight, CalcButtonEvaluate, CalcButtonFive, CalcButtonFour, CalcButtonInvert, CalcButtonMemoryAccumulateMinus, CalcButtonMemoryAccumulatePlus, CalcButtonMemoryClear,
        CalcButtonMemoryRecall, CalcButtonMemorySave, CalcButtonMultiply, CalcButtonNine, CalcButtonOne, CalcButtonPercent, CalcButtonSeven, CalcButtonSign,
        CalcButtonSix, CalcButtonSqrt, CalcButtonSubtract, CalcButtonThree, CalcButtonTwo, CalcButtonZero, CalcError, CalcErrorDivideByZero,
        CalcErrorNegativeNumber, Cancel, CapsLockCurrentlyOn, CapsLockTooltip, CloseButton, ColorEditAutomatic, ColorEditColors, ColorEditOtherColors,
        ColorEditRecentColors, ColorEditStandardColors, ColorEditThemeColors, ColorEditTransparentColor, DataIsNotValidForMask, DateEditMultiSelect, EditCommandCopy, EditCommandCut,
        EditCommandPaste, ErrorWindowTitle, ExpressionIsNotValid, ExpressionParseError, FilterControlInOperator, FilterControlNotInOperator, FilterEditorActions, FilterEditorActivate,
        FilterEditorAddConditionTooltip, FilterEditorAddConditionTooltipHint, FilterEditorAddValueTooltip, FilterEditorAddValueTooltipHint, FilterEditorClearAll, FilterEditorDeactivate, FilterEditorEdit, FilterEditorRemoveConditionTooltip,
        FilterEditorRemoveConditionTooltipHint, FilterEditorSortAToZ, FilterEditorSortByColor, FilterEditorSortZToA, FilteringUIAddConditionMenu, FilteringUIAddGroupMenu, FilteringUIAddTemplateHintMenu, FilteringUIAddTemplateMenu,
        FilteringUIAnd, FilteringUIAndMenu, FilteringUIBetween, FilteringUIBetweenAnd, FilteringUIBetweenAndFormat, FilteringUIBetweenDates, FilteringUIBitwiseXOr, FilteringUIClearAllMenu,
        FilteringUIContains, FilteringUIContainsFormat, FilteringUIDateBetween, FilteringUIDateOperators, FilteringUIDivide, FilteringUIDoesNotEqualFormat, FilteringUIDoesNotHaveValue, FilteringUIEndsWith,
        FilteringUIEndsWithFormat, FilteringUIEnterValue, FilteringUIEquals, FilteringUIEqualsFormat, FilteringUIGreater, FilteringUIGreaterOrEqual, FilteringUIGreaterThanFormat, FilteringUIGreaterThanOrEqualFormat,
        FilteringUIGroupNotAndMenu, FilteringUIGroupNotOrMenu, FilteringUIHasValue, FilteringUIIsNotNull, FilteringUIIsNull, FilteringUIIsNullOrEmpty, FilteringUILastWeek, FilteringUILess,
        FilteringUILessOrEqual, FilteringUILessThanFormat, FilteringUILessThanOrEqualFormat, FilteringUILike, FilteringUILikeFormat, FilteringUIMinus, FilteringUIModulo, FilteringUIMultiply,
        FilteringUINextWeek, FilteringUINotANDMenu, FilteringUINotAnyOf, FilteringUINotBetweenFormat, FilteringUINotContainsFormat, FilteringUINotEquals, FilteringUINotLikeFormat, FilteringUINotNullOrEmpty,
        FilteringUINotORMenu, FilteringUINullOrEmpty, FilteringUIOr, FilteringUIOrFormat, FilteringUIOrMenu, FilteringUIPlus, FilteringUIRemoveGroupMenu, FilteringUIStartsWith,
        FilteringUIStartsWithFormat, FilteringUITextAnd, FilteringUITextBetween, FilteringUITextIn, FilteringUITextIsNotNull, FilteringUITextIsNull, FilteringUITextNeg, FilteringUITextNot,
        FilteringUITextNotLike, FilteringUITextOr, FilteringUITextPlus, FilteringUIThisMonthAfter, FilteringUIThisMonthBefore, FilteringUIThisWeekAfter, FilteringUIThisWeekBefore, FilteringUIThisYearAfter,
        FilteringUIThisYearBefore, FilteringUIThisYearOnly, FilteringUIThisYearsOutsideRange, FilteringUITildeSign, FilteringUIToday, FilteringUITomorrow, FilteringUIYesterday, FindButtonContent,
        FunctionAbs, FunctionAcos, FunctionAddDays, FunctionAddHours, FunctionAddMilliSeconds, FunctionAddMinutes, FunctionAddMonths, FunctionAddSeconds,
        FunctionAddTicks, FunctionAddTimeSpan, FunctionAddYears, FunctionAnd, FunctionAscii, FunctionAsin, FunctionAtn, FunctionAtn2,
        FunctionBetween, FunctionBigMul, FunctionBitwiseAnd, FunctionBitwiseOr, FunctionBitwiseXOr, FunctionCeiling, FunctionChar, FunctionCharIndex,
        FunctionCharIndex2, FunctionConcat, FunctionConstants, FunctionContains, FunctionCos, FunctionCosh, FunctionDateDiffDay, FunctionDateDiffHour,
        FunctionDateDiffMilliSecond, FunctionDateDiffMinute, FunctionDateDiffMonth, FunctionDateDiffSecond, FunctionDateDiffTick, FunctionDateDiffYear, FunctionDiv, FunctionEndsWith,
        FunctionEqual, FunctionExp, FunctionFalse, FunctionFields, FunctionFloor, FunctionFunctions, FunctionGetDate, FunctionGetDay,
        FunctionGetDayOfWeek, FunctionGetDayOfYear, FunctionGetHour, FunctionGetMilliSecond, FunctionGetMinute, FunctionGetMonth, FunctionGetSecond, FunctionGetTimeOfDay,
        FunctionGetYear, FunctionGreater, FunctionGreaterEqual, FunctionGroupAll, FunctionGroupDateTime, FunctionGroupLogical, FunctionGroupMath, FunctionGroupString,
        FunctionIdentifier, FunctionIif, FunctionIn, FunctionInsert, FunctionIsNull, FunctionIsNullOrEmpty, FunctionLen, FunctionLess,
        FunctionLessEqual, FunctionLike, FunctionLog, FunctionLog10, FunctionLog2, FunctionLower, FunctionMax, FunctionMin,
        FunctionMinus, FunctionMod, FunctionMultiply, FunctionNotEqual, FunctionNow, FunctionNullReference, FunctionOperators, FunctionOr,
        FunctionPadLeft, FunctionPadLeft2, FunctionPadRight, FunctionPadRight2, FunctionPlus, FunctionPower, FunctionReplace, FunctionReverse,
        FunctionRnd, FunctionRound, FunctionRound2, FunctionSign, FunctionSin, FunctionSinh, FunctionSqr, FunctionStartsWith,
        FunctionSubStr2, FunctionSubStr3, FunctionTan, FunctionTanh, FunctionTemplate, FunctionToStr, FunctionToday, FunctionTrim,
        FunctionTrue, FunctionUpper, FunctionUtcNow, Functionnot, No, NumericFilterBarBetweenCriteriaName, NumericFilterBarNotBetweenCriteriaName, OK,
        Open, OpenDialogAllSupportedGraphicFilter, OpenDialogGraphicFilter, PopupEditRemember, RangeControlValueIsOutOfRange, Reset, SelectAll, SelectedItems,
        TextFilterBarEndsWithCriteriaName, TextFilterBarStartsWithCriteriaName, TextFilterLikeMaskCriteriaName, TextFilterNotLikeMaskCriteriaName, Today, TokenEditNoInitialDataMessage, UnselectedItems, Yes
    }

    public class EditorLocalizer : DevExpress.Utils.Localization.XtraLocalizer<EditorStringId> { }
}
