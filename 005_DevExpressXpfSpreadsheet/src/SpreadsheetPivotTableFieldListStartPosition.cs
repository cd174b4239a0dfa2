/*
 * Where the pivot table field list opens: manual or centered, relative to the screen or the
 * spreadsheet control.
 */
namespace DevExpress.Xpf.Spreadsheet {
	public enum SpreadsheetPivotTableFieldListStartPosition {
		ManualScreen = 0,
		ManualSpreadsheetControl = 1,
		CenterScreen = 2,
		CenterSpreadsheetControl = 3
	}
}
