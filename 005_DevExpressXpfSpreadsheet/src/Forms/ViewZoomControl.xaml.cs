/*
 * Binds the passed view model as the data context and moves keyboard focus to the zoom editor when
 * the custom-percent radio button is checked.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DevExpress.XtraSpreadsheet.Forms;
using DevExpress.Xpf.Editors;
namespace DevExpress.Xpf.Spreadsheet.Forms {
	public partial class ViewZoomControl : UserControl {
		public ViewZoomControl(ViewZoomViewModel viewModel)
			: base() {
			InitializeComponent();
			this.DataContext = viewModel;
		}
		void OnZoomCustomPercentChecked(object sender, RoutedEventArgs e) {
			// IsChecked is nullable, so only a true value moves the focus.
			if ((sender as RadioButton).IsChecked == true)
				Keyboard.Focus(edtZoom);
		}
	}
}
