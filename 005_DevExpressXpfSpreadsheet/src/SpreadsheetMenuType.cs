/*
 * Identifies which spreadsheet element a menu belongs to, numbered 0 to 10.
 */
namespace DevExpress.Xpf.Spreadsheet {
	public enum SpreadsheetMenuType {
		/// <summary>
		/// None is -1, not 0, so default(SpreadsheetMenuType) is ColumnHeading.
		/// </summary>
		None = -1,
		ColumnHeading = 0,
		RowHeading = 1,
		SelectAllButton = 2,
		SheetTab = 3,
		Picture = 4,
		Chart = 5,
		DrawingObjects = 6,
		Cell = 7,
		AutoFilter = 8,
		PivotTable = 9, 
		PivotTableAutoFilter = 10
	}
}
