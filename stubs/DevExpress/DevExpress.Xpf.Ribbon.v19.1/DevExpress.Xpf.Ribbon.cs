// Stand-in for the DevExpress.Xpf.Ribbon namespace (DevExpress.Xpf.Ribbon.v19.1): the ribbon with its page
// categories, pages and groups, quick access toolbar, application menu, status bar and ribbon window.
// The parts keep what is put in them; nothing is drawn.
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Core;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/ribbon", "DevExpress.Xpf.Ribbon")]
[assembly: XmlnsPrefix("http://schemas.devexpress.com/winfx/2008/xaml/ribbon", "dxr")]

namespace DevExpress.Xpf.Ribbon
{
    public enum RibbonStyle { Office2007, Office2010, TabletOffice, OfficeSlim, Office2019 }
    public enum RibbonQuickAccessToolbarShowMode { Default, ShowAbove, ShowBelow, Hide }
    public enum RibbonHeaderVisibility { Visible, Collapsed }
    public enum SelectedPageOnMerging { BasedOnActivePanel, ParentSelectedPage, SelectedPage }
    public enum RibbonControlStringId { AddToQuickAccessToolbar, RemoveFromQuickAccessToolbar, TopQuickAccessToolbar, BottomQuickAccessToolbar, MinimizeRibbon, TransformGroup, TransformGroupBottom }

    public class RibbonControlLocalizer : DevExpress.Utils.Localization.XtraLocalizer<RibbonControlStringId> { }

    public delegate void RibbonPopupMenuShowingEventHandler(object sender, RibbonPopupMenuShowingEventArgs e);

    /// <summary>The ribbon's context menu about to open on a link.</summary>
    public class RibbonPopupMenuShowingEventArgs : RoutedEventArgs
    {
        public RibbonPopupMenuShowingEventArgs(PopupMenu menu, BarItemLinkBase link) { Menu = menu; Link = link; }
        public PopupMenu Menu { get; private set; }
        public BarItemLinkBase Link { get; private set; }
        public bool Cancel { get; set; }
    }

    public class RibbonPageGroupCollection : ObservableCollection<RibbonPageGroup> { }
    public class RibbonPageCollection : ObservableCollection<RibbonPage> { }
    public class RibbonPageCategoryCollection : ObservableCollection<RibbonPageCategoryBase> { }

    /// <summary>A group of a ribbon page: item links under a caption.</summary>
    [ContentProperty("ItemLinks")]
    public class RibbonPageGroup : FrameworkContentElement
    {
        readonly BarItemLinkCollection links = new BarItemLinkCollection();
        readonly ObservableCollection<IBarItem> items = new ObservableCollection<IBarItem>();
        public BarItemLinkCollection ItemLinks { get { return links; } }
        public ObservableCollection<IBarItem> Items { get { return items; } }
        public string Caption { get; set; }
        public bool IsVisible { get; set; } = true;
        public bool AllowCollapse { get; set; } = true;
        public bool ShowCaptionButton { get; set; }
        public ImageSource Glyph { get; set; }
        public ImageSource SmallGlyph { get; set; }
        public int MergeOrder { get; set; }
        public BarItemMergeType MergeType { get; set; }
        /// <summary>
        /// Groups never makes its page the logical parent of a group here, so Page gives null for a
        /// group added through RibbonPage.Groups. In DevExpress, a group reports the page it
        /// belongs to.
        /// </summary>
        public RibbonPage Page { get { return Parent as RibbonPage; } }
    }

    /// <summary>A page of the ribbon: its groups.</summary>
    [ContentProperty("Groups")]
    public class RibbonPage : FrameworkContentElement
    {
        public static readonly DependencyProperty IsVisibleProperty = DependencyProperty.Register("IsVisible", typeof(bool), typeof(RibbonPage), new PropertyMetadata(true));
        public DataTemplate CaptionTemplate { get; set; }
        readonly RibbonPageGroupCollection groups = new RibbonPageGroupCollection();
        public RibbonPageGroupCollection Groups { get { return groups; } }
        public object Caption { get; set; }
        public bool IsSelected { get; set; }
        public bool IsVisible { get { return (bool)GetValue(IsVisibleProperty); } set { SetValue(IsVisibleProperty, value); } }
        public int MergeOrder { get; set; }
        public BarItemMergeType MergeType { get; set; }
    }

    [ContentProperty("Pages")]
    public class RibbonPageCategoryBase : FrameworkContentElement
    {
        readonly RibbonPageCollection pages = new RibbonPageCollection();
        public RibbonPageCollection Pages { get { return pages; } }
        public object Caption { get; set; }
        public bool IsVisible { get; set; } = true;
        public Color Color { get; set; }
    }

    public class RibbonDefaultPageCategory : RibbonPageCategoryBase { }
    public class RibbonPageCategory : RibbonPageCategoryBase { }

    /// <summary>The ribbon. Pages put straight in it go to its default category, bar items to its Items.</summary>
    [ContentProperty("Content")]
    public class RibbonControl : Control
    {
        public static readonly DependencyProperty StatusBarProperty = DependencyProperty.Register("StatusBar", typeof(object), typeof(RibbonControl), new PropertyMetadata(null));
        readonly RibbonPageCategoryCollection categories = new RibbonPageCategoryCollection();
        readonly ObservableCollection<object> content = new ObservableCollection<object>();
        readonly BarItemCollection items = new BarItemCollection();
        readonly BarItemLinkCollection toolbarLinks = new BarItemLinkCollection();
        readonly BarItemLinkCollection pageHeaderLinks = new BarItemLinkCollection();
        RibbonPage selectedPage;

        public RibbonControl() { content.CollectionChanged += OnContentChanged; }

        void OnContentChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems == null) return;
            foreach (var o in e.NewItems)
            {
                if (o is RibbonPageCategoryBase) categories.Add((RibbonPageCategoryBase)o);
                else if (o is RibbonPage) DefaultPageCategory.Pages.Add((RibbonPage)o);
                else if (o is BarItem) items.Add((BarItem)o);
            }
        }

        public ObservableCollection<object> Content { get { return content; } }
        public RibbonPageCategoryCollection Categories { get { return categories; } }
        public RibbonPageCategoryCollection PageCategories { get { return categories; } }
        public BarItemCollection Items { get { return items; } }
        public BarItemLinkCollection ToolbarItemLinks { get { return toolbarLinks; } }
        public BarItemLinkCollection PageHeaderItemLinks { get { return pageHeaderLinks; } }
        public object StatusBar { get { return GetValue(StatusBarProperty); } set { SetValue(StatusBarProperty, value); } }
        public object ApplicationMenu { get; set; }
        public RibbonStyle RibbonStyle { get; set; }
        public RibbonQuickAccessToolbarShowMode ToolbarShowMode { get; set; }
        public SelectedPageOnMerging SelectedPageOnMerging { get; set; }
        public bool IsMinimized { get; set; }
        public bool AllowCustomization { get; set; } = true;
        public bool ShowApplicationButton { get; set; } = true;
        public RibbonHeaderVisibility RibbonHeaderVisibility { get; set; }
        public bool IsMerged { get { return merged.Count > 0; } }
        readonly System.Collections.Generic.List<RibbonControl> merged = new System.Collections.Generic.List<RibbonControl>();
        public RibbonPageCategoryCollection ActualCategories { get { return categories; } }

        /// <summary>Takes in another ribbon's pages (as a child) until UnMerge.</summary>
        public void Merge(RibbonControl child) { if (child != null && !merged.Contains(child)) merged.Add(child); }
        public void UnMerge(RibbonControl child) { merged.Remove(child); }
        public void UnMerge() { merged.Clear(); }
        public bool IsMergedChild(RibbonControl child) { return merged.Contains(child); }

        /// <summary>The default category, made when a page is put straight in the ribbon.</summary>
        public RibbonDefaultPageCategory DefaultPageCategory
        {
            get
            {
                var c = categories.OfType<RibbonDefaultPageCategory>().FirstOrDefault();
                if (c == null) { c = new RibbonDefaultPageCategory(); categories.Insert(0, c); }
                return c;
            }
        }

        public RibbonPage SelectedPage
        {
            get { return selectedPage ?? categories.SelectMany(c => c.Pages).FirstOrDefault(p => p.IsVisible); }
            set
            {
                if (selectedPage != null) selectedPage.IsSelected = false;
                selectedPage = value;
                if (value != null) value.IsSelected = true;
                SelectedPageChanged?.Invoke(this, new RoutedEventArgs());
            }
        }

        public event RoutedEventHandler SelectedPageChanged;
        public event RibbonPopupMenuShowingEventHandler RibbonPopupMenuShowing;

        /// <summary>Raises RibbonPopupMenuShowing for a link's menu; false when a handler cancels it.</summary>
        public bool ShowPopupMenu(PopupMenu menu, BarItemLinkBase link)
        {
            var e = new RibbonPopupMenuShowingEventArgs(menu, link);
            RibbonPopupMenuShowing?.Invoke(this, e);
            return !e.Cancel;
        }
    }

    /// <summary>The ribbon's application menu: item links and a right pane.</summary>
    public class ApplicationMenu : PopupMenu
    {
        public double RightPaneWidth { get; set; }
        public object RightPaneContent { get; set; }
        public object BottomPaneContent { get; set; }
        public bool ShowRightPane { get; set; }
    }

    [ContentProperty("Items")]
    public class BackstageViewControl : Control
    {
        readonly ObservableCollection<object> items = new ObservableCollection<object>();
        public ObservableCollection<object> Items { get { return items; } }
        public double CustomizePopupOpacity { get; set; } = 1;
        public object SelectedTab { get; set; }
    }

    public class BackstageTabItem : HeaderedContentControl { }
    public class BackstageButtonItem : ContentControl { }

    /// <summary>Status bar of a ribbon: links on its left and right.</summary>
    [ContentProperty("LeftItemLinks")]
    public class RibbonStatusBarControl : Control
    {
        readonly BarItemLinkCollection left = new BarItemLinkCollection();
        readonly BarItemLinkCollection right = new BarItemLinkCollection();
        public BarItemLinkCollection LeftItemLinks { get { return left; } }
        public BarItemLinkCollection RightItemLinks { get { return right; } }
        public RibbonControl RibbonControl { get; set; }
        public bool IsSizeGripVisible { get; set; }
    }

    public class DXRibbonWindow : DXWindow
    {
        public RibbonControl Ribbon { get; set; }
        public bool DisplayShowModeSelector { get; set; }
    }

    /// <summary>A ribbon item that shows a gallery in the ribbon and another in its drop-down.</summary>
    public class RibbonGalleryBarItem : BarItem
    {
        public static readonly DependencyProperty GalleryProperty = DependencyProperty.Register("Gallery", typeof(Gallery), typeof(RibbonGalleryBarItem),
            new PropertyMetadata(null, (d, e) => ((RibbonGalleryBarItem)d).OnGalleryChanged((Gallery)e.OldValue)));
        public static readonly DependencyProperty DropDownGalleryProperty = DependencyProperty.Register("DropDownGallery", typeof(Gallery), typeof(RibbonGalleryBarItem),
            new PropertyMetadata(null, (d, e) => ((RibbonGalleryBarItem)d).OnDropDownGalleryChanged((Gallery)e.OldValue)));
        public RibbonGalleryBarItem() { Loaded += OnLoaded; Unloaded += OnUnloaded; }
        public Gallery Gallery { get { return (Gallery)GetValue(GalleryProperty); } set { SetValue(GalleryProperty, value); } }
        public Gallery DropDownGallery { get { return (Gallery)GetValue(DropDownGalleryProperty); } set { SetValue(DropDownGalleryProperty, value); } }
        protected virtual void OnGalleryChanged(Gallery oldValue) { }
        protected virtual void OnDropDownGalleryChanged(Gallery oldValue) { }
        protected virtual void OnLoaded(object sender, RoutedEventArgs e) { }
        protected virtual void OnUnloaded(object sender, RoutedEventArgs e) { }
        protected override BarItemLink CreateLinkCore() { return new RibbonGalleryBarItemLink(); }
    }
    public class RibbonGalleryBarItemLink : BarItemLink { }
    public class RibbonGalleryBarItemLinkControl : Control, IBarItemLinkControl
    {
        public BarItemLinkBase Link { get; set; }
    }
}
