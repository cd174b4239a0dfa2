// Stand-in for the DevExpress.Xpf.Docking namespace (DevExpress.Xpf.Docking.v19.1): the dock layout manager,
// its panels, document panels and groups, and the controller that docks, activates, hides and closes them.
// The manager keeps the layout tree (groups hold their items, Parent leads back); nothing is drawn.
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Docking.Base;
using DevExpress.Xpf.Layout.Core;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/docking", "DevExpress.Xpf.Docking")]
[assembly: XmlnsPrefix("http://schemas.devexpress.com/winfx/2008/xaml/docking", "dxdo")]

namespace DevExpress.Xpf.Docking
{
    public enum AutoHideMode { Default, Inline, Overlay, Minimized }
    public enum ImageLocation { Default, BeforeText, AfterText, Right }
    public enum ClosingBehavior { Default, HideToClosedPanelsCollection, ImmediatelyRemove }
    public enum ClosePageButtonShowMode { Default, InActiveTabPageHeader, InAllTabPageHeaders, InActiveTabPageAndTabControlHeader, InAllTabPagesAndTabControlHeader, InTabControlHeader, NoWhere }
    public enum MDIStyle { Default, Tabbed, MDI }
    public enum FloatingMode { Window, Desktop, Adorner }
    public enum CaptionAlignMode { Default, AlignInGroup, AutoSize, Custom }

    /// <summary>An item of the dock layout: caption, size in its group, and what the user may do with it.</summary>
    public class BaseLayoutItem : HeaderedContentControl
    {
        public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register("Caption", typeof(object), typeof(BaseLayoutItem), new PropertyMetadata(null));
        public object Caption { get { return GetValue(CaptionProperty); } set { SetValue(CaptionProperty, value); } }
        public ImageSource CaptionImage { get; set; }
        public DataTemplate CaptionTemplate { get; set; }
        public ImageLocation CaptionImageLocation { get; set; }
        /// <summary>
        /// Only Caption is a dependency property here; in DevExpress, ShowCaption, AllowClose and
        /// the other options are dependency properties too, so a XAML binding to one of them fails
        /// in this stub.
        /// </summary>
        public bool ShowCaption { get; set; } = true;
        public bool ShowBorder { get; set; } = true;
        public bool ShowCloseButton { get; set; } = true;
        public bool ShowExpandButton { get; set; }
        public bool ShowInDocumentSelector { get; set; } = true;
        public bool AllowClose { get; set; } = true;
        public bool AllowDrag { get; set; } = true;
        public bool AllowFloat { get; set; } = true;
        public bool AllowHide { get; set; } = true;
        public bool AllowMove { get; set; } = true;
        public bool AllowRestore { get; set; } = true;
        public bool AllowMaximize { get; set; } = true;
        public bool AllowDock { get; set; } = true;
        public bool FloatOnDoubleClick { get; set; } = true;
        public bool AllowContextMenu { get; set; } = true;
        public bool AllowSizing { get; set; } = true;
        public bool ShowCaptionImage { get; set; } = true;
        public Visibility CaptionVisibility { get; set; }
        public ClosingBehavior ClosingBehavior { get; set; }
        public GridLength ItemWidth { get; set; } = new GridLength(1, GridUnitType.Star);
        public GridLength ItemHeight { get; set; } = new GridLength(1, GridUnitType.Star);
        bool isActive;
        /// <summary>Setting it True activates the item through its manager's DockController.</summary>
        public bool IsActive
        {
            get { return isActive; }
            set { isActive = value; if (value && Manager != null) Manager.DockController.Activate(this); }
        }
        public bool IsClosed { get; internal set; }
        public bool IsHidden { get; internal set; }
        public bool IsAutoHidden { get { return Parent is AutoHideGroup; } }
        public bool IsFloating { get { return Parent is FloatGroup; } }
        public DockLayoutManager Manager { get; internal set; }
        /// <summary>The group that holds the item; Nothing once it is closed.</summary>
        public new LayoutGroup Parent { get; internal set; }
    }

    public class ContentItem : BaseLayoutItem { }

    /// <summary>A panel of the layout; HeaderItems are bar items shown in its header.</summary>
    public class LayoutPanel : ContentItem
    {
        readonly ObservableCollection<object> headerItems = new ObservableCollection<object>();
        public ObservableCollection<object> HeaderItems { get { return headerItems; } }
        public AutoHideMode AutoHideMode { get; set; }
        public bool IsDocumentHost { get; set; }
        public Orientation Orientation { get; set; }
        public double AutoHideExpandState { get; set; }
    }

    public class DocumentPanel : LayoutPanel
    {
        public Point MDILocation { get; set; }
        public Size MDISize { get; set; }
    }

    public class LayoutControlItem : ContentItem { }

    public class BaseLayoutItemCollection : ObservableCollection<BaseLayoutItem> { }

    /// <summary>A group of items, side by side or one under the other; Items keeps their order.</summary>
    [ContentProperty("Items")]
    public class LayoutGroup : BaseLayoutItem
    {
        readonly BaseLayoutItemCollection items = new BaseLayoutItemCollection();
        BaseLayoutItem selectedItem;

        public LayoutGroup() { items.CollectionChanged += OnItemsChanged; }

        void OnItemsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.OldItems != null) foreach (BaseLayoutItem i in e.OldItems) if (i.Parent == this) i.Parent = null;
            if (e.NewItems != null) foreach (BaseLayoutItem i in e.NewItems)
                {
                    if (i.Parent != null && i.Parent != this) i.Parent.Items.Remove(i);
                    i.Parent = this; i.IsClosed = false; i.Manager = Manager;
                }
            if (selectedItem != null && !items.Contains(selectedItem)) SelectedItem = items.FirstOrDefault();
        }

        public BaseLayoutItemCollection Items { get { return items; } }
        public Orientation Orientation { get; set; }
        public bool DestroyOnClosingChildren { get; set; } = true;
        public bool IsDocumentHostGroup { get; set; }
        public bool AllowSplitters { get; set; } = true;
        public int SelectedTabIndex { get { return items.IndexOf(SelectedItem); } set { SelectedItem = value >= 0 && value < items.Count ? items[value] : null; } }
        public BaseLayoutItem SelectedItem
        {
            get { return selectedItem; }
            set
            {
                var old = selectedItem; selectedItem = value;
                if (old != value) SelectedItemChanged?.Invoke(this, new SelectedItemChangedEventArgs(value, old));
            }
        }
        public event SelectedItemChangedEventHandler SelectedItemChanged;

        public void Add(BaseLayoutItem item) { items.Add(item); }
        public void Insert(int index, BaseLayoutItem item) { items.Insert(Math.Min(index, items.Count), item); }
        public bool Remove(BaseLayoutItem item) { return items.Remove(item); }
        public void AddRange(params BaseLayoutItem[] list) { foreach (var i in list) items.Add(i); }
    }

    public class DocumentGroup : LayoutGroup
    {
        public ClosePageButtonShowMode ClosePageButtonShowMode { get; set; }
        public MDIStyle MDIStyle { get; set; }
        public CaptionAlignMode CaptionAlignMode { get; set; }
        public bool ShowTabForSinglePage { get; set; } = true;
        public TabHeaderLayoutType TabHeaderLayoutType { get; set; }
    }

    public class TabbedGroup : LayoutGroup { }

    public class AutoHideGroup : LayoutGroup
    {
        public Dock DockType { get; set; }
    }

    public class FloatGroup : LayoutGroup
    {
        public Point FloatLocation { get; set; }
        public Size FloatSize { get; set; }
    }

    /// <summary>What the layout manager does to its items on request.</summary>
    public interface IDockController
    {
        void Activate(BaseLayoutItem item);
        bool Close(BaseLayoutItem item);
        bool Dock(BaseLayoutItem item);
        bool Dock(BaseLayoutItem item, BaseLayoutItem target, DockType type);
        FloatGroup Float(BaseLayoutItem item);
        bool Hide(BaseLayoutItem item);
        bool Restore(BaseLayoutItem item);
        LayoutPanel AddPanel(Point floatLocation, Size floatSize);
        DocumentPanel AddDocumentPanel(DocumentGroup group);
        bool RemovePanel(LayoutPanel panel);
    }

    /// <summary>Holds the layout: the root group, auto-hidden, floating and closed items; raises the item events.</summary>
    [ContentProperty("LayoutRoot")]
    public class DockLayoutManager : Control
    {
        readonly ObservableCollection<AutoHideGroup> autoHideGroups = new ObservableCollection<AutoHideGroup>();
        readonly ObservableCollection<FloatGroup> floatGroups = new ObservableCollection<FloatGroup>();
        readonly ObservableCollection<LayoutPanel> closedPanels = new ObservableCollection<LayoutPanel>();
        LayoutGroup root;

        public DockLayoutManager()
        {
            DockController = new Controller(this);
            autoHideGroups.CollectionChanged += OnGroupsChanged;
            floatGroups.CollectionChanged += OnGroupsChanged;
        }

        void OnGroupsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null) foreach (LayoutGroup g in e.NewItems) g.Manager = this;
        }

        public LayoutGroup LayoutRoot { get { return root; } set { root = value; if (value != null) value.Manager = this; } }
        public ObservableCollection<AutoHideGroup> AutoHideGroups { get { return autoHideGroups; } }
        public ObservableCollection<FloatGroup> FloatGroups { get { return floatGroups; } }
        public ObservableCollection<LayoutPanel> ClosedPanels { get { return closedPanels; } }
        public IDockController DockController { get; private set; }
        public BaseLayoutItem ActiveDockItem { get; private set; }
        public ClosingBehavior ClosingBehavior { get; set; }
        public FloatingMode FloatingMode { get; set; }
        public bool AllowCustomization { get; set; } = true;
        public bool ShowInvisibleItems { get; set; }
        public bool AutoHideExpandMode { get; set; }

        public event DockItemCancelEventHandler DockItemClosing;
        public event DockItemEventHandler DockItemClosed;
        public event DockItemEventHandler DockItemHidden;
        public event DockItemCancelEventHandler DockItemActivating;
        public event DockItemEventHandler DockItemActivated;
        public event ShowingMenuEventHandler ShowingMenu;
        public event BarMergeEventHandler Merge;
        public event BarMergeEventHandler UnMerge;

        public void Activate(BaseLayoutItem item) { DockController.Activate(item); }

        /// <summary>Raises ShowingMenu for an item's menu.</summary>
        public ShowingMenuEventArgs RaiseShowingMenu(BaseLayoutItem item) { var e = new ShowingMenuEventArgs(item); ShowingMenu?.Invoke(this, e); return e; }
        public void RaiseMerge(object child, bool merge)
        {
            var e = new BarMergeEventArgs(child);
            if (merge) Merge?.Invoke(this, e); else UnMerge?.Invoke(this, e);
        }

        sealed class Controller : IDockController
        {
            readonly DockLayoutManager m;
            public Controller(DockLayoutManager m) { this.m = m; }

            public void Activate(BaseLayoutItem item)
            {
                if (item == null || item == m.ActiveDockItem) return;
                var e = new ItemCancelEventArgs(item);
                m.DockItemActivating?.Invoke(item, e);
                if (e.Cancel) return;
                if (m.ActiveDockItem != null) m.ActiveDockItem.IsActive = false;
                m.ActiveDockItem = item; item.IsActive = true;
                if (item.Parent != null) item.Parent.SelectedItem = item;
                m.DockItemActivated?.Invoke(item, new ItemEventArgs(item));
            }

            /// <summary>Closes the item unless a DockItemClosing handler cancels; a closed panel goes to ClosedPanels.</summary>
            public bool Close(BaseLayoutItem item)
            {
                if (item == null) return false;
                var e = new ItemCancelEventArgs(item);
                m.DockItemClosing?.Invoke(item, e);
                if (e.Cancel) return false;
                if (item.Parent != null) item.Parent.Items.Remove(item);
                item.IsClosed = true;
                if (item == m.ActiveDockItem) { m.ActiveDockItem = null; item.IsActive = false; }
                var panel = item as LayoutPanel;
                if (panel != null && m.ClosingBehavior != ClosingBehavior.ImmediatelyRemove && item.ClosingBehavior != ClosingBehavior.ImmediatelyRemove && !m.closedPanels.Contains(panel))
                    m.closedPanels.Add(panel);
                m.DockItemClosed?.Invoke(item, new ItemEventArgs(item));
                return true;
            }

            public bool Dock(BaseLayoutItem item) { return Restore(item); }

            /// <summary>Puts the item in the target group, or in the group of the target item (Fill) or beside it.</summary>
            public bool Dock(BaseLayoutItem item, BaseLayoutItem target, DockType type)
            {
                if (item == null || target == null || item == target) return false;
                var group = target as LayoutGroup;
                if (group == null || type != DockType.Fill && !(target is AutoHideGroup))
                {
                    group = target.Parent;
                    if (group == null) return false;
                    if (item.Parent != null) item.Parent.Items.Remove(item);
                    int at = group.Items.IndexOf(target);
                    group.Insert(type == DockType.Left || type == DockType.Top ? at : at + 1, item);
                }
                else
                {
                    if (item.Parent != null) item.Parent.Items.Remove(item);
                    group.Add(item);
                }
                var p = item as LayoutPanel;
                if (p != null) m.closedPanels.Remove(p);
                item.IsHidden = false;
                return true;
            }

            public FloatGroup Float(BaseLayoutItem item)
            {
                var g = new FloatGroup();
                m.floatGroups.Add(g);
                if (item.Parent != null) item.Parent.Items.Remove(item);
                g.Add(item);
                return g;
            }

            public bool Hide(BaseLayoutItem item)
            {
                var g = m.autoHideGroups.FirstOrDefault();
                if (g == null) { g = new AutoHideGroup(); m.autoHideGroups.Add(g); }
                if (item.Parent != null) item.Parent.Items.Remove(item);
                g.Add(item);
                item.IsHidden = true;
                m.DockItemHidden?.Invoke(item, new ItemEventArgs(item));
                return true;
            }

            /// <summary>
            /// This stub always appends the item at the end of LayoutRoot. It keeps no record of
            /// where the item was before it was closed, hidden or floated.
            /// </summary>
            public bool Restore(BaseLayoutItem item)
            {
                if (m.LayoutRoot == null) return false;
                if (item.Parent != null) item.Parent.Items.Remove(item);
                m.LayoutRoot.Add(item);
                var p = item as LayoutPanel;
                if (p != null) m.closedPanels.Remove(p);
                item.IsHidden = false;
                return true;
            }

            public LayoutPanel AddPanel(Point floatLocation, Size floatSize)
            {
                var p = new LayoutPanel();
                var g = Float(p); g.FloatLocation = floatLocation; g.FloatSize = floatSize;
                return p;
            }

            public DocumentPanel AddDocumentPanel(DocumentGroup group) { var p = new DocumentPanel(); group.Add(p); return p; }

            public bool RemovePanel(LayoutPanel panel)
            {
                if (panel.Parent != null) panel.Parent.Items.Remove(panel);
                return m.closedPanels.Remove(panel) || true;
            }
        }
    }
}
