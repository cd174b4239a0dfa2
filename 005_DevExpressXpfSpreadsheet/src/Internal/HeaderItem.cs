/*
 * A WPF control for one spreadsheet header cell, which holds its text, selected state and font
 * height as dependency properties and supplies its own UI automation peer.
 */
using System;
using System.Windows;
using System.Windows.Automation.Peers;
namespace DevExpress.Xpf.Spreadsheet.Internal {
	public class HeaderItem : System.Windows.Controls.Control {
		public static readonly DependencyProperty FontHeightProperty;
		public static readonly DependencyProperty TextProperty;
		public static readonly DependencyProperty IsSelectedProperty;
		static HeaderItem() {
			Type typeOwner = typeof(HeaderItem);
			// No metadata is given, so the defaults are 0, null and false, and a change does not
			// itself trigger layout or rendering.
			FontHeightProperty = DependencyProperty.Register("FontHeight", typeof(double), typeOwner);
			TextProperty = DependencyProperty.Register("Text", typeof(string), typeOwner);
			IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeOwner);
		}
		public HeaderItem() {
			// Scales FontSize by the document model's DPI factor; the text constructor does not
			// chain here, so its FontHeight stays 0.
			FontHeight = FontSize * DevExpress.XtraSpreadsheet.Model.HighDpiUnitCalculator.GetScaleFactor(DevExpress.Office.Model.DocumentModelBase<DevExpress.Spreadsheet.DocumentFormat>.Dpi);
		}
		public HeaderItem(string text) {
			Text = text;
		}
		public double FontHeight {
			get { return (double)GetValue(FontHeightProperty); }
			set { SetValue(FontHeightProperty, value); }
		}
		public bool IsSelected {
			get { return (bool)GetValue(IsSelectedProperty); }
			set { SetValue(IsSelectedProperty, value); }
		}
		public string Text {
			get { return (string)GetValue(TextProperty); }
			set { SetValue(TextProperty, value); }
		}
		protected override AutomationPeer OnCreateAutomationPeer() {
			return new DevExpress.Xpf.Spreadsheet.Automation.HeaderItemAutomationPeer(this);
		}
	}
}
