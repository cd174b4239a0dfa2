// Stand-in for DevExpress.Office.Utils (DevExpress.Office.v19.1.Core): rectangle helpers.
using System.Drawing;

namespace DevExpress.Office.Utils
{
    public static class RectangleUtils
    {
        /// <summary>The rectangle of the same center with width and height exchanged (a quarter turn).</summary>
        public static RectangleF SwapWidthAndHeight(RectangleF rect)
        {
            float cx = rect.X + rect.Width / 2, cy = rect.Y + rect.Height / 2;
            return new RectangleF(cx - rect.Height / 2, cy - rect.Width / 2, rect.Height, rect.Width);
        }
    }
}
