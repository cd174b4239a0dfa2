/*
 * Classifies a hit-test result as nothing, the worksheet area, or the tab selector.
 */
namespace DevExpress.Xpf.Spreadsheet.Internal {
	public enum SpreadsheetHitTestType { None, Worksheet, TabSelector }
}
