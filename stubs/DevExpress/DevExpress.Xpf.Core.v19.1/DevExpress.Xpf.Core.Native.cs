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
    }
}
