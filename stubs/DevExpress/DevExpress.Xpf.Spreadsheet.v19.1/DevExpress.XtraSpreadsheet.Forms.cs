// Stand-in for DevExpress.XtraSpreadsheet.Forms (DevExpress.XtraSpreadsheet.v19.1.Core): the view models of the
// spreadsheet's dialogs, holding what the dialogs show and edit.
using System.Collections.Generic;

namespace DevExpress.XtraSpreadsheet.Forms
{
    /// <summary>Top 10 filter: the choices of the order (top/bottom) and type (items/percent) boxes.</summary>
    public class Top10FilterViewModel
    {
        public IEnumerable<object> OrderDataSource { get; set; } = new List<object>();
        public IEnumerable<object> TypeDataSource { get; set; } = new List<object>();
    }
    public class UnhideSheetViewModel { }
    public class UnprotectRangeViewModel { }
    public class UnprotectSheetViewModel { }
    public class UnprotectWorkbookViewModel { }
    public class ViewZoomViewModel { }

    /// <summary>Format as table: the range, the table style and whether the range has headers.</summary>
    public class FormatAsTableViewModel
    {
        public FormatAsTableViewModel(object control) { Control = control; }
        public object Control { get; private set; }
        public string Reference { get; set; }
        public string Style { get; set; }
        public bool HasHeaders { get; set; }
    }
}
