/*
 * Declares the delegate signature for handlers taking a sender and
 * SpreadsheetCustomCellEditEventArgs.
 */
#region Using Directives
using System.Windows;
using System.Resources;
#endregion
namespace DevExpress.Xpf.Spreadsheet {
	public delegate void SpreadsheetCustomCellEditEventHandler(object sender, SpreadsheetCustomCellEditEventArgs e);
}
