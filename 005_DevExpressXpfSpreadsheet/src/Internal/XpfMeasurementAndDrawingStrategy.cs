/*
 * Supplies a WPF-specific font cache manager to the shared measurement and drawing strategy of a
 * document model, and refuses to create a document painter.
 */
using System;
using DevExpress.Office.Drawing;
using DevExpress.XtraSpreadsheet.Drawing;
using DevExpress.XtraSpreadsheet.Layout;
using DevExpress.XtraSpreadsheet.Model;

namespace DevExpress.Xpf.Spreadsheet.Internal {
	public class XpfMeasurementAndDrawingStrategy: MeasurementAndDrawingStrategy {
		public XpfMeasurementAndDrawingStrategy(DocumentModel documentModel) :
			base(documentModel) {
		}
		public override FontCacheManager CreateFontCacheManager() {
			// Font measurement uses the model's layout unit converter together with its CJK
			// correction and font quality settings.
			return new WpfFontCacheManager(DocumentModel.LayoutUnitConverter, DocumentModel.AllowCjkCorrection, DocumentModel.UseSystemFontQuality);
		}
		public override DevExpress.Office.Drawing.Painter CreateDocumentPainter(IDrawingSurface surface) {
			throw new NotSupportedException();
		}
	}	
}
