/*
 * Binds the passed view model as the data context; a mouse double-click handler accepts and closes
 * the enclosing dialog.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DevExpress.XtraSpreadsheet.Forms;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Core.Native;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Core.FilteringUI;
namespace DevExpress.Xpf.Spreadsheet.Forms {
	public partial class UnhideSheetControl : UserControl {
		public UnhideSheetControl(UnhideSheetViewModel viewModel)
			: base() {
			InitializeComponent();
			this.DataContext = viewModel;
		}
		void ListBoxEditMouseDoubleClick(object sender, MouseButtonEventArgs e) {
			var window = LayoutHelper.FindParentObject<DXDialog>(this);
			// Outside a DXDialog the double-click does nothing; inside one, DialogResult is set to
			// true before closing to report acceptance.
			if (window != null) {
				window.DialogResult = true;
				window.Close();
			}
		}
	}
}
