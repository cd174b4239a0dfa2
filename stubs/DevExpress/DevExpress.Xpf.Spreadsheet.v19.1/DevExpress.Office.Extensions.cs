// Stand-in for DevExpress.Office.Extensions (DevExpress.Office.v19.1.Core): conversions between GDI+ and WPF colors and rectangles.
using System.Windows;

namespace DevExpress.Office.Extensions
{
    public static class DrawingExtensions
    {
        public static System.Windows.Media.Color ToWpfColor(this System.Drawing.Color color) { return System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B); }
        public static System.Drawing.Rectangle ToRectangle(this Rect rect) { return rect.IsEmpty ? System.Drawing.Rectangle.Empty : new System.Drawing.Rectangle((int)rect.X, (int)rect.Y, (int)rect.Width, (int)rect.Height); }
        public static Rect ToRect(this System.Drawing.Rectangle rect) { return new Rect(rect.X, rect.Y, rect.Width, rect.Height); }
    }
}
