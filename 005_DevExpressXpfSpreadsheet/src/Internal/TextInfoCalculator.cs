// Stand-in for the text settings calculator that this fragment lacks (same assembly): the look of a cell style's
// name in the cell style gallery.
using System.Drawing;
using System.Windows;
using DevExpress.Export.Xl;
using DevExpress.Office.Extensions;
using DevExpress.Xpf.Spreadsheet.UI;

namespace DevExpress.Xpf.Spreadsheet.Internal {
	public static class TextInfoCalculator {
		/// <summary>
		/// Maps a GDI+ font, colour and spreadsheet alignment onto WPF text settings, one new
		/// settings object per call.
		/// </summary>
		public static CellStyleGalleryItemTextSettings CalculateCellStyleGalleryItemTextSettings(Font font, System.Drawing.Color color, XlHorizontalAlignment alignment) {
			CellStyleGalleryItemTextSettings result = new CellStyleGalleryItemTextSettings();
			result.FontFamily = new System.Windows.Media.FontFamily(font.Name);
			// Converts points to WPF device-independent units (1/96 inch each, a point being 1/72
			// inch), so a 12 pt font becomes 12 × 96 / 72 = 16.
			result.FontSize = font.SizeInPoints * 96.0 / 72.0;
			result.FontWeight = font.Bold ? FontWeights.Bold : FontWeights.Normal;
			result.FontStyle = font.Italic ? FontStyles.Italic : FontStyles.Normal;
			System.Windows.Media.SolidColorBrush foreground = new System.Windows.Media.SolidColorBrush(color.ToWpfColor());
			// A frozen brush is read-only and can be used from any thread.
			foreground.Freeze();
			result.Foreground = foreground;
			result.TextTrimming = TextTrimming.CharacterEllipsis;
			// Stays empty when the font has neither flag; underline and strikethrough can both be
			// added.
			TextDecorationCollection decorations = new TextDecorationCollection();
			if(font.Underline)
				decorations.Add(TextDecorations.Underline);
			if(font.Strikeout)
				decorations.Add(TextDecorations.Strikethrough);
			result.TextDecorations = decorations;
			// CenterContinuous is shown as plain Center, and every value not listed falls back to
			// Left.
			switch(alignment) {
				case XlHorizontalAlignment.Center:
				case XlHorizontalAlignment.CenterContinuous:
					result.HorizontalAlignment = HorizontalAlignment.Center;
					break;
				case XlHorizontalAlignment.Right:
					result.HorizontalAlignment = HorizontalAlignment.Right;
					break;
				default:
					result.HorizontalAlignment = HorizontalAlignment.Left;
					break;
			}
			return result;
		}
	}
}
