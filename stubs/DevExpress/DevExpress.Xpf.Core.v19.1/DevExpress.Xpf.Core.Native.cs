// Stand-in for DevExpress.Xpf.Core.Native (DevExpress.Xpf.Core.v19.1): tree helpers.
using System.Windows;
using System.Windows.Media;

namespace DevExpress.Xpf.Core.Native
{
    public static class LayoutHelper
    {
        /// <summary>The nearest ancestor of the given type (visual tree, else logical tree), or null.</summary>
        public static T FindParentObject<T>(DependencyObject child) where T : class
        {
            for (var d = child; d != null; d = (d is Visual ? VisualTreeHelper.GetParent(d) : null) ?? LogicalTreeHelper.GetParent(d))
                if (d is T) return (T)(object)d;
            return null;
        }

        /// <summary>The first element under root (root included, logical then visual children) whose Name is name, or null.</summary>
        public static FrameworkElement FindElementByName(DependencyObject root, string name)
        {
            if (root == null) return null;
            var fe = root as FrameworkElement;
            if (fe != null && fe.Name == name) return fe;
            foreach (var child in LogicalTreeHelper.GetChildren(root))
            {
                var found = FindElementByName(child as DependencyObject, name);
                if (found != null) return found;
            }
            if (root is Visual)
                for (int i = 0; i < VisualTreeHelper.GetChildrenCount(root); i++)
                {
                    var found = FindElementByName(VisualTreeHelper.GetChild(root, i), name);
                    if (found != null) return found;
                }
            return null;
        }
    }
}
