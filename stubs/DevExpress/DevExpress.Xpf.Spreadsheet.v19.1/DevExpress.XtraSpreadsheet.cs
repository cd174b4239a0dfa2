// Stand-in for the DevExpress.XtraSpreadsheet namespace (DevExpress.XtraSpreadsheet.v19.1.Core): the error event of a spreadsheet control.
using System;

namespace DevExpress.XtraSpreadsheet
{
    public class SpreadsheetUnhandledExceptionEventArgs : EventArgs
    {
        public SpreadsheetUnhandledExceptionEventArgs(Exception exception) { Exception = exception; }
        public Exception Exception { get; private set; }
        public bool Handled { get; set; }
    }
    public delegate void SpreadsheetUnhandledExceptionEventHandler(object sender, SpreadsheetUnhandledExceptionEventArgs e);

    /// <summary>The workbook of the spreadsheet document API.</summary>
    public class Workbook : DevExpress.Spreadsheet.Workbook { }
}
