// Stand-in for DevExpress.Xpf.Spreadsheet.Menu (DevExpress.Xpf.Spreadsheet.v19.1): the spreadsheet's context menu event.
using System.Collections.ObjectModel;
using System.Windows;

namespace DevExpress.Xpf.Spreadsheet.Menu
{
    public class PopupMenuShowingEventArgs : RoutedEventArgs
    {
        public PopupMenuShowingEventArgs(SpreadsheetMenuType menuType) { MenuType = menuType; }
        public SpreadsheetMenuType MenuType { get; private set; }
        public DevExpress.Xpf.Bars.PopupMenu Menu { get; set; }
        public ObservableCollection<object> Customizations { get; } = new ObservableCollection<object>();
        public bool Cancel { get; set; }
    }
    public delegate void PopupMenuShowingEventHandler(object sender, PopupMenuShowingEventArgs e);
}
