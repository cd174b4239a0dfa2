// Stand-in for DevExpress.XtraSpreadsheet.Layout (DevExpress.XtraSpreadsheet.v19.1.Core): what measures and paints a layout.
using DevExpress.Office.Drawing;
using DevExpress.XtraSpreadsheet.Drawing;
using DevExpress.XtraSpreadsheet.Model;

namespace DevExpress.XtraSpreadsheet.Layout
{
    public abstract class MeasurementAndDrawingStrategy
    {
        protected MeasurementAndDrawingStrategy(DocumentModel documentModel) { DocumentModel = documentModel; }
        public DocumentModel DocumentModel { get; private set; }
        public abstract FontCacheManager CreateFontCacheManager();
        public abstract Painter CreateDocumentPainter(IDrawingSurface surface);
    }
}
