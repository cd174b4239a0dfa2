// Stand-in for the DevExpress.Xpf.Bars namespace (DevExpress.Xpf.Core.v19.1): bar items (buttons, check items,
// static text, sub menus, edit items), the links that place them, bars, the bar manager and popup menus.
// An item keeps its caption, glyph and command; PerformClick raises ItemClick and runs the command. Nothing is drawn.
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using DevExpress.Xpf.Editors.Settings;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/bars", "DevExpress.Xpf.Bars")]
[assembly: XmlnsPrefix("http://schemas.devexpress.com/winfx/2008/xaml/bars", "dxb")]

namespace DevExpress.Xpf.Bars
{
    public enum GlyphSize { Default, Small, Large, Custom }
    public enum RibbonItemStyles { Default, Large, SmallWithText, SmallWithoutText, All }
    public enum BarItemMergeType { Default, Add, Replace, MergeItems, Remove }
    public enum BarItemAutoSizeMode { None, Content, Fill }
    public enum BarContainerType { None, Top, Bottom, Left, Right, Floating }
    public enum ContextMenuOpenReason { None, Mouse, Keyboard }
    public enum ItemClickMode { Click, CanExecute }

    public interface IBarItem { string Name { get; } }

    public delegate void ItemClickEventHandler(object sender, ItemClickEventArgs e);

    public class ItemClickEventArgs : RoutedEventArgs
    {
        public ItemClickEventArgs(BarItem item, BarItemLink link) { Item = item; Link = link; }
        public BarItem Item { get; private set; }
        public BarItemLink Link { get; private set; }
    }

    /// <summary>A command-like element of bars, ribbons and menus.</summary>
    [ContentProperty("Content")]
    public class BarItem : FrameworkContentElement, IBarItem
    {
        public static readonly DependencyProperty CommandProperty = DependencyProperty.Register("Command", typeof(ICommand), typeof(BarItem), new PropertyMetadata(null));
        public static readonly DependencyProperty CommandParameterProperty = DependencyProperty.Register("CommandParameter", typeof(object), typeof(BarItem), new PropertyMetadata(null));
        public static readonly DependencyProperty ContentProperty = DependencyProperty.Register("Content", typeof(object), typeof(BarItem), new PropertyMetadata(null));
        public static readonly DependencyProperty IsVisibleProperty = DependencyProperty.Register("IsVisible", typeof(bool), typeof(BarItem), new PropertyMetadata(true));
        public static readonly DependencyProperty GlyphProperty = DependencyProperty.Register("Glyph", typeof(ImageSource), typeof(BarItem), new PropertyMetadata(null));
        public static readonly DependencyProperty LargeGlyphProperty = DependencyProperty.Register("LargeGlyph", typeof(ImageSource), typeof(BarItem), new PropertyMetadata(null));

        public ICommand Command { get { return (ICommand)GetValue(CommandProperty); } set { SetValue(CommandProperty, value); } }
        public object CommandParameter { get { return GetValue(CommandParameterProperty); } set { SetValue(CommandParameterProperty, value); } }
        public object Content { get { return GetValue(ContentProperty); } set { SetValue(ContentProperty, value); } }
        public bool IsVisible { get { return (bool)GetValue(IsVisibleProperty); } set { SetValue(IsVisibleProperty, value); } }
        public ImageSource Glyph { get { return (ImageSource)GetValue(GlyphProperty); } set { SetValue(GlyphProperty, value); } }
        public ImageSource LargeGlyph { get { return (ImageSource)GetValue(LargeGlyphProperty); } set { SetValue(LargeGlyphProperty, value); } }
        public DataTemplate ContentTemplate { get; set; }
        public string CategoryName { get; set; }
        public ImageSource SmallGlyph { get; set; }
        public GlyphSize GlyphSize { get; set; }
        public GlyphSize LargeGlyphSize { get; set; }
        public object Hint { get; set; }
        public object SuperTip { get; set; }
        public object Description { get; set; }
        public KeyGesture KeyGesture { get; set; }
        public RibbonItemStyles RibbonStyle { get; set; }
        public BarItemMergeType MergeType { get; set; }
        public int MergeOrder { get; set; }
        public double ButtonGroupsWidth { get; set; }
        public ItemClickMode ItemClickMode { get; set; }
        public object Category { get; set; }
        public BarItemDisplayMode BarItemDisplayMode { get; set; }

        public event ItemClickEventHandler ItemClick;

        /// <summary>A new link that places this item in a bar, group or menu.</summary>
        public BarItemLink CreateLink() { var link = CreateLinkCore(); link.Item = this; return link; }
        protected virtual BarItemLink CreateLinkCore() { return new BarItemLink(); }

        /// <summary>Clicks the item: its handlers run, then its command if it can execute.</summary>
        public virtual void PerformClick()
        {
            if (!IsEnabled) return;
            ItemClick?.Invoke(this, new ItemClickEventArgs(this, null));
            var cmd = Command;
            if (cmd != null && cmd.CanExecute(CommandParameter)) cmd.Execute(CommandParameter);
        }
    }

    public enum BarItemDisplayMode { Default, Content, ContentAndGlyph }

    public class BarButtonItem : BarItem
    {
        protected override BarItemLink CreateLinkCore() { return new BarButtonItemLink(); }
        public bool AllowGlyphTheming { get; set; }
        public DataTemplate GlyphTemplate { get; set; }
    }

    public class BarCheckItem : BarItem
    {
        public static readonly DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool?), typeof(BarCheckItem),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((BarCheckItem)d).OnIsCheckedChanged()));
        public bool? IsChecked { get { return (bool?)GetValue(IsCheckedProperty); } set { SetValue(IsCheckedProperty, value); } }
        public bool IsThreeState { get; set; }
        protected override BarItemLink CreateLinkCore() { return new BarCheckItemLink(); }
        public object GroupIndex { get; set; }
        public event ItemClickEventHandler CheckedChanged;
        void OnIsCheckedChanged() { CheckedChanged?.Invoke(this, new ItemClickEventArgs(this, null)); }
        public override void PerformClick() { IsChecked = !(IsChecked ?? false); base.PerformClick(); }
    }

    public class BarStaticItem : BarItem
    {
        public bool ShowBorder { get; set; } = true;
        protected override BarItemLink CreateLinkCore() { return new BarStaticItemLink(); }
        public BarItemAutoSizeMode AutoSizeMode { get; set; }
        public HorizontalAlignment ContentAlignment { get; set; }
        public event ItemClickEventHandler ItemDoubleClick;
        public void PerformDoubleClick() { ItemDoubleClick?.Invoke(this, new ItemClickEventArgs(this, null)); }
        public double ItemMinWidth { get; set; }
        public double ItemWidth { get; set; }
    }

    public class BarItemCollection : ObservableCollection<BarItem> { }
    /// <summary>Links of a bar, group or menu; adding an item adds a new link to it.</summary>
    public class BarItemLinkCollection : ObservableCollection<BarItemLinkBase>
    {
        public BarItemLink Add(BarItem item) { var link = item.CreateLink(); Add(link); return link; }
        public BarItemLink Insert(int index, BarItem item) { var link = item.CreateLink(); Insert(index, link); return link; }
    }

    /// <summary>A sub menu: its items and item links.</summary>
    [ContentProperty("Items")]
    public class BarSubItem : BarItem
    {
        readonly ObservableCollection<IBarItem> items = new ObservableCollection<IBarItem>();
        readonly BarItemLinkCollection links = new BarItemLinkCollection();
        public ObservableCollection<IBarItem> Items { get { return items; } }
        public BarItemLinkCollection ItemLinks { get { return links; } }
        public BarItemLinkCollection Links { get { return links; } }
        protected override BarItemLink CreateLinkCore() { return new BarSubItemLink(); }
        /// <summary>
        /// Popup and CloseUp are never raised in this stub, because no sub menu is ever opened or
        /// closed here; the library raises them as the sub menu opens and closes.
        /// </summary>
        public event RoutedEventHandler Popup;
        public event RoutedEventHandler CloseUp;
    }

    public class BarEditItem : BarItem
    {
        public static readonly DependencyProperty EditValueProperty = DependencyProperty.Register("EditValue", typeof(object), typeof(BarEditItem),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((BarEditItem)d).EditValueChanged?.Invoke(d, new RoutedEventArgs())));
        public object EditValue { get { return GetValue(EditValueProperty); } set { SetValue(EditValueProperty, value); } }
        public BaseEditSettings EditSettings { get; set; }
        public double EditWidth { get; set; }
        public double EditHeight { get; set; }
        protected override BarItemLink CreateLinkCore() { return new BarEditItemLink(); }
        public event RoutedEventHandler EditValueChanged;
    }

    /// <summary>A place of an item in a bar, ribbon group or menu; names the item by BarItemName.</summary>
    public class BarItemLinkBase : FrameworkContentElement, IBarItem
    {
        BarItem item;
        public string BarItemName { get; set; }
        public BarItem Item { get { return item; } set { item = value; if (value != null && string.IsNullOrEmpty(BarItemName)) BarItemName = value.Name; } }
        public bool IsVisible { get; set; } = true;
        public int MergeOrder { get; set; }
        public BarItemMergeType MergeType { get; set; }
        public VerticalAlignment VerticalAlignment { get; set; }
        public HorizontalAlignment HorizontalAlignment { get; set; }
    }

    public class BarItemLink : BarItemLinkBase
    {
        public BarItemLink() { }
        public BarItemLink(BarItem item) { Item = item; }
        public bool UseSeparator { get; set; }
        public RibbonItemStyles RibbonStyle { get; set; }
        public double Width { get; set; } = double.NaN;
        public double MinWidth { get; set; }
        public double MaxWidth { get; set; } = double.PositiveInfinity;
    }

    public class BarButtonItemLink : BarItemLink { }
    public class BarCheckItemLink : BarItemLink { }
    public class BarStaticItemLink : BarItemLink { }
    public class BarEditItemLink : BarItemLink { }
    public class BarSubItemLink : BarItemLink { }
    public class BarItemLinkSeparator : BarItemLink { }
    public class BarItemSeparator : BarItem { }

    public class BarDockInfo
    {
        public BarContainerType ContainerType { get; set; }
        public int Row { get; set; }
        public int Column { get; set; }
    }

    /// <summary>A toolbar, main menu or status bar: its item links.</summary>
    [ContentProperty("ItemLinks")]
    public class Bar : FrameworkContentElement
    {
        readonly BarItemLinkCollection links = new BarItemLinkCollection();
        public BarItemLinkCollection ItemLinks { get { return links; } }
        public BarDockInfo DockInfo { get; set; } = new BarDockInfo();
        public string Caption { get; set; }
        public bool IsMainMenu { get; set; }
        public bool IsStatusBar { get; set; }
        public bool AllowQuickCustomization { get; set; }
        public bool UseWholeRow { get; set; }
        public bool ShowDragWidget { get; set; }
        public bool AllowHide { get; set; }
        public bool Visible { get; set; } = true;
    }

    /// <summary>Holds the bars and items of a window around its content (Child).</summary>
    public class BarManager : System.Windows.Controls.Decorator
    {
        public bool AllowHotCustomization { get; set; }
        public bool ShowShortcutInScreenTips { get; set; } = true;
        /// <summary>Whether bar items must have names; read by nothing here.</summary>
        public static bool CheckBarItemNames { get; set; } = true;
        public static readonly DependencyProperty DXContextMenuProperty = DependencyProperty.RegisterAttached("DXContextMenu", typeof(PopupMenu), typeof(BarManager), new PropertyMetadata(null));
        public static readonly DependencyProperty ShowGlyphsInPopupMenusProperty = DependencyProperty.RegisterAttached("ShowGlyphsInPopupMenus", typeof(bool), typeof(BarManager), new PropertyMetadata(true));
        public static PopupMenu GetDXContextMenu(DependencyObject d) { return (PopupMenu)d.GetValue(DXContextMenuProperty); }
        public static void SetDXContextMenu(DependencyObject d, PopupMenu value) { d.SetValue(DXContextMenuProperty, value); }
        public static bool GetShowGlyphsInPopupMenus(DependencyObject d) { return (bool)d.GetValue(ShowGlyphsInPopupMenusProperty); }
        public static void SetShowGlyphsInPopupMenus(DependencyObject d, bool value) { d.SetValue(ShowGlyphsInPopupMenusProperty, value); }

        readonly ObservableCollection<Bar> bars = new ObservableCollection<Bar>();
        public ObservableCollection<BarManagerCategory> Categories { get; } = new ObservableCollection<BarManagerCategory>();
        readonly BarItemCollection items = new BarItemCollection();
        public ObservableCollection<Bar> Bars { get { return bars; } }
        public BarItemCollection Items { get { return items; } }
        public bool CreateStandardLayout { get; set; }
        public bool AllowCustomization { get; set; }
        public bool AllowQuickCustomization { get; set; }
        public bool AllowUIAutomationSupport { get; set; }
    }

    /// <summary>A named group of bar items.</summary>
    public class BarManagerCategory : FrameworkContentElement
    {
        public string Caption { get; set; }
    }

    /// <summary>A menu of bar items shown at an element; ShowPopup opens it, ClosePopup closes it.</summary>
    public class PopupMenu : ContextMenu
    {
        readonly BarItemLinkCollection links = new BarItemLinkCollection();
        public BarItemLinkCollection ItemLinks { get { return links; } }
        public UIElement PlacementTargetElement { get; private set; }
        public event System.ComponentModel.CancelEventHandler Opening;
        protected override void OnOpened(RoutedEventArgs e)
        {
            var c = new System.ComponentModel.CancelEventArgs();
            Opening?.Invoke(this, c);
            if (c.Cancel) IsOpen = false; else base.OnOpened(e);
        }
        public void ShowPopup(UIElement control) { PlacementTargetElement = control; IsOpen = true; }
        public void ClosePopup() { IsOpen = false; }
    }

    public abstract class BarPopupBase
    {
        /// <summary>Opens the DXContextMenu that the element has.</summary>
        public static void ShowElementContextMenu(object element)
        {
            var d = element as DependencyObject;
            var menu = d == null ? null : BarManager.GetDXContextMenu(d);
            if (menu != null) menu.ShowPopup(d as UIElement);
        }
    }

    public static class ContextMenuManager
    {
        public static void ShowElementContextMenu(object element) { BarPopupBase.ShowElementContextMenu(element); }
        public static void ShowElementContextMenu(object element, ContextMenuOpenReason reason) { BarPopupBase.ShowElementContextMenu(element); }
    }

    public class BarContainerControl : ItemsControl
    {
        public Orientation Orientation { get; set; }
        public BarContainerType ContainerType { get; set; }
    }

    public class ToolBarControl : ItemsControl
    {
        readonly BarItemLinkCollection links = new BarItemLinkCollection();
        public BarItemLinkCollection ItemLinks { get { return links; } }
        public string Caption { get; set; }
    }

    public class BarMergeEventArgs : RoutedEventArgs
    {
        public BarMergeEventArgs(object child) { ChildBarManager = child; }
        public object ChildBarManager { get; private set; }
        public bool Cancel { get; set; }
    }
    public delegate void BarMergeEventHandler(object sender, BarMergeEventArgs e);

    public class BarManagerActionCollection : ObservableCollection<object> { }

    /// <summary>What an item link's visual part is.</summary>
    public interface IBarItemLinkControl { BarItemLinkBase Link { get; } }
    /// <summary>A drop-down that a split button opens.</summary>
    public interface IPopupControl { }
    /// <summary>An item whose value the user edits.</summary>
    public interface IEditValueBarItem
    {
        object EditValue { get; set; }
        event DevExpress.Xpf.Editors.EditValueChangedEventHandler EditValueChanged;
    }

    /// <summary>Maps an item (or link) type to the factory of its link (or link control); later registrations replace earlier ones.</summary>
    public class BarItemLinkCreator
    {
        readonly System.Collections.Generic.Dictionary<Type, Func<object, object>> factories = new System.Collections.Generic.Dictionary<Type, Func<object, object>>();
        public static BarItemLinkCreator Default { get; } = new BarItemLinkCreator();
        public void RegisterObject(Type key, Type objectType, Func<object, object> create) { factories[key] = create; }
        public object Create(Type key, object arg) { Func<object, object> f; return factories.TryGetValue(key, out f) ? f(arg) : null; }
    }
    public class BarItemLinkControlCreator : BarItemLinkCreator { public static new BarItemLinkControlCreator Default { get; } = new BarItemLinkControlCreator(); }

    /// <summary>A button with a drop-down part (PopupControl).</summary>
    public class BarSplitButtonItem : BarButtonItem
    {
        IPopupControl popupControl;
        /// <summary>
        /// PopupControl is a plain property in this stub rather than a dependency property as in
        /// the library, so XAML cannot bind it; every set calls OnPopupControlChanged, even when
        /// the new value equals the old one.
        /// </summary>
        public IPopupControl PopupControl { get { return popupControl; } set { var old = popupControl; popupControl = value; OnPopupControlChanged(old, value); } }
        protected virtual void OnPopupControlChanged(IPopupControl oldValue, IPopupControl newValue) { }
        protected override BarItemLink CreateLinkCore() { return new BarSplitButtonItemLink(); }
    }
    public class BarSplitButtonItemLink : BarButtonItemLink
    {
        protected virtual void OnClick(IBarItemLinkControl linkControl) { var item = Item; if (item != null) item.PerformClick(); }
    }
    public class BarSplitButtonItemLinkControl : Control, IBarItemLinkControl
    {
        public BarSplitButtonItemLinkControl(BarSplitButtonItemLink link) { Link = link; }
        public BarItemLinkBase Link { get; private set; }
    }

    /// <summary>Builds the context menus of a control.</summary>
    public class BarManagerMenuController
    {
        public PopupMenu Menu { get; set; }
        public BarManagerActionCollection ActionContainer { get; } = new BarManagerActionCollection();
    }

    public delegate void GalleryItemEventHandler(object sender, GalleryItemEventArgs e);
    public class GalleryItemEventArgs : RoutedEventArgs
    {
        public GalleryItemEventArgs(Gallery gallery, GalleryItem item) { Gallery = gallery; Item = item; }
        public Gallery Gallery { get; private set; }
        public GalleryItem Item { get; private set; }
    }
    public class GalleryItem : FrameworkContentElement
    {
        public object Caption { get; set; }
        public object Description { get; set; }
        public ImageSource Glyph { get; set; }
        public bool IsChecked { get; set; }
    }
    public class GalleryItemGroup : FrameworkContentElement
    {
        public object Caption { get; set; }
        public ObservableCollection<GalleryItem> Items { get; } = new ObservableCollection<GalleryItem>();
    }
    /// <summary>Groups of items; a click on an item raises ItemClick (PerformItemClick).</summary>
    public class Gallery : FrameworkContentElement
    {
        public ObservableCollection<GalleryItemGroup> Groups { get; } = new ObservableCollection<GalleryItemGroup>();
        public object GroupsSource { get; set; }
        public event GalleryItemEventHandler ItemClick;
        public void PerformItemClick(GalleryItem item) { ItemClick?.Invoke(this, new GalleryItemEventArgs(this, item)); }
    }
    /// <summary>A popup menu that shows a gallery.</summary>
    public class GalleryDropDownPopupMenu : PopupMenu, IPopupControl
    {
        public Gallery Gallery { get; set; }
    }
}
