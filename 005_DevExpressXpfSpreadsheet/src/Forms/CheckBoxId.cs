/*
 * Exposes one static string field, checkBoxId, shared by every use of the struct.
 */
namespace DevExpress.Xpf.Spreadsheet.Forms {
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Controls.Primitives;
	public struct CheckBoxId {
		public static string checkBoxId;
	}
}
