/*
 * Split button that lets the user pick a table style from a drop-down gallery and reports the
 * choice through a two-way EditValue. When its popup is a GalleryDropDownPopupMenu, opening fills
 * the gallery with pivot table style groups if the active sheet's active table is a PivotTable,
 * and with table style groups otherwise. It then hooks clicks until the menu closes and checks the
 * item matching a string EditValue. A click replaces a string EditValue with the style name; for
 * any other EditValue it builds a FormatAsTableViewModel for the current selection with that
 * style. The link's OnClick override does nothing.
 */
using System;
using System.Windows;
using System.ComponentModel;
using DevExpress.Utils.Serializing.Helpers;
using DevExpress.Xpf.Ribbon;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Utils;
using DevExpress.Office.Internal;
using Workbook = DevExpress.XtraSpreadsheet.Workbook;
using DevExpress.Xpf.Editors;
using DevExpress.XtraSpreadsheet.Model;
using DevExpress.XtraSpreadsheet.Internal.Gallery;
using DevExpress.XtraSpreadsheet.Localization;
using Color = System.Drawing.Color;
using System.Drawing;
using TextureAlignment = DevExpress.XtraSpreadsheet.Model.TextureAlignment;
using WpfBrushes = System.Windows.Media.Brushes;
using System.Windows.Data;
using DevExpress.Xpf.Printing;
using DevExpress.XtraPrinting;
using DevExpress.Office.Drawing;
using DevExpress.Export.Xl;
using DevExpress.Office.API.Internal;
using DevExpress.Office.Internal.Gallery;
using System.Windows.Media;
using DevExpress.Office.Services;
using DevExpress.Utils;
using FontStyle = DevExpress.Office.Model.FontStyle;
using DevExpress.XtraSpreadsheet.Forms;
using DevExpress.XtraSpreadsheet.Commands;
using DevExpress.XtraSpreadsheet.Internal;
using DevExpress.XtraSpreadsheet.Services.Implementation;
namespace DevExpress.Xpf.Spreadsheet.UI {
	public class FormatAsTableBarItem : BarSplitButtonItem, IEditValueBarItem {
		public static readonly DependencyProperty SpreadsheetControlProperty;
		public static readonly DependencyProperty EditValueProperty;
		EditValueChangedEventHandler onEditValueChanged;
		static FormatAsTableBarItem() {
			BarItemLinkCreator.Default.RegisterObject(typeof(FormatAsTableBarItem), typeof(FormatAsTableItemLink), arg => new FormatAsTableItemLink());
			Type ownerType = typeof(FormatAsTableBarItem);
			// Registered without metadata, so changing the control has no callback; it is only
			// read when the menu opens or an item is clicked.
			SpreadsheetControlProperty = DependencyPropertyManager.Register("SpreadsheetControl", typeof(SpreadsheetControl), ownerType);
			EditValueProperty = DependencyPropertyManager.Register("EditValue", typeof(object), ownerType, new FrameworkPropertyMetadata(null,
				FrameworkPropertyMetadataOptions.BindsTwoWayByDefault | FrameworkPropertyMetadataOptions.Journal,
				(d, e) => ((FormatAsTableBarItem)d).OnEditValueChanged(e.OldValue, e.NewValue),
				(d, e) => e, true, UpdateSourceTrigger.PropertyChanged));
		}
		[TypeConverter(typeof(ObjectConverter))]
		public object EditValue { get { return GetValue(EditValueProperty); } set { SetValue(EditValueProperty, value); } }
		public event EditValueChangedEventHandler EditValueChanged { add { onEditValueChanged += value; } remove { onEditValueChanged -= value; } }
		void RaiseEditValueChanged(object oldValue, object newValue) {
			if(this.onEditValueChanged != null)
				this.onEditValueChanged(this, new EditValueChangedEventArgs(oldValue,newValue));
		}
		void OnEditValueChanged(object oldValue, object newValue) {
			RaiseEditValueChanged(oldValue, newValue);
		}
		public SpreadsheetControl SpreadsheetControl { get { return (SpreadsheetControl)GetValue(SpreadsheetControlProperty); } set { SetValue(SpreadsheetControlProperty, value); } }
		/// <summary>
		/// Handlers move from the old menu to the new one; popups that are not a
		/// GalleryDropDownPopupMenu get no handlers.
		/// </summary>
		protected override void OnPopupControlChanged(IPopupControl oldValue, IPopupControl newValue) {
			GalleryDropDownPopupMenu oldMenu = oldValue as GalleryDropDownPopupMenu;
			if (oldMenu != null) {
				oldMenu.Opening -= OnMenuOpening;
				oldMenu.Closed -= OnMenuClosed;
			}
			base.OnPopupControlChanged(oldValue, newValue);
			GalleryDropDownPopupMenu newMenu = newValue as GalleryDropDownPopupMenu;
			if (newMenu == null)
				return;
			newMenu.Opening += OnMenuOpening;
			newMenu.Closed += OnMenuClosed;
		}
		/// <summary>
		/// Without a control or gallery the menu opens with whatever groups it already had and no
		/// click handler is added.
		/// </summary>
		void OnMenuOpening(object sender, System.ComponentModel.CancelEventArgs e) {
			if (this.SpreadsheetControl == null)
				return;
			Gallery gallery = ((GalleryDropDownPopupMenu)sender).Gallery;
			if (gallery == null)
				return;
			// A null or non-pivot result falls to the table style groups.
			ITableBase table = this.SpreadsheetControl.DocumentModel.ActiveSheet.TryGetActiveTableBase();
			if (table is PivotTable)
				gallery.GroupsSource = this.SpreadsheetControl.PivotTableStylePopupGalleryGroups;
			else
				gallery.GroupsSource = this.SpreadsheetControl.TableStylePopupGalleryGroups;
			// Added on each open and removed on Closed, so each open and close pair leaves no
			// extra handler behind.
			gallery.ItemClick += OnGalleryItemClick;
			// Only a string EditValue is checked; null or a view model leaves check marks as they
			// were.
			string styleName = EditValue as string;
			if (styleName != null)
				CheckItem(gallery, styleName);
		}
		void OnMenuClosed(object sender, EventArgs e) {
			Gallery gallery = ((GalleryDropDownPopupMenu)sender).Gallery;
			if (gallery == null)
				return;
			gallery.ItemClick -= OnGalleryItemClick;
		}
		/// <summary>
		/// Matches by exact string equality of the style name; every other item is unchecked.
		/// </summary>
		void CheckItem(Gallery gallery, string styleName) {
			foreach (GalleryItemGroup group in gallery.Groups) {
				foreach (GalleryItem item in group.Items) {
					TableStyleGalleryItemInfo itemInfo = item.Caption as TableStyleGalleryItemInfo;
					if (itemInfo != null && itemInfo.StyleName == styleName)
						item.IsChecked = true;
					else
						item.IsChecked = false;
				}
			}
		}
		void OnGalleryItemClick(object sender, GalleryItemEventArgs e) {
			TableStyleGalleryItemInfo galleryItemInfo = e.Item.Caption as TableStyleGalleryItemInfo;
			if (galleryItemInfo == null)
				return;
			// A string EditValue is simply replaced by the clicked style name; null or any other
			// value instead becomes a view model describing a new table.
			if (EditValue is string)
				EditValue = galleryItemInfo.StyleName;
			else
			{
				FormatAsTableViewModel model = new FormatAsTableViewModel(this.SpreadsheetControl);
				// The table reference is built from the active range of the current selection;
				// HasHeaders is set to false.
				model.Reference = InsertTableUICommand.GetReferenceCommon(this.SpreadsheetControl.DocumentModel.ActiveSheet.Selection.ActiveRange, this.SpreadsheetControl.DocumentModel.DataContext);
				model.Style = galleryItemInfo.StyleName;
				model.HasHeaders = false;
				EditValue = model;
			}
		}
	}
	[DevExpress.Xpf.Core.DXToolboxBrowsable(false)]
	public class FormatAsTableItemLink : BarSplitButtonItemLink {
		static FormatAsTableItemLink() {
			BarItemLinkControlCreator.Default.RegisterObject(typeof(FormatAsTableItemLink), typeof(FormatAsTableItemLinkControl), arg => new FormatAsTableItemLinkControl((FormatAsTableItemLink)arg));
		}
		/// <summary>
		/// Empty and does not call the base, so clicking the link itself triggers nothing.
		/// </summary>
		protected override void OnClick(IBarItemLinkControl linkControl) {
		}
	}
	[DevExpress.Xpf.Core.DXToolboxBrowsable(false)]
	public class FormatAsTableItemLinkControl : BarSplitButtonItemLinkControl {
		public FormatAsTableItemLinkControl(FormatAsTableItemLink link)
			: base(link) {
		}
	}
}
