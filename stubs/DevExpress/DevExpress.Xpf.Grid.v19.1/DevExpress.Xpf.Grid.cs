// Stand-in for the DevExpress.Xpf.Grid namespace (DevExpress.Xpf.Grid.v19.1): the grid and tree list controls,
// their table/tree views, columns, summaries, format conditions, event arguments and localizer.
// The controls keep their rows in ItemsSource order: a row handle is the row's index among the rows that meet
// the filter; selection, focus, cell values and summaries are worked out from those rows. Nothing is drawn.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using DevExpress.Data;
using DevExpress.Data.Filtering;
using DevExpress.Data.Filtering.Helpers;
using DevExpress.Xpf.Core.ConditionalFormatting;
using DevExpress.Xpf.Editors.Settings;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/grid", "DevExpress.Xpf.Grid")]
[assembly: XmlnsPrefix("http://schemas.devexpress.com/winfx/2008/xaml/grid", "dxg")]

namespace DevExpress.Xpf.Grid
{
    public enum MultiSelectMode { None, Row, MultipleRow, Cell }
    public enum GridViewNavigationStyle { Row, Cell, None }
    public enum FilterPopupMode { Default, List, CheckedList, Custom, Date, DateSmart, DateAlt, Excel }
    public enum SearchPanelPosition { Top, OverGroupPanel, Bottom }
    public enum ScrollingMode { Smart, Normal, Standard }
    public enum GridMenuType { Column, RowCell, TotalSummary, GroupPanel, FixedTotalSummary, GroupSummary, Band }
    public enum FixedStyle { None, Left, Right }
    public enum EditorShowMode { Default, MouseDown, MouseDownFocused, MouseUp, MouseUpFocused }
    public enum AutoGenerateColumnsMode { None, AddNew, KeepOld, RemoveOld }
    public enum TreeDerivationMode { Selfreference, HierarchicalDataTemplate, ChildNodesSelector }
    public enum ClipboardCopyMode { Default, None, ExcludeHeader, IncludeHeader }
    public enum GroupSummaryDisplayMode { Default, AlignByColumns }
    public enum UseLightweightTemplates { None, Row, GroupRow, All }
    public enum ShowFilterPanelMode { Default, ShowAlways, Never }
    public enum NewItemRowPosition { None, Top, Bottom }
    public enum GroupItemDisplayMode { Default, TemplateWithSummary }
    public enum AutoFilterCondition { Default, Like, Equals, Contains }
    public enum CardLayout { Rows, Columns }
    public enum ColumnGroupInterval { Default, Value, Date, DateMonth, DateYear, DateRange, Alphabetical, DisplayText }
    public enum EditorButtonShowMode { ShowOnlyInEditor, ShowForFocusedCell, ShowForFocusedRow, ShowAlways }
    public enum TableViewHitTest { None, Row, RowCell, RowIndicator, ColumnHeader, GroupRow, FilterPanel, TotalSummary }

    /// <summary>Column width in pixels or as a share of the star width.</summary>
    [TypeConverter(typeof(GridColumnWidthConverter))]
    public struct GridColumnWidth
    {
        public GridColumnWidth(double value) : this(value, false) { }
        public GridColumnWidth(double value, bool isStar) { Value = value; IsStar = isStar; }
        public double Value { get; private set; }
        public bool IsStar { get; private set; }
        public static implicit operator GridColumnWidth(double value) { return new GridColumnWidth(value); }
        public static implicit operator double(GridColumnWidth w) { return w.Value; }
        public override string ToString() { return IsStar ? Value.ToString(CultureInfo.InvariantCulture) + "*" : Value.ToString(CultureInfo.InvariantCulture); }
    }

    public class GridColumnWidthConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) { return sourceType == typeof(string) || sourceType == typeof(double); }
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            if (value is double) return new GridColumnWidth((double)value);
            var s = ((string)value).Trim();
            if (s.EndsWith("*")) return new GridColumnWidth(s.Length == 1 ? 1 : double.Parse(s.TrimEnd('*'), CultureInfo.InvariantCulture), true);
            return new GridColumnWidth(double.Parse(s, CultureInfo.InvariantCulture));
        }
    }

    /// <summary>Where a column is fixed; Fixed is a dependency property so that its metadata can be overridden.</summary>
    public class BaseColumn : FrameworkContentElement
    {
        public static readonly DependencyProperty FixedProperty = DependencyProperty.Register("Fixed", typeof(FixedStyle), typeof(BaseColumn), new FrameworkPropertyMetadata(FixedStyle.None));
        public FixedStyle Fixed { get { return (FixedStyle)GetValue(FixedProperty); } set { SetValue(FixedProperty, value); } }
    }

    /// <summary>A column: which field of the row it shows, its header, place, sort and group order.</summary>
    public class ColumnBase : BaseColumn
    {
        public static readonly DependencyProperty VisibleProperty = DependencyProperty.Register("Visible", typeof(bool), typeof(ColumnBase), new PropertyMetadata(true));
        public static readonly DependencyProperty HeaderProperty = DependencyProperty.Register("Header", typeof(object), typeof(ColumnBase), new PropertyMetadata(null));
        public static readonly DependencyProperty WidthProperty = DependencyProperty.Register("Width", typeof(GridColumnWidth), typeof(ColumnBase), new PropertyMetadata(new GridColumnWidth(double.NaN)));
        public static readonly DependencyProperty SortIndexProperty = DependencyProperty.Register("SortIndex", typeof(int), typeof(ColumnBase), new PropertyMetadata(-1));

        public string FieldName { get; set; }
        public object Header { get { return GetValue(HeaderProperty); } set { SetValue(HeaderProperty, value); } }
        public bool Visible { get { return (bool)GetValue(VisibleProperty); } set { SetValue(VisibleProperty, value); } }
        public GridColumnWidth Width { get { return (GridColumnWidth)GetValue(WidthProperty); } set { SetValue(WidthProperty, value); } }
        public double MinWidth { get; set; }
        /// <summary>
        /// A width left at NaN gives 0 here, because the stub does no layout, while DevExpress
        /// returns the width the column actually takes on screen.
        /// </summary>
        public double ActualWidth { get { return double.IsNaN(Width.Value) ? 0 : Width.Value; } }
        public int VisibleIndex { get; set; } = -1;
        public BindingBase Binding { get; set; }
        public BaseEditSettings EditSettings { get; set; }
        public DataTemplate CellTemplate { get; set; }
        public DataTemplate HeaderTemplate { get; set; }
        public DataTemplate CellDisplayTemplate { get; set; }
        public DataTemplate CellEditTemplate { get; set; }
        public ControlTemplate DisplayTemplate { get; set; }
        public ControlTemplate EditTemplate { get; set; }
        public object HeaderToolTip { get; set; }
        public object HeaderCustomizationCaption { get; set; }
        public bool ReadOnly { get; set; }
        public bool? AllowEditing { get; set; }
        public bool AllowMoving { get; set; } = true;
        public bool AllowResizing { get; set; } = true;
        public bool AllowSorting { get; set; } = true;
        public bool AllowColumnFiltering { get; set; } = true;
        public bool AllowFocus { get; set; } = true;
        public bool TabStop { get; set; } = true;
        public bool AllowBestFit { get; set; } = true;
        public bool ShowInColumnChooser { get; set; } = true;
        public bool AllowSearchPanel { get; set; } = true;
        public bool IsSmart { get; set; }
        public UnboundColumnType UnboundType { get; set; }
        public string UnboundExpression { get; set; }
        public ColumnSortOrder SortOrder { get; set; }
        public int SortIndex { get { return (int)GetValue(SortIndexProperty); } set { SetValue(SortIndexProperty, value); } }
        public int GroupIndex { get; set; } = -1;
        public bool IsGrouped { get { return GroupIndex >= 0; } }
        public int GroupLevel { get { return GroupIndex; } }
        public bool IsSorted { get { return SortOrder != ColumnSortOrder.None; } }
        public FilterPopupMode FilterPopupMode { get; set; }
        public AutoFilterCondition AutoFilterCondition { get; set; }
        public object AutoFilterValue { get; set; }
        public HorizontalAlignment HorizontalHeaderContentAlignment { get; set; }
        public bool FixedWidth { get; set; }
        public object ActualEditSettings { get { return EditSettings; } }
        public object CellStyle { get; set; }
        public string Caption { get { return Convert.ToString(Header); } }
        /// <summary>The header, or the field name when there is none.</summary>
        public object HeaderCaption { get { return Header ?? FieldName; } }
        public object ColumnChooserHeaderCaption { get; set; }
        public double ActualDataWidth { get { return ActualWidth; } }
        public DevExpress.Utils.DefaultBoolean AllowGrouping { get; set; } = DevExpress.Utils.DefaultBoolean.Default;
        public DevExpress.Utils.DefaultBoolean AllowAutoFilter { get; set; } = DevExpress.Utils.DefaultBoolean.Default;
        public bool AllowPrinting { get; set; } = true;
        public ColumnGroupInterval GroupInterval { get; set; }
        public DataTemplate HeaderCustomizationAreaTemplate { get; set; }
        public Style TotalSummaryContentStyle { get; set; }
        public bool IsFiltered { get { return View != null && View.DataControl != null && View.DataControl.FilterString.Contains("[" + FieldName + "]"); } }
        /// <summary>The type of the column's values: the row property's type, or the unbound type.</summary>
        public Type FieldType
        {
            get
            {
                switch (UnboundType)
                {
                    case UnboundColumnType.Integer: return typeof(int);
                    case UnboundColumnType.Decimal: return typeof(decimal);
                    case UnboundColumnType.DateTime: return typeof(DateTime);
                    case UnboundColumnType.String: return typeof(string);
                    case UnboundColumnType.Boolean: return typeof(bool);
                    case UnboundColumnType.Object: return typeof(object);
                }
                var row = View == null || View.DataControl == null ? null : View.DataControl.ListItems.Cast<object>().FirstOrDefault();
                var pd = row == null ? null : TypeDescriptor.GetProperties(row)[FieldName];
                return pd == null ? typeof(object) : pd.PropertyType;
            }
        }
        /// <summary>The total summaries shown under this column, with their values.</summary>
        public IList<GridTotalSummaryData> TotalSummaries
        {
            get
            {
                var dc = View == null ? null : View.DataControl;
                if (dc == null) return new List<GridTotalSummaryData>();
                return dc.TotalSummaryCore.Where(s => s.Visible && (s.ShowInColumn ?? s.FieldName) == FieldName).Select(s => new GridTotalSummaryData(s, dc.GetTotalSummaryValue(s), this)).ToList();
            }
        }
        public bool HasTotalSummaries { get { return TotalSummaries.Count > 0; } }
        internal DataControlBase Owner { get; set; }
        public DataViewBase View { get { return Owner == null ? null : Owner.View; } }
        public int ActualVisibleIndex { get { return VisibleIndex; } }
    }

    public class GridColumn : ColumnBase
    {
        public object TotalSummaryText { get; set; }
        public bool ShowGroupedColumn { get; set; }
    }

    public class TreeListColumn : ColumnBase { }

    /// <summary>A band: a header over a group of columns; GridRow places a column on one of the band's rows.</summary>
    public abstract class BandBase : DependencyObject
    {
        public static readonly DependencyProperty GridRowProperty = DependencyProperty.RegisterAttached("GridRow", typeof(int), typeof(BandBase), new PropertyMetadata(0));
        public static int GetGridRow(DependencyObject d) { return (int)d.GetValue(GridRowProperty); }
        public static void SetGridRow(DependencyObject d, int value) { d.SetValue(GridRowProperty, value); }
        public string Name { get; set; }
        public object Header { get; set; }
        public bool Visible { get; set; } = true;
    }

    public class GridControlBand : BandBase
    {
        public GridColumnCollection Columns { get; } = new GridColumnCollection();
    }

    public class GridColumnCollection : ObservableCollection<GridColumn>
    {
        /// <summary>
        /// BeginUpdate and EndUpdate do nothing in this stub, so every change raises
        /// CollectionChanged at once, while DevExpress holds back column updates until EndUpdate.
        /// </summary>
        public void BeginUpdate() { }
        public void EndUpdate() { }
        public GridColumn this[string fieldName] { get { return this.FirstOrDefault(c => c.FieldName == fieldName || c.Name == fieldName); } }
    }

    public class TreeListColumnCollection : ObservableCollection<TreeListColumn>
    {
        /// <summary>
        /// As with the grid's columns, these do nothing here and changes are not deferred.
        /// </summary>
        public void BeginUpdate() { }
        public void EndUpdate() { }
        public TreeListColumn this[string fieldName] { get { return this.FirstOrDefault(c => c.FieldName == fieldName || c.Name == fieldName); } }
    }

    /// <summary>A summary: the kind, the field it sums and where it is shown.</summary>
    public class SummaryItemBase : FrameworkContentElement
    {
        public static readonly DependencyProperty VisibleProperty = DependencyProperty.Register("Visible", typeof(bool), typeof(SummaryItemBase), new PropertyMetadata(true));
        public bool Visible { get { return (bool)GetValue(VisibleProperty); } set { SetValue(VisibleProperty, value); } }
        public string FieldName { get; set; }
        public SummaryItemType SummaryType { get; set; }
        public string DisplayFormat { get; set; }
        public string ShowInColumn { get; set; }
        public object ShowInGroupColumnFooter { get; set; }
        public object Alignment { get; set; }
    }

    public class GridSummaryItem : SummaryItemBase { }
    public class TreeListSummaryItem : SummaryItemBase { }
    public class GridSummaryItemCollection : ObservableCollection<GridSummaryItem> { }
    public class TreeListSummaryItemCollection : ObservableCollection<TreeListSummaryItem> { }

    /// <summary>The value a total summary worked out, with its item and column.</summary>
    public class GridTotalSummaryData
    {
        public GridTotalSummaryData(SummaryItemBase item, object value, ColumnBase column) { Item = item; Value = value; Column = column; }
        public SummaryItemBase Item { get; private set; }
        public object Value { get; private set; }
        public ColumnBase Column { get; private set; }
    }

    [ContentProperty("DataControl")]
    public class DataControlDetailDescriptor : FrameworkContentElement
    {
        public DataControlBase DataControl { get; set; }
        public bool ShowExpander { get; set; }
        public BindingBase ItemsSourceBinding { get; set; }
    }

    public class FormatConditionBase : FrameworkContentElement
    {
        public bool Fixed { get; set; }
        public string SelectiveExpression { get; set; }
        public string FieldName { get; set; }
        public string Expression { get; set; }
        public string PredefinedFormatName { get; set; }
        public bool ApplyToRow { get; set; }
    }

    public class FormatCondition : FormatConditionBase
    {
        public object Value1 { get; set; }
        public object Value2 { get; set; }
        public ConditionRule ValueRule { get; set; }
        public Format Format { get; set; }
    }

    public enum ConditionRule { None, Equal, NotEqual, Between, NotBetween, Less, Greater, GreaterOrEqual, LessOrEqual, Expression }
    public enum TopBottomRule { TopItems, BottomItems, TopPercent, BottomPercent, AboveAverage, BelowAverage }
    public enum UniqueDuplicateRule { Unique, Duplicate }

    public class TopBottomRuleFormatCondition : FormatConditionBase
    {
        public TopBottomRule Rule { get; set; }
        public double Threshold { get; set; }
        public Format Format { get; set; }
    }

    public class UniqueDuplicateRuleFormatCondition : FormatConditionBase
    {
        public UniqueDuplicateRule Rule { get; set; }
        public Format Format { get; set; }
    }

    public class IconSetFormat : FrameworkContentElement { }
    public class DataBarFormat : FrameworkContentElement { }

    public class IconSetFormatCondition : FormatConditionBase
    {
        public IconSetFormat Format { get; set; }
    }

    public class DataBarFormatCondition : FormatConditionBase
    {
        public DataBarFormat Format { get; set; }
        public object MinValue { get; set; }
        public object MaxValue { get; set; }
    }

    public class FormatConditionCollection : ObservableCollection<FormatConditionBase> { }

    /// <summary>Row data bound to the templates of one row.</summary>
    public class RowData
    {
        public object Row { get; set; }
        public int RowHandle { get; set; }
    }

    public class TreeListRowData : RowData
    {
        public TreeListNode Node { get; set; }
    }

    public class RowControl : Control { }
    public class GroupRowControl : Control { }
    public class LightweightCellEditor : Control { }
    public class GridColumnHeader : Control { }

    public class InverseBooleanConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) { return value is bool ? !(bool)value : value; }
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) { return value is bool ? !(bool)value : value; }
    }


    public delegate void CellValueChangedEventHandler(object sender, CellValueChangedEventArgs e);
    public delegate void FocusedRowHandleChangedEventHandler(object sender, FocusedRowHandleChangedEventArgs e);
    public delegate void GridColumnDataEventHandler(object sender, GridColumnDataEventArgs e);
    public delegate void ShowingEditorEventHandler(object sender, ShowingEditorEventArgs e);
    public delegate void RowDoubleClickEventHandler(object sender, RowDoubleClickEventArgs e);
    public delegate void GridSelectionChangedEventHandler(object sender, GridSelectionChangedEventArgs e);
    public delegate void GridMenuEventHandler(object sender, GridMenuEventArgs e);
    public delegate void FilterPopupEventHandler(object sender, FilterPopupEventArgs e);
    public delegate void RowEventHandler(object sender, RowEventArgs e);
    public delegate void RowAllowEventHandler(object sender, RowAllowEventArgs e);
    public delegate void TreeListUnboundColumnDataEventHandler(object sender, TreeListUnboundColumnDataEventArgs e);
    public delegate void TreeListCustomSummaryEventHandler(object sender, TreeListCustomSummaryEventArgs e);
    public delegate void ColumnHeaderClickEventHandler(object sender, ColumnHeaderClickEventArgs e);

    public class RowEventArgs : RoutedEventArgs
    {
        public RowEventArgs(int rowHandle, object row) { RowHandle = rowHandle; Row = row; }
        public int RowHandle { get; private set; }
        public object Row { get; private set; }
    }

    public class RowAllowEventArgs : RowEventArgs
    {
        public RowAllowEventArgs(int rowHandle, object row) : base(rowHandle, row) { Allow = true; }
        public bool Allow { get; set; }
    }

    public class CellValueChangedEventArgs : RowEventArgs
    {
        public CellValueChangedEventArgs(int rowHandle, object row, ColumnBase column, object value, object oldValue) : base(rowHandle, row)
        { Column = column; Value = value; OldValue = oldValue; }
        public ColumnBase Column { get; private set; }
        public object Value { get; private set; }
        public object OldValue { get; private set; }
        public GridCellData Cell { get { return new GridCellData(Row, Column, Value); } }
    }

    public class GridCellData
    {
        public GridCellData(object row, ColumnBase column, object value) { Row = row; Column = column; Value = value; }
        public object Row { get; private set; }
        public ColumnBase Column { get; private set; }
        public object Value { get; set; }
    }

    public class FocusedRowHandleChangedEventArgs : RoutedEventArgs
    {
        public FocusedRowHandleChangedEventArgs(RowData rowData) { RowData = rowData; }
        public RowData RowData { get; private set; }
    }

    /// <summary>Asks for (IsGetData) or hands back (IsSetData) the value of an unbound column: what the grid's and the tree's events share.</summary>
    public abstract class ColumnDataEventArgsBase : EventArgs
    {
        protected ColumnDataEventArgsBase(ColumnBase column, bool isGetData, object value) { Column = column; IsGetData = isGetData; Value = value; }
        public ColumnBase Column { get; private set; }
        public bool IsGetData { get; private set; }
        public bool IsSetData { get { return !IsGetData; } }
        public object Value { get; set; }
    }

    /// <summary>The unbound value of one row of the grid's list source.</summary>
    public class GridColumnDataEventArgs : ColumnDataEventArgsBase
    {
        public GridColumnDataEventArgs(ColumnBase column, int listSourceRowIndex, bool isGetData, object value) : base(column, isGetData, value)
        { ListSourceRowIndex = listSourceRowIndex; }
        public int ListSourceRowIndex { get; private set; }
        public object Source { get; internal set; }
        public object GetListSourceFieldValue(string fieldName) { return ((DataControlBase)Source).GetListSourceFieldValue(ListSourceRowIndex, fieldName); }
    }

    /// <summary>The unbound value of one node of the tree.</summary>
    public class TreeListUnboundColumnDataEventArgs : ColumnDataEventArgsBase
    {
        public TreeListUnboundColumnDataEventArgs(ColumnBase column, TreeListNode node, bool isGetData, object value) : base(column, isGetData, value) { Node = node; }
        public TreeListNode Node { get; private set; }
    }

    public class TreeListCustomSummaryEventArgs : CustomSummaryEventArgs
    {
        public TreeListNode Node { get; set; }
    }

    public class ShowingEditorEventArgs : RowEventArgs
    {
        public ShowingEditorEventArgs(int rowHandle, object row, ColumnBase column) : base(rowHandle, row) { Column = column; }
        public ColumnBase Column { get; private set; }
        public bool Cancel { get; set; }
    }

    public class RowDoubleClickEventArgs : RoutedEventArgs
    {
        public RowDoubleClickEventArgs(GridViewHitInfoBase hitInfo, MouseButton button) { HitInfo = hitInfo; ChangedButton = button; }
        public GridViewHitInfoBase HitInfo { get; private set; }
        public MouseButton ChangedButton { get; private set; }
    }

    public class GridSelectionChangedEventArgs : RoutedEventArgs
    {
        public GridSelectionChangedEventArgs(CollectionChangeAction action, int controllerRow) { Action = action; ControllerRow = controllerRow; }
        public CollectionChangeAction Action { get; private set; }
        public int ControllerRow { get; private set; }
    }

    public class GridCellMenuInfo
    {
        public GridCellMenuInfo(DataViewBase view, GridMenuType menuType, ColumnBase column, int rowHandle) { View = view; MenuType = menuType; Column = column; RowHandle = rowHandle; }
        public DataViewBase View { get; private set; }
        public GridMenuType MenuType { get; private set; }
        public ColumnBase Column { get; private set; }
        public int RowHandle { get; private set; }
        public object Row { get { return View.DataControl == null ? null : View.DataControl.GetRow(RowHandle); } }
    }

    /// <summary>A grid menu about to open: its kind and the bar items changes, which handlers may add to.</summary>
    public class GridMenuEventArgs : RoutedEventArgs
    {
        readonly ObservableCollection<object> customizations = new ObservableCollection<object>();
        readonly ObservableCollection<DevExpress.Xpf.Bars.IBarItem> items = new ObservableCollection<DevExpress.Xpf.Bars.IBarItem>();
        /// <summary>The bar items of the menu.</summary>
        public ObservableCollection<DevExpress.Xpf.Bars.IBarItem> Items { get { return items; } }
        public GridMenuEventArgs(GridCellMenuInfo menuInfo) { MenuInfo = menuInfo; }
        public GridCellMenuInfo MenuInfo { get; private set; }
        public GridMenuType MenuType { get { return MenuInfo.MenuType; } }
        public ObservableCollection<object> Customizations { get { return customizations; } }
        public DataViewBase TargetElement { get { return MenuInfo.View; } }
        public object Menu { get; set; }
    }

    public class FilterPopupEventArgs : RoutedEventArgs
    {
        public FilterPopupEventArgs(ColumnBase column) { Column = column; }
        public ColumnBase Column { get; private set; }
        public object ComboBoxEdit { get; set; }
        public object ExcelColumnFilterSettings { get; set; }
    }

    public class ColumnHeaderClickEventArgs : RoutedEventArgs
    {
        public ColumnHeaderClickEventArgs(ColumnBase column) { Column = column; }
        public ColumnBase Column { get; private set; }
        public bool AllowSorting { get; set; } = true;
    }

    /// <summary>Where a point of a view falls: row and column.</summary>
    public class GridViewHitInfoBase
    {
        public GridViewHitInfoBase(int rowHandle, ColumnBase column) { RowHandle = rowHandle; Column = column; }
        public int RowHandle { get; private set; }
        public ColumnBase Column { get; private set; }
        public bool InRow { get { return RowHandle != DataControlBase.InvalidRowHandle; } }
        public bool InColumnHeader { get; set; }
        public bool InFilterPanel { get; set; }
        public bool InCardRow { get { return InRow; } }
        public TableViewHitTest HitTest { get { return InColumnHeader ? TableViewHitTest.ColumnHeader : InFilterPanel ? TableViewHitTest.FilterPanel : InRowCell ? TableViewHitTest.RowCell : InRow ? TableViewHitTest.Row : TableViewHitTest.None; } }
        public bool InRowCell { get { return InRow && Column != null; } }
        public bool IsRowCell { get { return InRowCell; } }
    }

    public class TableViewHitInfo : GridViewHitInfoBase { public TableViewHitInfo(int rowHandle, ColumnBase column) : base(rowHandle, column) { } }
    public class CardViewHitInfo : GridViewHitInfoBase { public CardViewHitInfo(int rowHandle, ColumnBase column) : base(rowHandle, column) { } }

    /// <summary>Sort of one field.</summary>
    public class GridSortInfo
    {
        public GridSortInfo() { }
        public GridSortInfo(string fieldName, System.ComponentModel.ListSortDirection direction) { FieldName = fieldName; SortOrder = direction; }
        public string FieldName { get; set; }
        public System.ComponentModel.ListSortDirection SortOrder { get; set; }
    }

    /// <summary>A column of the data the control shows, and how its values are read.</summary>
    public class DataColumnInfo
    {
        public DataColumnInfo(string name, PropertyDescriptor descriptor) { Name = name; PropertyDescriptor = descriptor; }
        public string Name { get; private set; }
        public PropertyDescriptor PropertyDescriptor { get; private set; }
    }

    /// <summary>The data controller: the columns of the data, bound and unbound, each with a descriptor that reads a row.</summary>
    public class DataController
    {
        readonly DataControlBase owner;
        internal DataController(DataControlBase owner) { this.owner = owner; }
        public DataColumnInfoCollection Columns { get { return new DataColumnInfoCollection(owner); } }
    }

    public class DataColumnInfoCollection
    {
        readonly DataControlBase owner;
        internal DataColumnInfoCollection(DataControlBase owner) { this.owner = owner; }
        public DataColumnInfo this[string name]
        {
            get
            {
                var col = owner.ColumnsCore.FirstOrDefault(c => c.Name == name || c.FieldName == name);
                if (col == null) return null;
                if (col.UnboundType == UnboundColumnType.Bound)
                {
                    var row = owner.ListItems.Cast<object>().FirstOrDefault();
                    var pd = row == null ? null : TypeDescriptor.GetProperties(row)[col.FieldName];
                    return pd == null ? null : new DataColumnInfo(name, pd);
                }
                return new DataColumnInfo(name, new UnboundPropertyDescriptor(owner, col));
            }
        }
    }

    /// <summary>Reads an unbound column through the control's CustomUnboundColumnData handlers.</summary>
    sealed class UnboundPropertyDescriptor : PropertyDescriptor
    {
        readonly DataControlBase owner; readonly ColumnBase column;
        public UnboundPropertyDescriptor(DataControlBase owner, ColumnBase column) : base(string.IsNullOrEmpty(column.Name) ? column.FieldName : column.Name, null) { this.owner = owner; this.column = column; }
        public override Type ComponentType { get { return typeof(object); } }
        public override bool IsReadOnly { get { return false; } }
        public override Type PropertyType { get { return typeof(object); } }
        public override bool CanResetValue(object component) { return false; }
        public override object GetValue(object component) { return owner.GetUnboundValue(column, owner.ListIndexOf(component)); }
        public override void ResetValue(object component) { }
        public override void SetValue(object component, object value) { owner.SetUnboundValue(column, owner.ListIndexOf(component), value); }
        public override bool ShouldSerializeValue(object component) { return false; }
    }


    /// <summary>What grid and tree list share: the rows of ItemsSource that meet the filter, selection, focus,
    /// cell values (bound and unbound), summaries, sorting and grouping state, and layout saving.</summary>
    public abstract class DataControlBase : Control, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        public const int InvalidRowHandle = int.MinValue;
        public const int AutoFilterRowHandle = int.MinValue + 2;
        public const int NewItemRowHandle = int.MinValue + 1;
        public static bool AllowInfiniteGridSize { get; set; }

        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register("ItemsSource", typeof(object), typeof(DataControlBase),
            new PropertyMetadata(null, (d, e) => ((DataControlBase)d).OnItemsSourceChanged(e.OldValue, e.NewValue)));
        public static readonly DependencyProperty FilterCriteriaProperty = DependencyProperty.Register("FilterCriteria", typeof(CriteriaOperator), typeof(DataControlBase),
            new PropertyMetadata(null, (d, e) => ((DataControlBase)d).OnFilterChanged()));
        /// <summary>
        /// A focus change sets this, but setting it does not move the focused row in this stub,
        /// while in DevExpress CurrentItem and the focused row follow each other.
        /// </summary>
        public static readonly DependencyProperty CurrentItemProperty = DependencyProperty.Register("CurrentItem", typeof(object), typeof(DataControlBase),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        /// <summary>
        /// Nothing in this stub reads or writes this when rows are selected or focused, while in
        /// DevExpress SelectedItem follows the selection.
        /// </summary>
        public static readonly DependencyProperty SelectedItemProperty = DependencyProperty.Register("SelectedItem", typeof(object), typeof(DataControlBase),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        readonly List<object> rows = new List<object>();
        readonly List<int> selected = new List<int>();
        readonly Dictionary<Tuple<ColumnBase, int>, object> unboundValues = new Dictionary<Tuple<ColumnBase, int>, object>();
        readonly ObservableCollection<GridSortInfo> sortInfo = new ObservableCollection<GridSortInfo>();
        readonly ObservableCollection<object> selectedItems = new ObservableCollection<object>();
        DataViewBase view;
        int updateLocks, selectionLocks;

        public object ItemsSource { get { return GetValue(ItemsSourceProperty); } set { SetValue(ItemsSourceProperty, value); } }
        public CriteriaOperator FilterCriteria { get { return (CriteriaOperator)GetValue(FilterCriteriaProperty); } set { SetValue(FilterCriteriaProperty, value); } }
        public string FilterString { get { return ReferenceEquals(FilterCriteria, null) ? "" : FilterCriteria.ToString(); } set { FilterCriteria = CriteriaOperator.Parse(value); } }
        public bool IsFilterEnabled { get; set; } = true;
        public bool ImplyNullLikeEmptyStringWhenFiltering { get; set; }
        public bool IsGrouped { get { return GroupCount > 0; } }
        public object CurrentItem { get { return GetValue(CurrentItemProperty); } set { SetValue(CurrentItemProperty, value); } }
        public object SelectedItem { get { return GetValue(SelectedItemProperty); } set { SetValue(SelectedItemProperty, value); } }
        public ObservableCollection<object> SelectedItems { get { return selectedItems; } }
        public ColumnBase CurrentColumn { get; set; }
        public MultiSelectMode SelectionMode { get; set; }
        /// <summary>
        /// The stub never creates columns from the data, whatever mode is set, while DevExpress
        /// generates columns from the item properties when this asks for it.
        /// </summary>
        public AutoGenerateColumnsMode AutoGenerateColumns { get; set; }
        public bool EnableSmartColumnsGeneration { get; set; }
        public bool ShowBorder { get; set; } = true;
        public bool AllowLiveDataShaping { get; set; }
        public bool AutoExpandAllGroups { get; set; }
        public bool AllowMasterDetail { get; set; }
        public bool AllowHorizontalScrollingVirtualization { get; set; } = true;
        public ClipboardCopyMode ClipboardCopyMode { get; set; }
        public bool ShowLoadingPanel { get; set; }
        public bool ShowLoadingPanelOnBindingChanges { get; set; }
        public bool IsRowCellMenuEnabled { get; set; } = true;
        public bool? IsSynchronizedWithCurrentItem { get; set; }
        public GroupItemDisplayMode GroupItemDisplayMode { get; set; }
        public DataControlDetailDescriptor DetailDescriptor { get; set; }
        public ObservableCollection<GridSortInfo> SortInfo { get { return sortInfo; } }
        public DataController DataController { get { return new DataController(this); } }
        public int GroupCount { get { return ColumnsCore.Count(c => c.GroupIndex >= 0); } }

        public DataViewBase View
        {
            get { return view; }
            set { if (view != null) view.DataControl = null; view = value; if (value != null) value.DataControl = this; }
        }

        internal abstract IEnumerable<ColumnBase> ColumnsCore { get; }
        internal abstract IEnumerable<SummaryItemBase> TotalSummaryCore { get; }

        public event GridColumnDataEventHandler CustomUnboundColumnData;
        public event CustomSummaryEventHandler CustomSummary;
        public event GridSelectionChangedEventHandler SelectionChanged;
        public event RoutedEventHandler FilterChanged;
        public event RoutedEventHandler StartGrouping;
        public event RoutedEventHandler EndGrouping;
        public event RoutedEventHandler StartSorting;
        public event RoutedEventHandler EndSorting;
        public event RowEventHandler GroupRowExpanded;
        public event RowEventHandler GroupRowCollapsed;
        public event EventHandler ItemsSourceChanged;

        /// <summary>The items of ItemsSource (a DataTable gives its row views), in their order.</summary>
        internal IEnumerable ListItems
        {
            get
            {
                var src = ItemsSource;
                var lst = src as IListSource;
                if (lst != null) return lst.GetList();
                return src as IEnumerable ?? new object[0];
            }
        }

        internal int ListIndexOf(object row) { int i = 0; foreach (var r in ListItems) { if (Equals(r, row)) return i; i++; } return -1; }

        protected virtual void OnItemsSourceChanged(object oldValue, object newValue)
        {
            unboundValues.Clear(); selected.Clear(); selectedItems.Clear();
            RefreshData();
            ItemsSourceChanged?.Invoke(this, EventArgs.Empty);
        }

        void OnFilterChanged() { RefreshData(); FilterChanged?.Invoke(this, new RoutedEventArgs()); }

        /// <summary>Reads ItemsSource again and keeps the rows that meet the filter.</summary>
        public void RefreshData()
        {
            if (updateLocks > 0) return;
            rows.Clear();
            var crit = IsFilterEnabled ? FilterCriteria : null;
            ExpressionEvaluator ev = null;
            foreach (var item in ListItems)
            {
                if (!ReferenceEquals(crit, null) && ev == null) ev = new ExpressionEvaluator(TypeDescriptor.GetProperties(item), crit, false);
                if (ev == null || ev.Fit(item)) rows.Add(item);
            }
            OnRowsChanged();
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("VisibleRowCount"));
        }

        internal virtual void OnRowsChanged() { }
        internal IList<object> Rows { get { return rows; } }

        public void BeginDataUpdate() { updateLocks++; }
        public void EndDataUpdate() { if (updateLocks > 0 && --updateLocks == 0) RefreshData(); }
        /// <summary>
        /// RefreshRow, UpdateTotalSummary and UpdateGroupSummary do nothing here, because nothing
        /// is drawn and total summaries are worked out again on each GetTotalSummaryValue call.
        /// </summary>
        public void RefreshRow(int rowHandle) { }
        public void UpdateTotalSummary() { }
        public void UpdateGroupSummary() { }

        public int VisibleRowCount { get { return rows.Count; } }
        public bool IsValidRowHandle(int rowHandle) { return rowHandle >= 0 && rowHandle < rows.Count; }
        public virtual object GetRow(int rowHandle) { return IsValidRowHandle(rowHandle) ? rows[rowHandle] : null; }
        public object GetFocusedRow() { return View == null ? CurrentItem : GetRow(View.FocusedRowHandle); }
        /// <summary>The value of the focused row in the current column.</summary>
        public object GetFocusedValue() { return View == null || CurrentColumn == null ? null : GetCellValue(View.FocusedRowHandle, CurrentColumn); }
        public void SetFocusedRowCellValue(ColumnBase column, object value) { if (View != null) SetCellValue(View.FocusedRowHandle, column.FieldName, value); }
        public virtual int GetRowHandleByVisibleIndex(int visibleIndex) { return visibleIndex >= 0 && visibleIndex < rows.Count ? visibleIndex : InvalidRowHandle; }
        public virtual int GetRowVisibleIndexByHandle(int rowHandle) { return IsValidRowHandle(rowHandle) ? rowHandle : -1; }
        public int GetListIndexByRowHandle(int rowHandle) { return IsValidRowHandle(rowHandle) ? ListIndexOf(rows[rowHandle]) : -1; }
        public int GetRowHandleByListIndex(int listIndex)
        {
            int i = 0;
            foreach (var item in ListItems) { if (i++ == listIndex) { int h = rows.IndexOf(item); return h < 0 ? InvalidRowHandle : h; } }
            return InvalidRowHandle;
        }
        public object GetRowByListIndex(int listIndex) { int i = 0; foreach (var item in ListItems) if (i++ == listIndex) return item; return null; }
        public bool IsGroupRowHandle(int rowHandle) { return rowHandle < 0 && rowHandle > NewItemRowHandle + 1; }
        public int GetRowLevelByRowHandle(int rowHandle) { return IsGroupRowHandle(rowHandle) ? 0 : GroupCount; }
        public int GetRowLevelByVisibleIndex(int visibleIndex) { return GetRowLevelByRowHandle(GetRowHandleByVisibleIndex(visibleIndex)); }
        /// <summary>
        /// The stub builds no group rows, so GetChildRowCount and GetChildRowHandle find no
        /// children, groups always report as expanded, ExpandAllGroups and CollapseAllGroups do
        /// nothing, and ExpandGroupRow and CollapseGroupRow only raise their events. In DevExpress,
        /// grouping creates group rows with negative handles that hold child rows.
        /// </summary>
        public int GetChildRowCount(int rowHandle) { return 0; }
        public int GetChildRowHandle(int rowHandle, int childIndex) { return InvalidRowHandle; }
        public bool IsRowVisible(int rowHandle) { return IsValidRowHandle(rowHandle); }
        public bool IsGroupRowExpanded(int rowHandle) { return true; }
        public void ExpandGroupRow(int rowHandle) { GroupRowExpanded?.Invoke(this, new RowEventArgs(rowHandle, null)); }
        public void CollapseGroupRow(int rowHandle) { GroupRowCollapsed?.Invoke(this, new RowEventArgs(rowHandle, null)); }
        public void ExpandAllGroups() { }
        public void CollapseAllGroups() { }

        ColumnBase FindColumn(string fieldName) { return ColumnsCore.FirstOrDefault(c => c.FieldName == fieldName) ?? ColumnsCore.FirstOrDefault(c => c.Name == fieldName); }

        public object GetCellValue(int rowHandle, string fieldName)
        {
            var col = FindColumn(fieldName);
            if (col != null) return GetCellValue(rowHandle, col);
            return ReadField(GetRow(rowHandle), fieldName);
        }

        public object GetCellValue(int rowHandle, ColumnBase column)
        {
            var row = GetRow(rowHandle);
            if (row == null) return null;
            if (column.UnboundType != UnboundColumnType.Bound) return GetUnboundValue(column, ListIndexOf(row));
            return ReadField(row, column.FieldName);
        }

        /// <summary>
        /// The text is Convert.ToString of the value, so EditSettings and display formats are
        /// ignored, while DevExpress formats the text with the column's editor settings.
        /// </summary>
        public string GetCellDisplayText(int rowHandle, string fieldName) { return Convert.ToString(GetCellValue(rowHandle, fieldName)); }
        public string GetCellDisplayText(int rowHandle, ColumnBase column) { return Convert.ToString(GetCellValue(rowHandle, column)); }

        public void SetCellValue(int rowHandle, string fieldName, object value)
        {
            var row = GetRow(rowHandle);
            var col = FindColumn(fieldName);
            if (row == null) return;
            if (col != null && col.UnboundType != UnboundColumnType.Bound) { SetUnboundValue(col, ListIndexOf(row), value); return; }
            var pd = TypeDescriptor.GetProperties(row)[fieldName];
            if (pd != null && !pd.IsReadOnly) pd.SetValue(row, value);
        }
        public void SetCellValue(int rowHandle, ColumnBase column, object value) { SetCellValue(rowHandle, column.FieldName, value); }

        internal static object ReadField(object row, string fieldName)
        {
            if (row == null || string.IsNullOrEmpty(fieldName)) return null;
            var pd = TypeDescriptor.GetProperties(row)[fieldName];
            if (pd == null) return null;
            var v = pd.GetValue(row);
            return v is DBNull ? null : v;
        }

        internal object GetListSourceFieldValue(int listIndex, string fieldName)
        {
            var col = FindColumn(fieldName);
            if (col != null && col.UnboundType != UnboundColumnType.Bound) return GetUnboundValue(col, listIndex);
            return ReadField(GetRowByListIndex(listIndex), fieldName);
        }

        /// <summary>Asks the CustomUnboundColumnData handlers for the value; a value set before is handed back when none answers.</summary>
        internal object GetUnboundValue(ColumnBase column, int listIndex)
        {
            object stored;
            unboundValues.TryGetValue(Tuple.Create(column, listIndex), out stored);
            var e = new GridColumnDataEventArgs(column, listIndex, true, stored) { Source = this };
            RaiseCustomUnboundColumnData(e);
            return e.Value;
        }

        internal void SetUnboundValue(ColumnBase column, int listIndex, object value)
        {
            unboundValues[Tuple.Create(column, listIndex)] = value;
            RaiseCustomUnboundColumnData(new GridColumnDataEventArgs(column, listIndex, false, value) { Source = this });
        }

        internal virtual void RaiseCustomUnboundColumnData(GridColumnDataEventArgs e) { CustomUnboundColumnData?.Invoke(this, e); }

        /// <summary>Works out a total summary over the rows that meet the filter.</summary>
        public object GetTotalSummaryValue(SummaryItemBase item)
        {
            var col = FindColumn(item.FieldName);
            var values = Enumerable.Range(0, rows.Count).Select(h => col != null ? GetCellValue(h, col) : GetCellValue(h, item.FieldName)).ToList();
            switch (item.SummaryType)
            {
                case SummaryItemType.Count: return rows.Count;
                case SummaryItemType.Sum: return values.Where(v => v != null).Sum(v => Convert.ToDecimal(v));
                case SummaryItemType.Average: var nums = values.Where(v => v != null).Select(v => Convert.ToDecimal(v)).ToList(); return nums.Count == 0 ? (object)null : nums.Average();
                case SummaryItemType.Min: return values.Where(v => v != null).Min();
                case SummaryItemType.Max: return values.Where(v => v != null).Max();
                case SummaryItemType.Custom:
                    var e = new CustomSummaryEventArgs { SummaryProcess = CustomSummaryProcess.Start, SummaryItem = item, IsTotalSummary = true };
                    CustomSummary?.Invoke(this, e);
                    for (int h = 0; h < rows.Count; h++)
                    {
                        e.SummaryProcess = CustomSummaryProcess.Calculate; e.RowHandle = h; e.Item = rows[h]; e.FieldValue = values[h];
                        CustomSummary?.Invoke(this, e);
                    }
                    e.SummaryProcess = CustomSummaryProcess.Finalize;
                    CustomSummary?.Invoke(this, e);
                    return e.TotalValue;
            }
            return null;
        }

        internal void RaiseCustomSummary(CustomSummaryEventArgs e) { CustomSummary?.Invoke(this, e); }

        /// <summary>No group rows are built here, so a group summary has no value.</summary>
        public object GetGroupSummaryValue(int groupRowHandle, SummaryItemBase item) { return null; }

        // Selection: row handles of the selected rows.
        public void BeginSelection() { selectionLocks++; }
        public void EndSelection() { if (selectionLocks > 0 && --selectionLocks == 0) SelectionChanged?.Invoke(this, new GridSelectionChangedEventArgs(CollectionChangeAction.Refresh, InvalidRowHandle)); }
        public int[] GetSelectedRowHandles() { return selected.Where(IsValidRowHandle).OrderBy(h => h).ToArray(); }
        public void SelectItem(int rowHandle)
        {
            if (!IsValidRowHandle(rowHandle) || selected.Contains(rowHandle)) return;
            selected.Add(rowHandle); selectedItems.Add(rows[rowHandle]);
            if (selectionLocks == 0) SelectionChanged?.Invoke(this, new GridSelectionChangedEventArgs(CollectionChangeAction.Add, rowHandle));
        }
        public void UnselectItem(int rowHandle)
        {
            if (!selected.Remove(rowHandle)) return;
            if (IsValidRowHandle(rowHandle)) selectedItems.Remove(rows[rowHandle]);
            if (selectionLocks == 0) SelectionChanged?.Invoke(this, new GridSelectionChangedEventArgs(CollectionChangeAction.Remove, rowHandle));
        }
        public void SelectRange(int startRowHandle, int endRowHandle) { BeginSelection(); for (int h = Math.Min(startRowHandle, endRowHandle); h <= Math.Max(startRowHandle, endRowHandle); h++) SelectItem(h); EndSelection(); }
        public void SelectAll() { BeginSelection(); for (int h = 0; h < rows.Count; h++) SelectItem(h); EndSelection(); }
        public void UnselectAll() { BeginSelection(); foreach (var h in selected.ToArray()) UnselectItem(h); EndSelection(); }
        internal bool IsSelected(int rowHandle) { return selected.Contains(rowHandle); }

        // Sorting and grouping: the state of the columns.
        public void SortBy(ColumnBase column) { SortBy(column, ColumnSortOrder.Ascending); }
        /// <summary>
        /// Only the column's SortOrder and SortIndex change; RefreshData keeps rows in ItemsSource
        /// order, so row handles do not follow the sort as they would in DevExpress.
        /// </summary>
        public void SortBy(ColumnBase column, ColumnSortOrder order)
        {
            StartSorting?.Invoke(this, new RoutedEventArgs());
            column.SortOrder = order;
            column.SortIndex = order == ColumnSortOrder.None ? -1 : ColumnsCore.Count(c => c != column && c.SortIndex >= 0);
            EndSorting?.Invoke(this, new RoutedEventArgs());
        }
        public void SortBy(ColumnBase column, ColumnSortOrder order, int sortIndex) { SortBy(column, order); column.SortIndex = sortIndex; }
        public void ClearSorting() { foreach (var c in ColumnsCore) { c.SortOrder = ColumnSortOrder.None; c.SortIndex = -1; } sortInfo.Clear(); }
        public void GroupBy(string fieldName) { var c = FindColumn(fieldName); if (c != null) GroupBy(c); }
        /// <summary>Groups by the field; merged with the previous grouping it takes that group's level (no merged rows are drawn here).</summary>
        public void GroupBy(string fieldName, bool mergeWithPreviousGroup)
        {
            var c = FindColumn(fieldName);
            if (c == null) return;
            GroupBy(c, mergeWithPreviousGroup && GroupCount > 0 ? GroupCount - 1 : GroupCount);
        }
        public void GroupBy(ColumnBase column) { GroupBy(column, GroupCount); }
        /// <summary>
        /// Setting GroupIndex builds no group rows and does not reorder the data rows, while in
        /// DevExpress grouping rearranges the rows under group rows.
        /// </summary>
        public void GroupBy(ColumnBase column, int groupIndex)
        {
            StartGrouping?.Invoke(this, new RoutedEventArgs());
            column.GroupIndex = groupIndex;
            if (column.SortOrder == ColumnSortOrder.None) column.SortOrder = ColumnSortOrder.Ascending;
            EndGrouping?.Invoke(this, new RoutedEventArgs());
            OnGroupCountChanged();
        }
        public void UngroupBy(string fieldName) { var c = FindColumn(fieldName); if (c != null) UngroupBy(c); }
        public void UngroupBy(ColumnBase column)
        {
            if (column.GroupIndex < 0) return;
            StartGrouping?.Invoke(this, new RoutedEventArgs());
            int idx = column.GroupIndex; column.GroupIndex = -1;
            foreach (var c in ColumnsCore) if (c.GroupIndex > idx) c.GroupIndex--;
            EndGrouping?.Invoke(this, new RoutedEventArgs());
            OnGroupCountChanged();
        }
        public void ClearGrouping() { foreach (var c in ColumnsCore.Where(c => c.GroupIndex >= 0).ToList()) UngroupBy(c); }
        internal virtual void OnGroupCountChanged() { }

        /// <summary>Writes each column's field, visibility, place, width, sort and group as a text line.</summary>
        public void SaveLayoutToStream(Stream stream)
        {
            // Each column becomes one line of tab-separated fields, while DevExpress saves the
            // layout as XML. RestoreLayoutFromStream skips any line with fewer than eight fields,
            // so an XML layout from the real control would be ignored.
            var w = new StreamWriter(stream);
            foreach (var c in ColumnsCore)
                w.WriteLine(string.Join("\t", c.FieldName, c.Name, c.Visible, c.VisibleIndex, c.Width.ToString(), (int)c.SortOrder, c.SortIndex, c.GroupIndex));
            w.Flush();
        }

        /// <summary>Reads back what SaveLayoutToStream wrote, for the columns that are still there.</summary>
        public void RestoreLayoutFromStream(Stream stream)
        {
            var r = new StreamReader(stream);
            string line;
            var conv = new GridColumnWidthConverter();
            while ((line = r.ReadLine()) != null)
            {
                var f = line.Split('\t');
                if (f.Length < 8) continue;
                var c = ColumnsCore.FirstOrDefault(x => x.FieldName == f[0] && x.Name == f[1]);
                if (c == null) continue;
                c.Visible = bool.Parse(f[2]); c.VisibleIndex = int.Parse(f[3]);
                if (f[4] != "NaN") c.Width = (GridColumnWidth)conv.ConvertFrom(null, CultureInfo.InvariantCulture, f[4]);
                c.SortOrder = (ColumnSortOrder)int.Parse(f[5]); c.SortIndex = int.Parse(f[6]); c.GroupIndex = int.Parse(f[7]);
            }
        }

        /// <summary>Copies the selected rows' visible cells to the clipboard as tab-separated text.</summary>
        public void CopySelectedItemsToClipboard()
        {
            var cols = View == null ? ColumnsCore.Where(c => c.Visible).ToList() : View.VisibleColumns.ToList();
            var lines = GetSelectedRowHandles().Select(h => string.Join("\t", cols.Select(c => GetCellDisplayText(h, c))));
            if (ClipboardCopyMode == ClipboardCopyMode.IncludeHeader) lines = new[] { string.Join("\t", cols.Select(c => c.Caption)) }.Concat(lines);
            Clipboard.SetText(string.Join(Environment.NewLine, lines));
        }
    }

    [ContentProperty("Columns")]
    public class GridControl : DataControlBase
    {
        readonly GridColumnCollection columns = new GridColumnCollection();
        readonly GridSummaryItemCollection totalSummary = new GridSummaryItemCollection();
        readonly GridSummaryItemCollection groupSummary = new GridSummaryItemCollection();
        public GridControl() { View = new TableView(); columns.CollectionChanged += (s, e) => { if (e.NewItems != null) foreach (ColumnBase c in e.NewItems) c.Owner = this; }; }
        public GridColumnCollection Columns { get { return columns; } }
        public GridSummaryItemCollection TotalSummary { get { return totalSummary; } }
        public GridSummaryItemCollection GroupSummary { get { return groupSummary; } }
        public ObservableCollection<GridControlBand> Bands { get; } = new ObservableCollection<GridControlBand>();
        internal override IEnumerable<ColumnBase> ColumnsCore { get { return columns; } }
        internal override IEnumerable<SummaryItemBase> TotalSummaryCore { get { return totalSummary; } }
        public event RoutedEventHandler GroupCountChanged;
        internal override void OnGroupCountChanged() { GroupCountChanged?.Invoke(this, new RoutedEventArgs()); }
    }

    [ContentProperty("Columns")]
    public class TreeListControl : DataControlBase
    {
        readonly TreeListColumnCollection columns = new TreeListColumnCollection();
        readonly TreeListSummaryItemCollection totalSummary = new TreeListSummaryItemCollection();
        public TreeListControl() { View = new TreeListView(); columns.CollectionChanged += (s, e) => { if (e.NewItems != null) foreach (ColumnBase c in e.NewItems) c.Owner = this; }; }
        public TreeListColumnCollection Columns { get { return columns; } }
        public TreeListSummaryItemCollection TotalSummary { get { return totalSummary; } }
        internal override IEnumerable<ColumnBase> ColumnsCore { get { return columns; } }
        internal override IEnumerable<SummaryItemBase> TotalSummaryCore { get { return totalSummary; } }
        public new TreeListView View { get { return (TreeListView)base.View; } set { base.View = value; } }
        internal override void OnRowsChanged() { var v = View; if (v != null) v.ResetNodes(); }
        public override int GetRowHandleByVisibleIndex(int visibleIndex) { var v = View; return v == null ? base.GetRowHandleByVisibleIndex(visibleIndex) : v.RowHandleAt(visibleIndex); }
        public override int GetRowVisibleIndexByHandle(int rowHandle) { var v = View; return v == null ? base.GetRowVisibleIndexByHandle(rowHandle) : v.VisibleIndexOf(rowHandle); }
        internal override void RaiseCustomUnboundColumnData(GridColumnDataEventArgs e)
        {
            base.RaiseCustomUnboundColumnData(e);
            var v = View;
            if (v != null) v.RaiseCustomUnboundColumnData(e);
        }
    }

    /// <summary>What a view of the data holds: focus, editing state, search, menus and the columns it shows.</summary>
    public abstract class DataViewBase : Control
    {
        public static readonly DependencyProperty FocusedRowHandleProperty = DependencyProperty.Register("FocusedRowHandle", typeof(int), typeof(DataViewBase),
            new PropertyMetadata(DataControlBase.InvalidRowHandle, (d, e) => ((DataViewBase)d).OnFocusedRowHandleChanged((int)e.NewValue)));
        readonly FormatConditionCollection formatConditions = new FormatConditionCollection();

        public DataControlBase DataControl { get; internal set; }
        public int FocusedRowHandle { get { return (int)GetValue(FocusedRowHandleProperty); } set { SetValue(FocusedRowHandleProperty, value); } }
        public object FocusedRow { get { return DataControl == null ? null : DataControl.GetRow(FocusedRowHandle); } set { SetValue(FocusedRowProperty, value); } }
        /// <summary>Set (or bound, as the client's XAML does), it focuses the row that holds the item.</summary>
        public static readonly DependencyProperty FocusedRowProperty = DependencyProperty.Register("FocusedRow", typeof(object), typeof(DataViewBase),
            new PropertyMetadata(null, (d, e) => ((DataViewBase)d).FocusRowOf(e.NewValue)));
        void FocusRowOf(object item)
        {
            var dc = DataControl;
            if (dc == null) return;
            for (int h = 0; h < dc.VisibleRowCount; h++) if (Equals(dc.GetRow(h), item)) { FocusedRowHandle = h; return; }
        }
        public FormatConditionCollection FormatConditions { get { return formatConditions; } }
        public bool AllowEditing { get; set; } = true;
        public bool AllowSorting { get; set; } = true;
        public bool AllowColumnFiltering { get; set; } = true;
        public bool AllowFilterInPopupMenu { get; set; }
        public bool AllowFilteredColumnHeaderContextMenu { get; set; }
        public bool AllowConditionalFormattingMenu { get; set; }
        public bool AllowMasterDetail { get; set; }
        public bool AllowDeleting { get; set; }
        public bool AllowBestFit { get; set; } = true;
        public bool AllowColumnMoving { get; set; } = true;
        public bool AllowMoveColumnToDropArea { get; set; } = true;
        public bool AllowScrollToFocusedRow { get; set; } = true;
        public bool AllowGrouping { get; set; } = true;
        public bool AutoScrollOnSorting { get; set; } = true;
        public bool ShowColumnHeaders { get; set; } = true;
        public bool UseIndicatorForSelection { get; set; } = true;
        public ScrollBarVisibility VerticalScrollbarVisibility { get; set; } = ScrollBarVisibility.Auto;
        public bool IsColumnChooserVisible { get; set; }
        public bool AutoWidth { get; set; }
        public bool IsColumnMenuEnabled { get; set; } = true;
        public bool IsRowCellMenuEnabled { get; set; } = true;
        public bool IsTotalSummaryMenuEnabled { get; set; } = true;
        public bool IsGroupPanelMenuEnabled { get; set; } = true;
        public bool ShowTotalSummary { get; set; }
        public bool ShowFixedTotalSummary { get; set; }
        public bool ShowGroupPanel { get; set; } = true;
        public bool ShowAutoFilterRow { get; set; }
        public bool ShowAutoFilterRowMenu { get; set; }
        public bool ShowCriteriaInAutoFilterRow { get; set; }
        public bool ShowFilterPanel { get; set; }
        public ShowFilterPanelMode ShowFilterPanelMode { get; set; }
        public bool ShowHorizontalScrollBar { get; set; } = true;
        public bool ShowVerticalScrollBar { get; set; } = true;
        public bool ShowFocusedRectangle { get; set; }
        public bool ShowSearchPanelCloseButton { get; set; } = true;
        public bool SearchPanelHighlightResults { get; set; } = true;
        public bool FilterEditorShowOperandTypeIcon { get; set; }
        public bool ReverseRowStriping { get; set; }
        public int DropDownColumnHeadersCount { get; set; }
        public object DataRowPadding { get; set; }
        public GridViewNavigationStyle NavigationStyle { get; set; }
        public EditorShowMode EditorShowMode { get; set; }
        public SearchPanelPosition SearchPanelPosition { get; set; }
        public HorizontalAlignment SearchPanelHorizontalAlignment { get; set; }
        public int SearchDelay { get; set; }
        /// <summary>
        /// Setting this filters no rows in this stub, while in DevExpress the search text narrows
        /// the rows shown.
        /// </summary>
        public string SearchString { get; set; }
        public bool ActualShowSearchPanel { get; private set; }
        public bool IsEditing { get; private set; }
        public bool IsEditorOpen { get { return IsEditing; } }
        public bool HasValidationError { get; set; }
        public bool AllowResizing { get; set; } = true;
        public bool AllowScrollHeaders { get; set; } = true;
        public bool SummariesIgnoreNullValues { get; set; }
        public double RowIndent { get; set; }
        /// <summary>The search box of the view.</summary>
        public DevExpress.Xpf.Editors.TextEdit FilterEditor { get; } = new DevExpress.Xpf.Editors.TextEdit();
        public ColumnBase FocusedColumn { get { return DataControl == null ? null : DataControl.CurrentColumn; } set { if (DataControl != null) DataControl.CurrentColumn = value; } }
        public object ActiveEditor { get; private set; }
        public Style RowStyle { get; set; }
        public Style CellStyle { get; set; }
        public Style AutoFilterRowCellStyle { get; set; }
        public int TopRowIndex { get; set; }
        public int BestFitMaxRowCount { get; set; } = -1;
        public UseLightweightTemplates? UseLightweightTemplates { get; set; }
        public ScrollingMode ScrollingMode { get; set; }

        /// <summary>The visible columns in their visible order.</summary>
        public IList<ColumnBase> VisibleColumns
        {
            get { return DataControl == null ? new List<ColumnBase>() : DataControl.ColumnsCore.Where(c => c.Visible).OrderBy(c => c.VisibleIndex < 0 ? int.MaxValue : c.VisibleIndex).ToList(); }
        }

        public event FocusedRowHandleChangedEventHandler FocusedRowHandleChanged;
        public event FocusedRowHandleChangedEventHandler FocusedRowChanged;
        public event GridMenuEventHandler ShowGridMenu;
        public event FilterPopupEventHandler ShowFilterPopup;
        public event RowDoubleClickEventHandler RowDoubleClick;
        public event ShowingEditorEventHandler ShowingEditor;
        public event CancelEventHandler Opening;
        public event GridMenuEventHandler CurrentCellMenuOpening;
        public event CellValueChangedEventHandler CellValueChanged;
        public event CellValueChangedEventHandler CellValueChanging;
        public event ColumnHeaderClickEventHandler ColumnHeaderClick;
        /// <summary>A click on a column header: the handlers run, then the column is sorted unless they refuse it.</summary>
        public void RaiseColumnHeaderClick(ColumnBase column)
        {
            var e = new ColumnHeaderClickEventArgs(column);
            ColumnHeaderClick?.Invoke(this, e);
            if (e.AllowSorting && AllowSorting && column.AllowSorting && DataControl != null)
                DataControl.SortBy(column, column.SortOrder == ColumnSortOrder.Ascending ? ColumnSortOrder.Descending : ColumnSortOrder.Ascending);
        }
        internal void RaiseCellValueChanging(CellValueChangedEventArgs e) { CellValueChanging?.Invoke(this, e); }
        internal void RaiseCellValueChanged(CellValueChangedEventArgs e) { CellValueChanged?.Invoke(this, e); }

        void OnFocusedRowHandleChanged(int rowHandle)
        {
            if (DataControl != null) DataControl.CurrentItem = DataControl.GetRow(rowHandle);
            var e = new FocusedRowHandleChangedEventArgs(new RowData { RowHandle = rowHandle, Row = DataControl == null ? null : DataControl.GetRow(rowHandle) });
            FocusedRowHandleChanged?.Invoke(this, e);
            FocusedRowChanged?.Invoke(this, e);
        }

        public void MoveFirstRow() { if (DataControl != null && DataControl.VisibleRowCount > 0) FocusedRowHandle = DataControl.GetRowHandleByVisibleIndex(0); }
        public void MoveLastRow() { if (DataControl != null && DataControl.VisibleRowCount > 0) FocusedRowHandle = DataControl.GetRowHandleByVisibleIndex(DataControl.VisibleRowCount - 1); }
        public void MoveNextRow() { MoveBy(1); }
        public void MovePrevRow() { MoveBy(-1); }
        void MoveBy(int step)
        {
            if (DataControl == null) return;
            int i = DataControl.GetRowVisibleIndexByHandle(FocusedRowHandle) + step;
            if (i >= 0 && i < DataControl.VisibleRowCount) FocusedRowHandle = DataControl.GetRowHandleByVisibleIndex(i);
        }
        public void MoveFocusedRow(int rowHandle) { FocusedRowHandle = rowHandle; }
        public void ScrollIntoView(int rowHandle) { TopRowIndex = DataControl == null ? 0 : Math.Max(0, DataControl.GetRowVisibleIndexByHandle(rowHandle)); }

        /// <summary>Shows the focused cell's editor unless a ShowingEditor handler cancels it.</summary>
        public void ShowEditor()
        {
            if (!AllowEditing || DataControl == null) return;
            var e = new ShowingEditorEventArgs(FocusedRowHandle, FocusedRow, DataControl.CurrentColumn);
            ShowingEditor?.Invoke(this, e);
            IsEditing = !e.Cancel;
        }
        /// <summary>
        /// selectAll is ignored, and this does the same as ShowEditor().
        /// </summary>
        public void ShowEditor(bool selectAll) { ShowEditor(); }
        public void HideEditor() { IsEditing = false; ActiveEditor = null; }
        /// <summary>
        /// This always returns true and runs no validation, while DevExpress returns false when the
        /// edited value fails validation.
        /// </summary>
        public bool CommitEditing() { IsEditing = false; return true; }
        public void CancelRowEdit() { IsEditing = false; }
        public void PostEditor() { }
        /// <summary>
        /// BestFitColumns, BestFitColumn and ShowFilterEditor do nothing here, because nothing is
        /// laid out or shown, while DevExpress resizes columns to fit their content and opens the
        /// filter editor.
        /// </summary>
        public void BestFitColumns() { }
        public void BestFitColumn(ColumnBase column) { }
        public void HideColumnChooser() { IsColumnChooserVisible = false; }
        public void ShowSearchPanel(bool moveFocus) { ActualShowSearchPanel = true; }
        public void HideSearchPanel() { ActualShowSearchPanel = false; }
        public void ShowColumnChooser() { IsColumnChooserVisible = true; }
        public void ShowFilterEditor(ColumnBase defaultColumn) { }

        public bool IsRowSelected(int rowHandle) { return DataControl != null && DataControl.IsSelected(rowHandle); }
        public void SelectRow(int rowHandle) { if (DataControl != null) DataControl.SelectItem(rowHandle); }
        public void UnselectRow(int rowHandle) { if (DataControl != null) DataControl.UnselectItem(rowHandle); }

        /// <summary>Removes the row from an ItemsSource that is a list.</summary>
        public void DeleteRow(int rowHandle)
        {
            if (DataControl == null) return;
            var row = DataControl.GetRow(rowHandle);
            var list = DataControl.ItemsSource as IList;
            if (row != null && list != null && !list.IsFixedSize) { list.Remove(row); DataControl.RefreshData(); }
            else if (row is System.Data.DataRowView) { ((System.Data.DataRowView)row).Delete(); DataControl.RefreshData(); }
        }

        /// <summary>
        /// The element, point or mouse event is ignored: the stub reports the focused row and the
        /// current column, while DevExpress finds what lies under the given element or point.
        /// </summary>
        public GridViewHitInfoBase CalcHitInfo(DependencyObject d) { return new TableViewHitInfo(FocusedRowHandle, DataControl == null ? null : DataControl.CurrentColumn); }
        public GridViewHitInfoBase CalcHitInfo(Point p) { return new TableViewHitInfo(FocusedRowHandle, DataControl == null ? null : DataControl.CurrentColumn); }
        public int GetRowHandleByMouseEventArgs(MouseEventArgs e) { return FocusedRowHandle; }

        /// <summary>Raises ShowGridMenu for a menu of the given kind at the focused cell.</summary>
        public GridMenuEventArgs RaiseShowGridMenu(GridMenuType menuType)
        {
            var e = new GridMenuEventArgs(new GridCellMenuInfo(this, menuType, DataControl == null ? null : DataControl.CurrentColumn, FocusedRowHandle));
            ShowGridMenu?.Invoke(this, e);
            return e;
        }
        internal void RaiseShowFilterPopup(FilterPopupEventArgs e) { ShowFilterPopup?.Invoke(this, e); }
        internal void RaiseRowDoubleClick(RowDoubleClickEventArgs e) { RowDoubleClick?.Invoke(this, e); }

        /// <summary>Writes the visible rows and columns to a file as tab-separated text, with a header line.</summary>
        public void ExportToXlsx(string filePath) { ExportRows(filePath); }
        public void ExportToXlsx(string filePath, object options) { ExportRows(filePath); }
        public void ExportToXlsx(Stream stream) { ExportRows(stream); }
        public void ExportToXlsx(Stream stream, object options) { ExportRows(stream); }
        public void ExportToXls(string filePath) { ExportRows(filePath); }
        public void ExportToXls(string filePath, object options) { ExportRows(filePath); }
        public void ExportToXls(Stream stream, object options) { ExportRows(stream); }
        public void ExportToCsv(string filePath) { ExportRows(filePath); }

        void ExportRows(string filePath) { using (var f = File.Create(filePath)) ExportRows(f); }
        /// <summary>
        /// The options are ignored, and XLSX, XLS and CSV all get the same tab-separated text,
        /// while DevExpress writes a file in the format named.
        /// </summary>
        void ExportRows(Stream stream)
        {
            var w = new StreamWriter(stream);
            var cols = VisibleColumns;
            w.WriteLine(string.Join("\t", cols.Select(c => c.Caption)));
            if (DataControl != null)
                for (int i = 0; i < DataControl.VisibleRowCount; i++)
                {
                    int h = DataControl.GetRowHandleByVisibleIndex(i);
                    w.WriteLine(string.Join("\t", cols.Select(c => DataControl.GetCellDisplayText(h, c))));
                }
            w.Flush();
        }
    }

    public abstract class GridViewBase : DataViewBase
    {
        public GridControl Grid { get { return DataControl as GridControl; } }
        public IList<GridColumn> GroupedColumns { get { return Grid == null ? new List<GridColumn>() : Grid.Columns.Where(c => c.GroupIndex >= 0).OrderBy(c => c.GroupIndex).ToList(); } }
        public bool ShowGroupedColumns { get; set; }
        public bool AllowFixedGroups { get; set; }
        public bool AllowMergedGrouping { get; set; }
        public Style GroupRowStyle { get; set; }
        public DataTemplate GroupValueTemplate { get; set; }
        public GroupSummaryDisplayMode GroupSummaryDisplayMode { get; set; }
        public void ShowGroupSummaryEditor() { }
    }

    public class TableView : GridViewBase
    {
        public bool ShowBandsPanel { get; set; } = true;
        /// <summary>Raised by a grid that posts an edited row to its source; no row is edited here.</summary>
        public event RowEventHandler RowUpdated;
        IList<GridColumn> GroupColumnsOf(int rowHandle)
        {
            int level = Grid == null ? 0 : Grid.GetRowLevelByRowHandle(rowHandle);
            return GroupedColumns.Where(c => c.GroupIndex == level).ToList();
        }
        /// <summary>The values of the columns merged in the row's group level; null where it groups by one column.</summary>
        public object[] GetGroupDisplayValues(int rowHandle)
        {
            var cols = GroupColumnsOf(rowHandle);
            return cols.Count > 1 ? cols.Select(c => Grid.GetCellValue(rowHandle, c)).ToArray() : null;
        }
        /// <summary>The value of the row's grouped column (group rows themselves hold no row here, so theirs is null).</summary>
        public object GetGroupDisplayValue(int rowHandle)
        {
            var cols = GroupColumnsOf(rowHandle);
            return cols.Count == 0 ? null : Grid.GetCellValue(rowHandle, cols[0]);
        }
        /// <summary>The headers of the columns merged in the row's group level; null where it groups by one column.</summary>
        public string[] GetGroupRowHeadersCaptions(int rowHandle)
        {
            var cols = GroupColumnsOf(rowHandle);
            return cols.Count > 1 ? cols.Select(c => Convert.ToString(c.Header)).ToArray() : null;
        }
        public string GetGroupRowHeaderCaption(int rowHandle)
        {
            var cols = GroupColumnsOf(rowHandle);
            return cols.Count == 0 ? null : Convert.ToString(cols[0].Header);
        }
        readonly GridSummaryItemCollection fixedTotalSummary = new GridSummaryItemCollection();
        public GridSummaryItemCollection FixedTotalSummary { get { return fixedTotalSummary; } }
        public NewItemRowPosition? NewItemRowPosition { get; set; }
        public bool ShowCheckBoxSelectorColumn { get; set; }
        public bool ShowCheckBoxSelectorInGroupRow { get; set; }
        public double CheckBoxSelectorColumnWidth { get; set; }
        public DataTemplate CheckBoxSelectorColumnHeaderTemplate { get; set; }
        public bool ShowIndicator { get; set; } = true;
        public bool AllowPerPixelScrolling { get; set; }
        public bool ShowHorizontalLines { get; set; } = true;
        public bool AllowCopyDetailGridCells { get; set; }
        public bool AllowCopySampleText { get; set; }
        public bool AllowGroupCollapse { get; set; } = true;
        public bool EnableImmediatePosting { get; set; }
        public EditorButtonShowMode EditorButtonShowMode { get; set; }
        public bool EnterMoveNextColumn { get; set; }
        public bool UseDefaultFilterPanel { get; set; } = true;
        public bool ShowVerticalLines { get; set; } = true;
        public new TableViewHitInfo CalcHitInfo(DependencyObject d) { return new TableViewHitInfo(FocusedRowHandle, DataControl == null ? null : DataControl.CurrentColumn); }
        public new TableViewHitInfo CalcHitInfo(Point p) { return new TableViewHitInfo(FocusedRowHandle, DataControl == null ? null : DataControl.CurrentColumn); }
    }

    public class CardView : GridViewBase
    {
        public DataTemplate PrintCardTemplate { get; set; }
        public DataTemplate CardTemplate { get; set; }
        public CardLayout CardLayout { get; set; }
        public bool AllowCardResizing { get; set; }
        public DataTemplate CardHeaderTemplate { get; set; }
        public DataTemplateSelector CardRowTemplateSelector { get; set; }
        public int MaxCardCountInRow { get; set; } = int.MaxValue;
        public bool PrintAutoCardWidth { get; set; }
        public Thickness PrintCardMargin { get; set; }
        public Style PrintCellStyle { get; set; }
        public new CardViewHitInfo CalcHitInfo(DependencyObject d) { return new CardViewHitInfo(FocusedRowHandle, null); }
        public new CardViewHitInfo CalcHitInfo(Point p) { return new CardViewHitInfo(FocusedRowHandle, null); }
    }

    /// <summary>A node of a tree list: its row, parent, children and check/expand state.</summary>
    public class TreeListNode
    {
        readonly TreeListNodeCollection nodes = new TreeListNodeCollection();
        public TreeListNode() { }
        public TreeListNode(object content) { Content = content; }
        public object Content { get; set; }
        public TreeListNodeCollection Nodes { get { return nodes; } }
        public TreeListNode ParentNode { get; internal set; }
        public int Level { get { return ParentNode == null ? 0 : ParentNode.Level + 1; } }
        public int RowHandle { get; internal set; } = DataControlBase.InvalidRowHandle;
        public bool HasChildren { get { return nodes.Count > 0; } }
        public bool IsExpanded { get; set; }
        public bool? IsChecked { get; set; } = false;
        public bool IsCheckBoxEnabled { get; set; } = true;
        public bool IsVisible { get; set; } = true;
        public bool IsFiltered { get; set; }
        public ImageSource Image { get; set; }
        public void ExpandAll() { IsExpanded = true; foreach (var n in nodes) n.ExpandAll(); }
        public void CollapseAll() { IsExpanded = false; foreach (var n in nodes) n.CollapseAll(); }
        internal IEnumerable<TreeListNode> DepthFirst(bool visibleOnly = false)
        {
            yield return this;
            if (visibleOnly && !IsExpanded) yield break;
            foreach (var n in nodes) foreach (var d in n.DepthFirst(visibleOnly)) yield return d;
        }
    }

    public class TreeListNodeCollection : ObservableCollection<TreeListNode> { }

    /// <summary>Walks the nodes depth first.</summary>
    public class TreeListNodeIterator : IEnumerator<TreeListNode>, IEnumerable<TreeListNode>
    {
        readonly List<TreeListNode> all; int pos = -1;
        public TreeListNodeIterator(TreeListNode node) : this(new[] { node }) { }
        public TreeListNodeIterator(IEnumerable<TreeListNode> nodes) : this(nodes, false) { }
        /// <summary>With visibleOnly, the children of collapsed nodes are skipped.</summary>
        public TreeListNodeIterator(IEnumerable<TreeListNode> nodes, bool visibleOnly) { all = nodes.SelectMany(n => n.DepthFirst(visibleOnly)).ToList(); }
        public TreeListNodeIterator(TreeListNode node, bool visibleOnly) : this(new[] { node }, visibleOnly) { }
        public TreeListNode Current { get { return pos >= 0 && pos < all.Count ? all[pos] : null; } }
        object IEnumerator.Current { get { return Current; } }
        public bool MoveNext() { return ++pos < all.Count; }
        public void Reset() { pos = -1; }
        public void Dispose() { }
        public IEnumerator<TreeListNode> GetEnumerator() { return all.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public abstract class TreeListNodeImageSelector
    {
        public abstract ImageSource Select(TreeListRowData rowData);
    }

    /// <summary>Tree view of a tree list: the nodes built from the rows by KeyFieldName and ParentFieldName.</summary>
    public class TreeListView : DataViewBase
    {
        readonly TreeListNodeCollection nodes = new TreeListNodeCollection();
        bool built;
        public string KeyFieldName { get; set; }
        public string ParentFieldName { get; set; }
        public object RootValue { get; set; }
        public TreeDerivationMode TreeDerivationMode { get; set; }
        public bool ShowCheckboxes { get; set; }
        public bool AllowRecursiveNodeChecking { get; set; }
        public bool AllowIndeterminateCheckState { get; set; }
        public bool ShowNodeImages { get; set; }
        public string ImageFieldName { get; set; }
        public TreeListNodeImageSelector NodeImageSelector { get; set; }
        public bool AutoExpandAllNodes { get; set; }
        public bool ExpandNodesOnFiltering { get; set; }
        public TreeListControl TreeList { get { return DataControl as TreeListControl; } }

        public TreeListNodeCollection Nodes { get { Build(); return nodes; } }
        public int TotalNodesCount { get { return AllNodes.Count(); } }
        /// <summary>
        /// This includes the children of collapsed nodes. RowHandleAt and VisibleIndexOf count
        /// every node, while in DevExpress a visible index counts only nodes whose parents are all
        /// expanded.
        /// </summary>
        IEnumerable<TreeListNode> AllNodes { get { return Nodes.SelectMany(n => n.DepthFirst()); } }

        public event DevExpress.Xpf.Grid.TreeList.TreeListNodeEventHandler NodeCheckStateChanged;
        public new event DevExpress.Xpf.Grid.TreeList.TreeListCellValueChangedEventHandler CellValueChanged;
        public event TreeListCustomSummaryEventHandler CustomSummary;
        public event TreeListUnboundColumnDataEventHandler CustomUnboundColumnData;

        internal void ResetNodes() { built = false; }

        void Build()
        {
            if (built) return;
            built = true;
            nodes.Clear();
            if (DataControl == null) return;
            var rows = DataControl.Rows;
            var byKey = new Dictionary<object, TreeListNode>();
            var list = new List<TreeListNode>();
            for (int h = 0; h < rows.Count; h++)
            {
                var n = new TreeListNode(rows[h]) { RowHandle = h, IsExpanded = AutoExpandAllNodes };
                list.Add(n);
                var key = string.IsNullOrEmpty(KeyFieldName) ? null : DataControlBase.ReadField(rows[h], KeyFieldName);
                if (key != null && !byKey.ContainsKey(key)) byKey[key] = n;
            }
            foreach (var n in list)
            {
                var parentKey = string.IsNullOrEmpty(ParentFieldName) ? null : DataControlBase.ReadField(n.Content, ParentFieldName);
                TreeListNode parent;
                if (parentKey != null && byKey.TryGetValue(parentKey, out parent) && parent != n) { n.ParentNode = parent; parent.Nodes.Add(n); }
                else nodes.Add(n);
            }
        }

        internal int RowHandleAt(int visibleIndex) { var n = AllNodes.ElementAtOrDefault(visibleIndex); return n == null ? DataControlBase.InvalidRowHandle : n.RowHandle; }
        internal int VisibleIndexOf(int rowHandle) { int i = 0; foreach (var n in AllNodes) { if (n.RowHandle == rowHandle) return i; i++; } return -1; }

        public TreeListNode GetNodeByRowHandle(int rowHandle) { return AllNodes.FirstOrDefault(n => n.RowHandle == rowHandle); }
        public TreeListNode GetNodeByVisibleIndex(int visibleIndex) { return AllNodes.ElementAtOrDefault(visibleIndex); }
        public int GetNodeVisibleIndex(TreeListNode node) { return VisibleIndexOf(node.RowHandle); }
        public TreeListNode GetNodeByContent(object content) { return AllNodes.FirstOrDefault(n => Equals(n.Content, content)); }
        public TreeListNode GetNodeByKeyValue(object key) { return AllNodes.FirstOrDefault(n => Equals(DataControlBase.ReadField(n.Content, KeyFieldName), key)); }
        public void ExpandAllNodes() { foreach (var n in Nodes) n.ExpandAll(); }
        public void CollapseAllNodes() { foreach (var n in Nodes) n.CollapseAll(); }
        public void ExpandNode(int rowHandle) { var n = GetNodeByRowHandle(rowHandle); if (n != null) n.IsExpanded = true; }
        public void CollapseNode(int rowHandle) { var n = GetNodeByRowHandle(rowHandle); if (n != null) n.IsExpanded = false; }
        public void CheckAllNodes() { foreach (var n in AllNodes) SetChecked(n, true); }
        public void UncheckAllNodes() { foreach (var n in AllNodes) SetChecked(n, false); }

        /// <summary>Sets a node's check state, and its children's when checking is recursive.</summary>
        public void SetChecked(TreeListNode node, bool? value)
        {
            if (node.IsChecked == value) return;
            node.IsChecked = value;
            NodeCheckStateChanged?.Invoke(this, new DevExpress.Xpf.Grid.TreeList.TreeListNodeEventArgs(node));
            if (AllowRecursiveNodeChecking && value.HasValue) foreach (var c in node.Nodes) SetChecked(c, value);
        }

        internal void RaiseCustomUnboundColumnData(GridColumnDataEventArgs e)
        {
            if (CustomUnboundColumnData == null) return;
            var node = GetNodeByRowHandle(DataControl.GetRowHandleByListIndex(e.ListSourceRowIndex)) ?? new TreeListNode(DataControl.GetRowByListIndex(e.ListSourceRowIndex));
            var te = new TreeListUnboundColumnDataEventArgs(e.Column, node, e.IsGetData, e.Value);
            CustomUnboundColumnData(this, te);
            e.Value = te.Value;
        }

        internal void RaiseCellValueChanged(DevExpress.Xpf.Grid.TreeList.TreeListCellValueChangedEventArgs e) { CellValueChanged?.Invoke(this, e); }
        internal void RaiseCustomSummary(TreeListCustomSummaryEventArgs e) { CustomSummary?.Invoke(this, e); }
    }

    public class GridDropEventArgs : RoutedEventArgs
    {
        public GridDropEventArgs(IList draggedRows) { DraggedRows = draggedRows; }
        public IList DraggedRows { get; private set; }
        public int TargetRowHandle { get; set; }
    }

    public class ListBoxDropEventArgs : RoutedEventArgs
    {
        public ListBoxDropEventArgs(IList draggedRows) { DraggedRows = draggedRows; }
        public IList DraggedRows { get; private set; }
    }

    /// <summary>Drag and drop of rows between controls: Drop hands the dragged rows to its handlers.</summary>
    public abstract class DragDropManagerBase
    {
        public DataTemplate DragElementTemplate { get; set; }
        public bool AllowDrag { get; set; }
        public bool AllowDrop { get; set; }
        public FrameworkElement AssociatedObject { get; private set; }
        /// <summary>
        /// Attach only stores the target, so no mouse drag starts here; rows reach the Drop
        /// handlers only through DropRows, while DevExpress handles the drag itself on the attached
        /// control.
        /// </summary>
        public void Attach(FrameworkElement target) { AssociatedObject = target; }
    }

    public class GridDragDropManager : DragDropManagerBase
    {
        public event EventHandler<GridDropEventArgs> Drop;
        public bool DropRows(IList rows) { if (!AllowDrop) return false; var e = new GridDropEventArgs(rows); Drop?.Invoke(this, e); return e.Handled; }
    }

    public class ListBoxDragDropManager : DragDropManagerBase
    {
        public event EventHandler<ListBoxDropEventArgs> Drop;
        public bool DropRows(IList rows) { if (!AllowDrop) return false; var e = new ListBoxDropEventArgs(rows); Drop?.Invoke(this, e); return e.Handled; }
    }

    public enum GridControlStringId { }
    public class GridControlLocalizer : DevExpress.Utils.Localization.XtraLocalizer<GridControlStringId> { }
}
