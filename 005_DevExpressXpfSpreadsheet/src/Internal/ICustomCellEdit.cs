/*
 * Internal contract with one method, EnsureActualEditValue, which takes no arguments and returns
 * nothing.
 */
namespace DevExpress.Xpf.Spreadsheet.Internal {
	internal interface ICustomCellEdit {
		void EnsureActualEditValue();
	}
}
