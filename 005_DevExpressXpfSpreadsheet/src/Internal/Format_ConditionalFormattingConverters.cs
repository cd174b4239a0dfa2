/*
 * Binding converters translate model values to localized display captions and back.
 * IconSetTypeToStringConverter builds one static table from icon set kinds to captions and
 * searches it in both directions. FillEffectsGradientIndexConverter maps a gradient index from 0
 * to 5 to a caption with a switch, and maps the caption back with a chain of string comparisons.
 * Unmatched values become null for icon sets and pass through unchanged for gradient indexes.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Data;
using System.Globalization;
using DevExpress.XtraSpreadsheet.Model;
using DevExpress.Xpf.Spreadsheet.Localization;
using DevExpress.XtraSpreadsheet.Localization;

namespace DevExpress.Xpf.Spreadsheet.Internal {
	public class IconSetTypeToStringConverter : IValueConverter  {
		/// <summary>
		/// The static initializer fills this table once, when the type is first used, so the
		/// captions are read from the localizers at that moment and are not refreshed afterwards.
		/// </summary>
		static Dictionary<IconSetType, string> conversionTable = CreateConversionTable();

		static Dictionary<IconSetType, string> CreateConversionTable() {
			Dictionary<IconSetType, string> result = new Dictionary<IconSetType, string>();
			// None is labelled with the control-level custom caption from the Xpf localizer, while
			// every other kind uses the core spreadsheet localizer.
			result.Add(IconSetType.None, XpfSpreadsheetLocalizer.GetString(SpreadsheetControlStringId.Caption_ConditionalFormattingIconSetsCustom));
			result.Add(IconSetType.Arrows3, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsArrows3));
			result.Add(IconSetType.ArrowsGray3, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsArrowsGray3));
			result.Add(IconSetType.Flags3, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsFlags3));
			result.Add(IconSetType.TrafficLights13, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsTrafficLights13));
			result.Add(IconSetType.TrafficLights23, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsTrafficLights23));
			result.Add(IconSetType.Signs3, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsSigns3));
			result.Add(IconSetType.Symbols3, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsSymbols3));
			result.Add(IconSetType.Symbols23, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsSymbols23));
			result.Add(IconSetType.Arrows4, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsArrows4));
			result.Add(IconSetType.ArrowsGray4, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsArrowsGray4));
			result.Add(IconSetType.RedToBlack4, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsRedToBlack4));
			result.Add(IconSetType.Rating4, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsRating4));
			result.Add(IconSetType.TrafficLights4, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsTrafficLights4));
			result.Add(IconSetType.Arrows5, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsArrows5));
			result.Add(IconSetType.ArrowsGray5, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsArrowsGray5));
			result.Add(IconSetType.Rating5, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsRating5));
			result.Add(IconSetType.Quarters5, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsQuarters5));
			result.Add(IconSetType.Stars3, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsStars3));
			result.Add(IconSetType.Triangles3, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsTriangles3));
			result.Add(IconSetType.Boxes5, XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ConditionalFormattingIconSetsBoxes5));
			return result;
		}

		public object Convert(object value, Type targetType, object parameter, CultureInfo culture) {
			// Null, or any value that is not an IconSetType, returns null; an IconSetType is
			// looked up directly with the dictionary indexer.
			return value == null || !(value is IconSetType) ? null : conversionTable[(IconSetType)value];
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) {
			// The reverse lookup scans the table linearly and compares each caption with
			// value.ToString() using ordinal string equality. The first matching key enumerated
			// wins, and text that matches no caption returns null.
			foreach (IconSetType item in conversionTable.Keys)
				if (conversionTable[item] == value.ToString())
					return item;
			return null;
		}
	}
	/// <summary>
	/// Converts a gradient style index to its localized caption and back. The order 0 Horizontal, 1
	/// Vertical, 2 DiagonalUp, 3 DiagonalDown, 4 FromCorner, 5 FromCenter must stay the same in
	/// both methods.
	/// </summary>
	public class FillEffectsGradientIndexConverter : IValueConverter {
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture) {
			switch ((int)value) {
				case 0: return XpfSpreadsheetLocalizer.GetString(SpreadsheetControlStringId.Caption_FillEffectsFormatCellsHorizontal);
				case 1: return XpfSpreadsheetLocalizer.GetString(SpreadsheetControlStringId.Caption_FillEffectsFormatCellsVertical);
				case 2: return XpfSpreadsheetLocalizer.GetString(SpreadsheetControlStringId.Caption_FillEffectsFormatCellsDiagonalUp);
				case 3: return XpfSpreadsheetLocalizer.GetString(SpreadsheetControlStringId.Caption_FillEffectsFormatCellsDiagonalDown);
				case 4: return XpfSpreadsheetLocalizer.GetString(SpreadsheetControlStringId.Caption_FillEffectsFormatCellsFromCorner);
				case 5: return XpfSpreadsheetLocalizer.GetString(SpreadsheetControlStringId.Caption_FillEffectsFormatCellsFromCenter);
				// Any other index is returned as the boxed int itself, so an out-of-range index
				// reaches the target unchanged.
				default: return value;
			}
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) {
			// Example: the DiagonalDown caption matches the fourth comparison and returns 3, which
			// Convert turns back into the same caption.
			string parameterAsString = value.ToString();
			if (parameterAsString == XpfSpreadsheetLocalizer.GetString(SpreadsheetControlStringId.Caption_FillEffectsFormatCellsHorizontal))
				return 0;
			else if (parameterAsString == XpfSpreadsheetLocalizer.GetString(SpreadsheetControlStringId.Caption_FillEffectsFormatCellsVertical))
				return 1;
			else if (parameterAsString == XpfSpreadsheetLocalizer.GetString(SpreadsheetControlStringId.Caption_FillEffectsFormatCellsDiagonalUp))
				return 2;
			else if (parameterAsString == XpfSpreadsheetLocalizer.GetString(SpreadsheetControlStringId.Caption_FillEffectsFormatCellsDiagonalDown))
				return 3;
			else if (parameterAsString == XpfSpreadsheetLocalizer.GetString(SpreadsheetControlStringId.Caption_FillEffectsFormatCellsFromCorner))
				return 4;
			else if (parameterAsString == XpfSpreadsheetLocalizer.GetString(SpreadsheetControlStringId.Caption_FillEffectsFormatCellsFromCenter))
				return 5;
			// Text that matches no caption is returned as the original object, not as an index.
			return value;
		}
	}
}
