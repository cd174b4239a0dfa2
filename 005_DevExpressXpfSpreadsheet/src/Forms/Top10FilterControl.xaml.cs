/*
 * Binds the passed view model as the data context and sets up the order and type combo boxes from
 * its two data sources.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using DevExpress.XtraSpreadsheet.Forms;
using DevExpress.Office.Internal;
using DevExpress.Xpf.Spreadsheet.Internal;
using DevExpress.Xpf.Editors;
namespace DevExpress.Xpf.Spreadsheet.Forms {
	public partial class Top10FilterControl : UserControl {
		public Top10FilterControl(Top10FilterViewModel viewModel)
			: base() {
			InitializeComponent();
			this.DataContext = viewModel;
			PrepareComboBox(edtOrder, viewModel.OrderDataSource);
			PrepareComboBox(edtType, viewModel.TypeDataSource);
		}
		/// <summary>
		/// Sizes the box to fit its items; each item shows its Text member and is selected by its
		/// Value member.
		/// </summary>
		void PrepareComboBox(ComboBoxEdit comboBox, IEnumerable<object> dataSource) {
			WidthMeasurer.SetDesiredWidth(comboBox, dataSource);
			comboBox.DisplayMember = "Text";
			comboBox.ValueMember = "Value";
		}
	}
}
