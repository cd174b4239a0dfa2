// Stand-in for DevExpress.Office.Internal (DevExpress.Office.v19.1.Core): the painter of a table style preview.
using System.Windows;
using System.Windows.Media;
using DevExpress.XtraSpreadsheet.Model;

namespace DevExpress.Office.Internal
{
    /// <summary>Draws the preview of a table style: here the frame and the cell grid (5 by 5) in gray.</summary>
    public class TableStyleViewInfoPainter
    {
        readonly DrawingContext dc;
        public TableStyleViewInfoPainter(DrawingContext dc) { this.dc = dc; }
        public ITableStyleViewInfo Info { get; set; }
        public void Draw(Rect bounds)
        {
            if (Info == null || bounds.IsEmpty) return;
            var pen = new Pen(Brushes.Gray, 1);
            dc.DrawRectangle(null, pen, bounds);
            for (int i = 1; i < 5; i++)
            {
                double x = bounds.Left + bounds.Width * i / 5, y = bounds.Top + bounds.Height * i / 5;
                dc.DrawLine(pen, new Point(x, bounds.Top), new Point(x, bounds.Bottom));
                dc.DrawLine(pen, new Point(bounds.Left, y), new Point(bounds.Right, y));
            }
        }
    }
}
