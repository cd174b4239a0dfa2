// Stand-in for the DevExpress.Xpf.LayoutControl namespace (DevExpress.Xpf.LayoutControl.v19.1): the layout
// control, its groups (plain, group box or tabs) and labelled items. Groups are panels that keep their
// children in order; nothing is arranged or drawn.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using DevExpress.Xpf.Core;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/layoutcontrol", "DevExpress.Xpf.LayoutControl")]
[assembly: XmlnsPrefix("http://schemas.devexpress.com/winfx/2008/xaml/layoutcontrol", "dxlc")]

namespace DevExpress.Xpf.LayoutControl
{
    public enum LayoutGroupView { Group, GroupBox, Tabs }
    public enum LayoutItemLabelPosition { Left, Top }
    public enum GroupScrollMode { None, Auto }
    public enum LayoutItemLabelsAlignment { Default, Local }

    /// <summary>A group of layout items and groups, laid side by side or one under the other.</summary>
    public class LayoutGroup : Panel
    {
        public static readonly DependencyProperty HeaderProperty = DependencyProperty.Register("Header", typeof(object), typeof(LayoutGroup), new PropertyMetadata(null));
        public object Header { get { return GetValue(HeaderProperty); } set { SetValue(HeaderProperty, value); } }
        /// <summary>
        /// Orientation and ItemSpace are only stored. The stub overrides no measure or arrange
        /// step, so it never places children side by side or one under the other, as DevExpress
        /// does.
        /// </summary>
        public Orientation Orientation { get; set; }
        public LayoutGroupView View { get; set; }
        public double ItemSpace { get; set; } = 4;
        public Thickness Padding { get; set; }
        public bool IsCollapsible { get; set; }
        public bool IsCollapsed { get; set; }
        public bool IsLocked { get; set; }
        public bool IsActuallyCollapsed { get { return IsCollapsible && IsCollapsed; } }
        public object SelectedTabChild { get; set; }
        public int SelectedTabIndex { get; set; }
        public GroupScrollMode GroupScrollMode { get; set; }
        public bool AllowSplitters { get; set; }
        public Style GroupBoxStyle { get; set; }
        public DataTemplate HeaderTemplate { get; set; }
        public LayoutItemLabelsAlignment ItemLabelsAlignment { get; set; }
        public object PaintStyleCollapse { get; set; }
        public object PaintStyleGroup { get; set; }
        public bool HasItems { get { return Children.Count > 0; } }
        public object Items { get { return Children; } }
    }

    /// <summary>The root of a layout.</summary>
    public class LayoutControl : LayoutGroup
    {
        public ScrollBars ScrollBars { get; set; }
        public bool AllowItemMoving { get; set; }
        public bool AllowItemSizing { get; set; }
        /// <summary>
        /// AllowItemMoving, AllowItemSizing and IsCustomization are only stored. DevExpress lets
        /// the user drag and resize items when they are on, but this stub has no such handling.
        /// </summary>
        public bool IsCustomization { get; set; }
        public bool ShowBorder { get; set; }
        public bool IsItemLabelsAlignDisabled { get; set; }
        public bool IsSpaceReservedForButtonCaptions { get; set; }
        public HorizontalAlignment HorizontalContentAlignment { get; set; }
        public VerticalAlignment VerticalContentAlignment { get; set; }
        public static readonly DependencyProperty AllowHorizontalSizingProperty = DependencyProperty.RegisterAttached("AllowHorizontalSizing", typeof(bool), typeof(LayoutControl), new PropertyMetadata(false));
        public static readonly DependencyProperty AllowVerticalSizingProperty = DependencyProperty.RegisterAttached("AllowVerticalSizing", typeof(bool), typeof(LayoutControl), new PropertyMetadata(false));
        public static bool GetAllowHorizontalSizing(DependencyObject d) { return (bool)d.GetValue(AllowHorizontalSizingProperty); }
        public static void SetAllowHorizontalSizing(DependencyObject d, bool value) { d.SetValue(AllowHorizontalSizingProperty, value); }
        public static bool GetAllowVerticalSizing(DependencyObject d) { return (bool)d.GetValue(AllowVerticalSizingProperty); }
        public static void SetAllowVerticalSizing(DependencyObject d, bool value) { d.SetValue(AllowVerticalSizingProperty, value); }
    }

    /// <summary>A labelled element of a layout.</summary>
    public class LayoutItem : ContentControl
    {
        public static readonly DependencyProperty LabelProperty = DependencyProperty.Register("Label", typeof(object), typeof(LayoutItem), new PropertyMetadata(null));
        /// <summary>
        /// The label is stored but never shown next to the content, as it is in DevExpress, because
        /// the stub gives the item no template of its own.
        /// </summary>
        public object Label { get { return GetValue(LabelProperty); } set { SetValue(LabelProperty, value); } }
        public LayoutItemLabelPosition LabelPosition { get; set; }
        public DataTemplate LabelTemplate { get; set; }
        public Style LabelStyle { get; set; }
        public HorizontalAlignment LabelHorizontalAlignment { get; set; }
        public double ElementSpace { get; set; }
        public bool AddColonToLabel { get; set; }
        public bool IsRequired { get; set; }
    }

    public class LayoutControlItem : LayoutItem
    {
        public bool ShowLabel { get; set; } = true;
    }

    public class GroupBox : HeaderedContentControl { }

    public enum TileSize { Small, Large }

    /// <summary>A panel of tiles; a tile with a group header begins a new group.</summary>
    public class TileLayoutControl : LayoutControl
    {
        public static readonly DependencyProperty GroupHeaderProperty = DependencyProperty.RegisterAttached("GroupHeader", typeof(object), typeof(TileLayoutControl), new PropertyMetadata(null));
        public static object GetGroupHeader(DependencyObject d) { return d.GetValue(GroupHeaderProperty); }
        public static void SetGroupHeader(DependencyObject d, object value) { d.SetValue(GroupHeaderProperty, value); }
    }
    public class Tile : HeaderedContentControl
    {
        public TileSize Size { get; set; }
        public System.Windows.Input.ICommand Command { get; set; }
        public object CommandParameter { get; set; }
        public event RoutedEventHandler Click;
        public void PerformClick() { Click?.Invoke(this, new RoutedEventArgs()); if (Command != null && Command.CanExecute(CommandParameter)) Command.Execute(CommandParameter); }
    }
    public class GroupPanel : ContentControl { }
    public class FlowLayoutControl : LayoutGroup
    {
        /// <summary>
        /// BreakFlowToFit is only stored, and no flow wrapping happens here.
        /// </summary>
        public bool BreakFlowToFit { get; set; } = true;
    }
    public class DockLayoutControl : LayoutGroup { }
}
