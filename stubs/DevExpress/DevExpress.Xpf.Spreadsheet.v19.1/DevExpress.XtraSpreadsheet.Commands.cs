// Stand-in for DevExpress.XtraSpreadsheet.Commands (DevExpress.XtraSpreadsheet.v19.1.Core): spreadsheet commands by id.
// There is no printer or preview window here: the print commands record the workbook as printed.
using System.Collections.Generic;

namespace DevExpress.XtraSpreadsheet.Commands
{
    public enum SpreadsheetCommandId { None, FilePrint, FilePrintPreview, FileQuickPrint }

    public class DefaultCommandUIState
    {
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
    }

    public class SpreadsheetCommand
    {
        static readonly List<object> printed = new List<object>();
        readonly object control;
        public SpreadsheetCommand(object control, SpreadsheetCommandId id) { this.control = control; Id = id; }
        public SpreadsheetCommandId Id { get; private set; }
        /// <summary>The controls whose workbook the print commands sent to the printer.</summary>
        public static IList<object> Printed { get { return printed; } }
        public DefaultCommandUIState CreateDefaultCommandUIState() { return new DefaultCommandUIState(); }
        public void Execute() { ForceExecute(CreateDefaultCommandUIState()); }
        public void ForceExecute(DefaultCommandUIState state)
        {
            if (state != null && !state.Enabled) return;
            if (Id == SpreadsheetCommandId.FilePrint || Id == SpreadsheetCommandId.FileQuickPrint) printed.Add(control);
        }
    }

    public static class InsertTableUICommand
    {
        /// <summary>The reference a table dialog shows for the range, e.g. =$A$1:$C$5.</summary>
        public static string GetReferenceCommon(DevExpress.XtraSpreadsheet.Model.CellRange range, DevExpress.XtraSpreadsheet.Model.WorkbookDataContext context)
        {
            return range == null ? string.Empty : "=" + range.ToAbsoluteReference();
        }
    }
}
