// Stand-in for DevExpress.Xpf.Navigation (DevExpress.Xpf.Core.v19.1 as the client's XAML names it): the tile bar and
// its items. Clicking an item runs its command.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/navigation", "DevExpress.Xpf.Navigation")]

namespace DevExpress.Xpf.Navigation
{
    public class TileBar : ItemsControl
    {
        public object SelectedItem { get; set; }
        public Orientation Orientation { get; set; }
    }

    public class TileBarItem : ContentControl
    {
        public ICommand Command { get; set; }
        public object CommandParameter { get; set; }
        public event RoutedEventHandler Click;
        public void PerformClick()
        {
            Click?.Invoke(this, new RoutedEventArgs());
            if (Command != null && Command.CanExecute(CommandParameter)) Command.Execute(CommandParameter);
        }
    }
}
