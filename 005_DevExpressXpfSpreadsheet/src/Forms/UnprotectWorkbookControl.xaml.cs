/*
 * Displays a form bound to the passed view model, which is set as the data context after the XAML
 * components load.
 */
using System.Windows;
using System.Windows.Controls;
using DevExpress.XtraSpreadsheet.Forms;
using DevExpress.Xpf.Editors;
namespace DevExpress.Xpf.Spreadsheet.Forms {
	public partial class UnprotectWorkbookControl : UserControl {
		public UnprotectWorkbookControl(UnprotectWorkbookViewModel viewModel)
			: base() {
			InitializeComponent();
			this.DataContext = viewModel;
		}
	}
}
