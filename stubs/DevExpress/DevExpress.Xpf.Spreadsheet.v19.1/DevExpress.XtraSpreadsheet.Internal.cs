// Stand-in for DevExpress.XtraSpreadsheet.Internal (DevExpress.XtraSpreadsheet.v19.1.Core): the control's document
// server, the cell style list behind the cell style gallery, and the chart style image strip.
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using DevExpress.XtraSpreadsheet.Model;

namespace DevExpress.XtraSpreadsheet.Internal
{
    public class InnerSpreadsheetDocumentServer
    {
        public InnerSpreadsheetDocumentServer(DocumentModel documentModel) { DocumentModel = documentModel; }
        public DocumentModel DocumentModel { get; private set; }
    }

    /// <summary>What receives the cell styles of a workbook.</summary>
    public interface ICellStyleBarItemOwner
    {
        bool IsDesignMode { get; }
        void BeginUpdate();
        void EndUpdate();
        void AddItem(CellStyleBase item);
        void ClearItems();
    }
    /// <summary>Hands the cell styles of the control's workbook to its owner, anew on each ChangeControl.</summary>
    public class CellStyleBarItemProvider
    {
        readonly ICellStyleBarItemOwner owner;
        public CellStyleBarItemProvider(ICellStyleBarItemOwner owner) { this.owner = owner; }
        public InnerSpreadsheetDocumentServer Control { get; private set; }
        public void ChangeControl(InnerSpreadsheetDocumentServer control)
        {
            Control = control;
            owner.BeginUpdate();
            try
            {
                owner.ClearItems();
                if (control != null && control.DocumentModel != null && !owner.IsDesignMode)
                    foreach (CellStyleBase style in control.DocumentModel.StyleSheet.CellStyles) owner.AddItem(style);
            }
            finally { owner.EndUpdate(); }
        }
    }

    /// <summary>The strip of chart style previews, one ImageSize cell per style; here a blank strip (nothing is drawn).</summary>
    public class ChartStyleImageCreator
    {
        public const int StylesCount = 48;
        public static Size ImageSize { get { return new Size(80, 80); } }
        public ChartStyleImageCreator(DocumentModel documentModel) { DocumentModel = documentModel; }
        public DocumentModel DocumentModel { get; private set; }
        public ImageSource CreateChartImage(Chart chart)
        {
            int w = (int)ImageSize.Width * StylesCount, h = (int)ImageSize.Height;
            return BitmapSource.Create(w, h, 96, 96, PixelFormats.Pbgra32, null, new byte[w * h * 4], w * 4);
        }
    }
}
