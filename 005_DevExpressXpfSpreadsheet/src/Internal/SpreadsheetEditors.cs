// Stand-in for the dialog editors that this fragment lacks (same assembly), named by Top10FilterControl.xaml.
using DevExpress.Xpf.Editors;

namespace DevExpress.Xpf.Spreadsheet.Internal {
	public class SpreadsheetComboBoxEdit : ComboBoxEdit {
	}
	public class SpreadsheetSpinEdit : SpinEdit {
	}
}
