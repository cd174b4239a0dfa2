// Stand-in for the DevExpress.Xpf.NavBar namespace (DevExpress.Xpf.NavBar.v19.1): the navigation bar with its
// groups, the navigation pane view and the localizer. The bar keeps its groups and which one is active.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/navbar", "DevExpress.Xpf.NavBar")]

namespace DevExpress.Xpf.NavBar
{
    public enum DisplaySource { Items, Content }
    public enum ScrollMode { None, Buttons, ScrollBar }
    public enum NavBarStringId { Manage, MoveUp, MoveDown, NavPaneMenuAddRemoveButtons, NavPaneMenuShowFewerButtons, NavPaneMenuShowMoreButtons }

    public class NavBarLocalizer : DevExpress.Utils.Localization.XtraLocalizer<NavBarStringId> { }

    public class ImageSettings
    {
        public double Width { get; set; } = double.NaN;
        public double Height { get; set; } = double.NaN;
        public Stretch Stretch { get; set; }
    }

    /// <summary>A group of the bar: header, image and content.</summary>
    public class NavBarGroup : HeaderedContentControl
    {
        public ImageSource ImageSource { get; set; }
        public Style VisualStyle { get; set; }
        public DisplaySource DisplaySource { get; set; }
        public ScrollMode GroupScrollMode { get; set; }
        public bool IsExpanded { get; set; } = true;
        /// <summary>
        /// Adding a group to Groups never sets this in this stub, so it stays null, while in
        /// DevExpress it returns the NavBarControl that holds the group.
        /// </summary>
        public NavBarControl NavBar { get; internal set; }
        public bool ActualIsVisible { get { return Visibility == Visibility.Visible; } }
        /// <summary>Shows or collapses the group.</summary>
        public new bool IsVisible
        {
            get { return Visibility == Visibility.Visible; }
            set { Visibility = value ? Visibility.Visible : Visibility.Collapsed; }
        }
    }

    public class NavBarGroupCollection : ObservableCollection<NavBarGroup> { }

    public class NavPaneExpandedChangingEventArgs : RoutedEventArgs
    {
        public NavPaneExpandedChangingEventArgs(bool isExpanded) { IsExpanded = isExpanded; }
        public bool IsExpanded { get; private set; }
        public bool Cancel { get; set; }
    }
    public delegate void NavPaneExpandedChangingEventHandler(object sender, NavPaneExpandedChangingEventArgs e);

    public abstract class NavBarViewBase : Control
    {
        public static readonly DependencyProperty ImageSettingsProperty = DependencyProperty.Register("ImageSettings", typeof(ImageSettings), typeof(NavBarViewBase), new PropertyMetadata(null));
        public ImageSettings ImageSettings { get { return (ImageSettings)GetValue(ImageSettingsProperty); } set { SetValue(ImageSettingsProperty, value); } }
        public DataTemplate HeaderTemplate { get; set; }
    }

    public class ExplorerBarView : NavBarViewBase { }

    /// <summary>Outlook-like pane: a number of group buttons; expanding or collapsing it can be refused by a handler.</summary>
    public class NavigationPaneView : NavBarViewBase
    {
        bool expanded = true;
        public int MaxVisibleGroupCount { get; set; } = -1;
        public bool IsExpandButtonVisible { get; set; } = true;
        public bool IsExpanded
        {
            get { return expanded; }
            set
            {
                if (value == expanded) return;
                var e = new NavPaneExpandedChangingEventArgs(value);
                NavPaneExpandedChanging?.Invoke(this, e);
                if (!e.Cancel) expanded = value;
            }
        }
        public event NavPaneExpandedChangingEventHandler NavPaneExpandedChanging;
    }

    [ContentProperty("Groups")]
    public class NavBarControl : Control
    {
        readonly NavBarGroupCollection groups = new NavBarGroupCollection();
        NavBarGroup active;
        public NavBarGroupCollection Groups { get { return groups; } }
        public NavBarViewBase View { get; set; }
        public NavBarGroup ActiveGroup
        {
            get { return active ?? (groups.Count > 0 ? groups[0] : null); }
            set { active = value; ActiveGroupChanged?.Invoke(this, new RoutedEventArgs()); }
        }
        public event RoutedEventHandler ActiveGroupChanged;
    }
}
