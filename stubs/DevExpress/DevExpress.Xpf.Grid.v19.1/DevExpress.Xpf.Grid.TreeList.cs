// Stand-in for DevExpress.Xpf.Grid.TreeList (DevExpress.Xpf.Grid.v19.1): tree list node events and the
// per-column summary setting.
using System.Windows;

namespace DevExpress.Xpf.Grid.TreeList
{
    public delegate void TreeListNodeEventHandler(object sender, TreeListNodeEventArgs e);
    public delegate void TreeListCellValueChangedEventHandler(object sender, TreeListCellValueChangedEventArgs e);

    public class TreeListNodeEventArgs : RoutedEventArgs
    {
        public TreeListNodeEventArgs(TreeListNode node) { Node = node; }
        public TreeListNode Node { get; private set; }
        public object Row { get { return Node == null ? null : Node.Content; } }
    }

    public class TreeListCellValueChangedEventArgs : TreeListNodeEventArgs
    {
        public TreeListCellValueChangedEventArgs(TreeListNode node, ColumnBase column, object value, object oldValue) : base(node) { Column = column; Value = value; OldValue = oldValue; }
        public ColumnBase Column { get; private set; }
        public object Value { get; private set; }
        public object OldValue { get; private set; }
        public int RowHandle { get { return Node.RowHandle; } }
    }

    /// <summary>Whether a column's tree summary takes in the children of the nodes (attached to the column).</summary>
    public static class TreeListSummarySettings
    {
        public static readonly DependencyProperty IsRecursiveProperty = DependencyProperty.RegisterAttached("IsRecursive", typeof(bool), typeof(TreeListSummarySettings), new PropertyMetadata(true));
        public static bool GetIsRecursive(DependencyObject d) { return (bool)d.GetValue(IsRecursiveProperty); }
        public static void SetIsRecursive(DependencyObject d, bool value) { d.SetValue(IsRecursiveProperty, value); }
    }
}
