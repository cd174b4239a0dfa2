// Stand-in for DevExpress.Xpf.Docking.Base (DevExpress.Xpf.Docking.v19.1): event arguments of the dock layout
// manager, and the localizer of its captions.
using System.Windows;
using System.Collections.ObjectModel;

namespace DevExpress.Xpf.Docking.Base
{
    public delegate void DockItemEventHandler(object sender, ItemEventArgs e);
    public delegate void DockItemCancelEventHandler(object sender, ItemCancelEventArgs e);
    public delegate void SelectedItemChangedEventHandler(object sender, SelectedItemChangedEventArgs e);
    public delegate void ShowingMenuEventHandler(object sender, ShowingMenuEventArgs e);

    public class ItemEventArgs : RoutedEventArgs
    {
        public ItemEventArgs(BaseLayoutItem item) { Item = item; }
        public BaseLayoutItem Item { get; private set; }
    }

    public class ItemCancelEventArgs : ItemEventArgs
    {
        public ItemCancelEventArgs(BaseLayoutItem item) : base(item) { }
        public bool Cancel { get; set; }
    }

    public class SelectedItemChangedEventArgs : ItemEventArgs
    {
        public SelectedItemChangedEventArgs(BaseLayoutItem item, BaseLayoutItem oldItem) : base(item) { OldItem = oldItem; }
        public BaseLayoutItem OldItem { get; private set; }
    }

    /// <summary>A dock item's menu about to open; handlers may add bar item changes.</summary>
    public class ShowingMenuEventArgs : RoutedEventArgs
    {
        readonly ObservableCollection<object> actions = new ObservableCollection<object>();
        public ShowingMenuEventArgs(BaseLayoutItem item) { Item = item; }
        public BaseLayoutItem Item { get; private set; }
        public object TargetElement { get; set; }
        public ObservableCollection<object> Customizations { get { return actions; } }
        public object ActionList { get { return actions; } }
        public object MenuInfo { get; set; }
    }

    public enum DockingStringId { Close, AutoHide, AutoHideHint, Restore, RestoreTab, CloseAllButThisMenuItemCaption, CloseCheckinHint, DockMoveNext, DockMovePrev, DockNewHorizontal, DockNewVertical, FloatingWindowCaption }
    public class DockingLocalizer : DevExpress.Utils.Localization.XtraLocalizer<DockingStringId> { }
}
