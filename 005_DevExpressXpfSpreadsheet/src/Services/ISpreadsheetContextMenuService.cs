/*
 * Service contract that shows a SpreadsheetControl's context menu, returning a bool, or returns
 * its BarManagerMenuController.
 */
using System.Windows;
using DevExpress.Xpf.Bars;
namespace DevExpress.Xpf.Spreadsheet.Services {
	public interface ISpreadsheetContextMenuService {
		bool ShowContextMenu(SpreadsheetControl control);
		BarManagerMenuController GetMenuController(SpreadsheetControl control);
	}
}
