/*
 * A binding converter shows a filter operator as its localized caption and turns a chosen caption
 * back into the operator. The constructor does not build its lookup table:
 * PopuplateFilterOperatorTable must run first. Depending on its flag, that method picks
 * date-worded or number-worded captions for the four comparison operators.
 * GenericFilterOperator.None is shown as null instead of its caption.
 */
using DevExpress.XtraSpreadsheet.Model;
using DevExpress.XtraSpreadsheet.Commands;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Data;
using DevExpress.XtraSpreadsheet.Localization;

namespace DevExpress.Xpf.Spreadsheet.Internal {
	public class NoneToNullFilterOperatorConverter : IValueConverter {
		/// <summary>
		/// Keyed by localized caption. It stays null until PopuplateFilterOperatorTable is called,
		/// and each call replaces it as a whole.
		/// </summary>
		Dictionary<string, GenericFilterOperator> filterOperatorTable;
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture) {
			// None maps to null even though the table holds a caption for it, so the binding
			// target gets null instead of the None caption.
			if ((GenericFilterOperator)value == GenericFilterOperator.None)
				return null;
			// This searches the values in reverse. Each operator is added once per table, so at
			// most one key can match.
			foreach (string key in filterOperatorTable.Keys)
				if (filterOperatorTable[key] == (GenericFilterOperator)value)
					return key;
			return null;
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) {
			// Each key is compared with value.ToString() by ordinal equality. Choosing the None
			// caption returns GenericFilterOperator.None, and unknown text returns null.
			foreach (string key in filterOperatorTable.Keys)
				if (key == value.ToString())
					return filterOperatorTable[key];
			return null;
		}

		public void PopuplateFilterOperatorTable(bool IsDateTimeFilter) {
			// Dictionary.Add throws on a duplicate key, so every caption in one table must be
			// distinct.
			Dictionary<string, GenericFilterOperator> result = new Dictionary<string, GenericFilterOperator>();
			result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorNone), GenericFilterOperator.None);
			result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorEqual), GenericFilterOperator.Equal);
			result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorDoesNotEqual), GenericFilterOperator.DoesNotEqual);
			result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorBeginsWith), GenericFilterOperator.BeginsWith);
			result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorDoesNotBeginWith), GenericFilterOperator.DoesNotBeginWith);
			result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorEndsWith), GenericFilterOperator.EndsWith);
			result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorDoesNotEndWith), GenericFilterOperator.DoesNotEndWith);
			result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorContains), GenericFilterOperator.Contains);
			result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorDoesNotContain), GenericFilterOperator.DoesNotContain);
			// Example: when IsDateTimeFilter is true, IsGreaterThan is keyed by the IsAfter
			// caption, so Convert of IsGreaterThan yields that caption; when it is false, it
			// yields the IsGreaterThan caption. The same four operators are used either way, and
			// only their captions differ.
			if (IsDateTimeFilter) {
				result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorIsAfter), GenericFilterOperator.IsGreaterThan);
				result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorIsAfterOrEqualTo), GenericFilterOperator.IsGreaterThanOrEqualTo);
				result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorIsBefore), GenericFilterOperator.IsLessThan);
				result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorIsBeforeOrEqualTo), GenericFilterOperator.IsLessThanOrEqualTo);
			}
			else {
				result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorIsGreaterThan), GenericFilterOperator.IsGreaterThan);
				result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorIsGreaterThanOrEqualTo), GenericFilterOperator.IsGreaterThanOrEqualTo);
				result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorIsLessThan), GenericFilterOperator.IsLessThan);
				result.Add(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.GenericFilterOperatorIsLessThanOrEqualTo), GenericFilterOperator.IsLessThanOrEqualTo);
			}
			// The table is assigned only after it is fully built, so a throw while building leaves
			// the previous table in place.
			filterOperatorTable = result;
		}
	}
}
