/*
 * Paints a cell's display fill as one solid rectangle into a WPF DrawingContext. The general Draw
 * overload hands a gradient fill, when present, to the gradient overload; otherwise the pattern
 * overload picks a colour and passes it to DrawCore, which does the drawing.
 */
namespace DevExpress.Xpf.Spreadsheet.UI {
	using System.Windows;
	using System.Windows.Media;
    using DevExpress.Office.Model;
	using DevExpress.XtraSpreadsheet.Model;
	using DevExpress.Utils;
	using DevExpress.Office.Extensions;
	public class DisplayFillPainter {
		public void Draw(DocumentModel documentModel, Rect fillBounds, DisplayFill fill, DrawingContext dc) {
			DisplayGradientFill gradientFill = fill.GradientFill;
			if (gradientFill != null)
				this.Draw(documentModel, fillBounds, gradientFill, dc);
			else this.Draw(documentModel, fillBounds, fill.PatternFill, dc);
		}
		public void Draw(DocumentModel documentModel, Rect fillBounds, DisplayGradientFill fill, DrawingContext dc) {
		}
		public void Draw(DocumentModel documentModel, Rect fillBounds, DisplayPatternFill fill, DrawingContext dc) {
			// The default-background check runs only for fills drawn with their back colour: both
			// colours are resolved to RGB through the palette and theme and compared. So a back
			// colour that differs in index but matches in RGB is still treated as the default.
			if (!fill.ShouldUseForeColor) {
				int backColorIndex = ColorModelInfo.GetColorIndex(documentModel.Cache.ColorModelInfoCache, fill.BackColor);
				int defaultBackgroundColorIndex = ColorModelInfo.GetDefaultBackgroundColorIndex(documentModel.Cache.ColorModelInfoCache);
				ColorModelInfo info = documentModel.Cache.ColorModelInfoCache[backColorIndex];
				ColorModelInfo defaultBackgound = documentModel.Cache.ColorModelInfoCache[defaultBackgroundColorIndex];
				System.Drawing.Color backColor = info.ToRgb(documentModel.StyleSheet.Palette, documentModel.OfficeTheme.Colors);
				System.Drawing.Color defaultBackColor = defaultBackgound.ToRgb(documentModel.StyleSheet.Palette, documentModel.OfficeTheme.Colors);
				// This writes into the fill object passed in, so the caller's DisplayPatternFill
				// keeps the skin colour after the call.
				if (backColor == defaultBackColor)
					fill.BackColor = documentModel.SkinBackColor;
			}
			// Fills that use the fore colour draw the fore colour. All others draw the back
			// colour, possibly just replaced by the skin colour.
			DrawCore(documentModel, fill.ShouldUseForeColor ? fill.ForeColor : fill.BackColor, fillBounds, dc);
		}
		void DrawCore(DocumentModel documentModel, System.Drawing.Color backColor, Rect fillBounds, DrawingContext dc) {
			// A transparent or empty colour draws nothing, leaving whatever is already behind the
			// cell visible.
			if (!DXColor.IsTransparentOrEmpty(backColor)) {
				System.Windows.Media.Brush brush = new SolidColorBrush(backColor.ToWpfColor());
				// A frozen brush can no longer change, so WPF does not track it for changes and it
				// can be shared across threads.
				brush.Freeze(); 
				// The pen is null, so the rectangle has a fill and no outline.
				dc.DrawRectangle(brush, null, fillBounds);
			}
		}
	}
}
