/*
 * Builds a ribbon gallery of cell styles for a spreadsheet control and keeps its checked item in
 * step with a two-way EditValue. A CellStyleBarItemProvider gets this item as its owner. It is
 * pointed at the bound SpreadsheetControl's inner control on load or when that property changes,
 * and at null on unload. Through the owner members, ClearItems empties every group, AddItem files
 * each style into a category group, and EndUpdate sorts the groups. EndUpdate then publishes each
 * non-empty group to the drop-down gallery and concatenates them into one flat group for the
 * in-ribbon gallery. Clicking an item sets EditValue to the matching CellStyleBase, and each
 * EditValue change raises EditValueChanged and then checks the item with the same style index.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.ComponentModel;
using System.Collections.Generic;
using DevExpress.Utils.Serializing.Helpers;
using System.Collections.ObjectModel;
using DevExpress.Xpf.Bars;
using DevExpress.Utils;
using DevExpress.Xpf.Utils;
using System.Windows.Media;
using DevExpress.Xpf.Spreadsheet.Internal;
using DevExpress.XtraSpreadsheet;
using DevExpress.XtraSpreadsheet.Model;
using DevExpress.XtraSpreadsheet.Localization;
using System.Windows.Threading;
using DevExpress.Office.Internal;
using DevExpress.Xpf.Ribbon;
using DevExpress.Xpf.Editors;
using DevExpress.XtraSpreadsheet.Internal;
using DevExpress.Export.Xl;
using DevExpress.XtraPrinting.Native;
using System.Drawing;
using DevExpress.Office.Extensions;
using DevExpress.XtraPrinting.Native.Parameters;
using Color = System.Drawing.Color;
using Brush = System.Windows.Media.Brush;
namespace DevExpress.Xpf.Spreadsheet.UI {
	public class CellStyleGalleryBarItem : RibbonGalleryBarItem, IEditValueBarItem, ICellStyleBarItemOwner {
		/// <summary>
		/// AddItem drops custom styles beyond this count, so no more than 960 custom entries are
		/// shown; built-in categories have no cap.
		/// </summary>
		const int MaxCustomStylesCount = 960;
		public static readonly DependencyProperty SpreadsheetControlProperty;
		public static readonly DependencyProperty EditValueProperty;
		CellStyleBarItemProvider itemProvider;
		/// <summary>
		/// Single caption-less group for the in-ribbon Gallery; it is put into commonGroupInfos
		/// only at the end of EndUpdate, so between ClearItems and EndUpdate that gallery has no
		/// groups.
		/// </summary>
		CellStyleGalleryGroupInfo commonInfo;
		ObservableCollection<CellStyleGalleryGroupInfo> commonGroupInfos;
		CellStyleGalleryGroupInfo customInfo;
		CellStyleGalleryGroupInfo goodBadAndNeutralInfo;
		CellStyleGalleryGroupInfo dataAndModelInfo;
		CellStyleGalleryGroupInfo titlesAndHeadingsInfo;
		CellStyleGalleryGroupInfo themedCellStylesInfo;
		CellStyleGalleryGroupInfo numberFormatInfo;
		/// <summary>
		/// Group source of the DropDownGallery: one entry per non-empty category, in the order
		/// EndUpdate merges them (Custom, Good/Bad/Neutral, Data and Model, Titles and Headings,
		/// Themed, Number Format).
		/// </summary>
		ObservableCollection<CellStyleGalleryGroupInfo> dropDownGroupInfos;
		EditValueChangedEventHandler onEditValueChanged;
		static CellStyleGalleryBarItem() {
			// Registers the link type so a CellStyleGalleryBarItemLink is created for this item.
			BarItemLinkCreator.Default.RegisterObject(typeof(CellStyleGalleryBarItem), typeof(CellStyleGalleryBarItemLink), x => new CellStyleGalleryBarItemLink());
			Type ownerType = typeof(CellStyleGalleryBarItem);
			// The change callback re-points the item provider at the new control's inner control,
			// or at null when the property is cleared.
			SpreadsheetControlProperty = DependencyPropertyManager.Register("SpreadsheetControl", typeof(SpreadsheetControl), ownerType, new FrameworkPropertyMetadata(
				(d, e) => ((CellStyleGalleryBarItem)d).OnSpreadsheetControlChanged(e.OldValue as SpreadsheetControl, e.NewValue as SpreadsheetControl)));
			// EditValue binds two-way by default and pushes to its source on every change; the
			// coerce callback returns the value unchanged and animation is prohibited.
			EditValueProperty = DependencyPropertyManager.Register("EditValue", typeof(object), ownerType, new FrameworkPropertyMetadata(null,
				FrameworkPropertyMetadataOptions.BindsTwoWayByDefault | FrameworkPropertyMetadataOptions.Journal,
				(d, e) => ((CellStyleGalleryBarItem)d).OnEditValueChanged(e.OldValue, e.NewValue),
				(d, e) => e, true, UpdateSourceTrigger.PropertyChanged));
		}
		public CellStyleGalleryBarItem() {
			this.itemProvider = new CellStyleBarItemProvider(this);
			this.commonInfo = new CellStyleGalleryGroupInfo();
			this.commonGroupInfos = new ObservableCollection<CellStyleGalleryGroupInfo>();
			this.customInfo = CreateGroupInfo(XtraSpreadsheetStringId.DialogCellStyleCustom);
			this.goodBadAndNeutralInfo = CreateGroupInfo(XtraSpreadsheetStringId.DialogCellStyleGoodBadAndNeutral);
			this.dataAndModelInfo = CreateGroupInfo(XtraSpreadsheetStringId.DialogCellStyleDataAndModel);
			this.titlesAndHeadingsInfo = CreateGroupInfo(XtraSpreadsheetStringId.DialogCellStyleTitlesAndHeadings);
			this.themedCellStylesInfo = CreateGroupInfo(XtraSpreadsheetStringId.DialogCellStyleThemedCellStyles);
			this.numberFormatInfo = CreateGroupInfo(XtraSpreadsheetStringId.DialogCellStyleNumberForamt);
			this.dropDownGroupInfos = new ObservableCollection<CellStyleGalleryGroupInfo>();
		}
		public SpreadsheetControl SpreadsheetControl { get { return (SpreadsheetControl)GetValue(SpreadsheetControlProperty); } set { SetValue(SpreadsheetControlProperty, value); } }
		void OnSpreadsheetControlChanged(SpreadsheetControl oldValue, SpreadsheetControl newValue) {
			UpdateItemProvider(newValue);
		}
		[TypeConverter(typeof(ObjectConverter))]
		public object EditValue { get { return GetValue(EditValueProperty); } set { SetValue(EditValueProperty, value); } }
		public event EditValueChangedEventHandler EditValueChanged { add { onEditValueChanged += value; } remove { onEditValueChanged -= value; } }
		void RaiseEditValueChanged(object oldValue, object newValue) {
			if(this.onEditValueChanged != null)
				this.onEditValueChanged(this, new EditValueChangedEventArgs(oldValue, newValue));
		}
		void OnEditValueChanged(object oldValue, object newValue) {
			RaiseEditValueChanged(oldValue, newValue);
			CheckItems(newValue);
		}
		void CheckItems(object newValue) {
			// Deferred to a later dispatcher pass at Render priority, so the check runs after the
			// current call returns, for example after EndUpdate has finished filling the group
			// sources; newValue is captured, and a null or non-CellStyleBase value leaves check
			// marks untouched.
			this.Dispatcher.BeginInvoke(new Action(() => {
				CellStyleBase style = newValue as CellStyleBase;
				if (style != null) {
					CheckItem(this.Gallery, style);
					CheckItem(this.DropDownGallery, style);
				}
			}), DispatcherPriority.Render);
		}
		/// <summary>
		/// Visits every item of every group: only items whose caption info has the same StyleIndex
		/// end up checked, all others are unchecked; a null gallery is skipped.
		/// </summary>
		void CheckItem(Gallery gallery, CellStyleBase style) {
			if (gallery == null)
				return;
			foreach (GalleryItemGroup group in gallery.Groups) {
				foreach (GalleryItem item in group.Items) {
					CellStyleGalleryItemInfo itemInfo = item.Caption as CellStyleGalleryItemInfo;
					if (itemInfo != null && itemInfo.StyleIndex == style.StyleIndex)
						item.IsChecked = true;
					else
						item.IsChecked = false;
				}
			}
		}
		CellStyleGalleryGroupInfo CreateGroupInfo(XtraSpreadsheetStringId stringId) {
			CellStyleGalleryGroupInfo result = new CellStyleGalleryGroupInfo();
			result.Caption = XtraSpreadsheetLocalizer.GetString(stringId);
			return result;
		}
		protected override void OnGalleryChanged(Gallery oldValue) {
			base.OnGalleryChanged(oldValue);
			InitializeGallery(oldValue, Gallery, commonGroupInfos);
		}
		protected override void OnDropDownGalleryChanged(Gallery oldValue) {
			base.OnDropDownGalleryChanged(oldValue);
			InitializeGallery(oldValue, DropDownGallery, dropDownGroupInfos);
		}
		/// <summary>
		/// Unhooks the old gallery before hooking the new one, so a replaced gallery no longer
		/// raises clicks into this item; the new gallery takes its groups from the given
		/// collection.
		/// </summary>
		void InitializeGallery(Gallery oldValue, Gallery newValue, ObservableCollection<CellStyleGalleryGroupInfo> groupSource) {
			if (oldValue != null)
				oldValue.ItemClick -= OnGalleryItemClick;
			if (newValue != null) {
				newValue.GroupsSource = groupSource;
				newValue.ItemClick += OnGalleryItemClick;
			}
		}
		void OnGalleryItemClick(object sender, GalleryItemEventArgs e) {
			CellStyleGalleryItemInfo item = e.Item.Caption as CellStyleGalleryItemInfo;
			if (item != null && this.SpreadsheetControl != null) {
				// EditValue receives the model's style object looked up by index, not the item
				// info; the assignment runs OnEditValueChanged, which raises the event and
				// re-checks the gallery items.
				EditValue = this.SpreadsheetControl.DocumentModel.StyleSheet.CellStyles[item.StyleIndex];
			}
		}
		protected override void OnLoaded(object sender, RoutedEventArgs e) {
			base.OnLoaded(sender, e);
			UpdateItemProvider(this.SpreadsheetControl);
		}
		protected override void OnUnloaded(object sender, RoutedEventArgs e) {
			base.OnUnloaded(sender, e);
			UpdateItemProvider(null);
		}
		void UpdateItemProvider(SpreadsheetControl spreadsheet) {
			this.itemProvider.ChangeControl(spreadsheet != null ? spreadsheet.InnerControl : null);
		}
		#region ICellStyleBarItemOwner
		/// <summary>
		/// Always reports that the item is not in design mode.
		/// </summary>
		bool ICellStyleBarItemOwner.IsDesignMode { get { return false; } }
		/// <summary>
		/// Nothing to prepare here; groups are filled by AddItem and published only in EndUpdate.
		/// </summary>
		void ICellStyleBarItemOwner.BeginUpdate() {
		}
		void ICellStyleBarItemOwner.EndUpdate() {
			IComparer<CellStyleGalleryItemInfo> commonComparer = new ItemInfoComparer();
			MergeGroupInfos(customInfo, commonComparer);
			// Good/Bad/Neutral sorts the Normal style first; with no control, -1 is passed and the
			// group sorts by text alone unless an item's StyleIndex is -1.
			MergeGroupInfos(goodBadAndNeutralInfo, new GoodBadNormalItemInfoComparer(this.SpreadsheetControl != null ? this.SpreadsheetControl.DocumentModel.StyleSheet.CellStyles.Normal.StyleIndex : -1));
			MergeGroupInfos(dataAndModelInfo, commonComparer);
			MergeGroupInfos(titlesAndHeadingsInfo, commonComparer);
			MergeGroupInfos(themedCellStylesInfo, commonComparer);
			MergeGroupInfos(numberFormatInfo, commonComparer);
			// Added after all merges, so the flat group already holds every published group's
			// items in order; e.g. 2 custom and 3 Good/Bad/Neutral items give 5 items, the custom
			// ones first.
			commonGroupInfos.Add(commonInfo);
			// Items were rebuilt, so the current EditValue is checked again against the new items.
			CheckItems(EditValue);
		}
		void ICellStyleBarItemOwner.AddItem(CellStyleBase item) {
			CellStyleGalleryItemInfo itemInfo = new CellStyleGalleryItemInfo(item);
			// The category picks the target group; a category outside the six handled ones adds
			// nothing.
			StyleCategory category = BuiltInCellStyleCalculator.GetStyleCategory(item);
			if (category == StyleCategory.CustomStyles) {
				// With 959 custom items the next one is added (959 < 960); at 960 every further
				// custom style is skipped.
				if (customInfo.Items.Count < MaxCustomStylesCount)
					customInfo.AddItem(itemInfo);
			}
			else {
				if (category == StyleCategory.GoodBadAndNeutral)
					goodBadAndNeutralInfo.AddItem(itemInfo);
				else if (category == StyleCategory.DataAndModel)
					dataAndModelInfo.AddItem(itemInfo);
				else if (category == StyleCategory.TitlesAndHeadings)
					titlesAndHeadingsInfo.AddItem(itemInfo);
				else if (category == StyleCategory.ThemedCellStyles)
					themedCellStylesInfo.AddItem(itemInfo);
				else if (category == StyleCategory.NumberFormat)
					numberFormatInfo.AddItem(itemInfo);
			}
		}
		/// <summary>
		/// Must run before a new fill: EndUpdate adds to both group sources and appends to
		/// commonInfo, so a second fill without clearing would duplicate groups and items.
		/// </summary>
		void ICellStyleBarItemOwner.ClearItems() {
			commonGroupInfos.Clear();
			commonInfo.ClearItems();
			dropDownGroupInfos.Clear();
			customInfo.ClearItems();
			goodBadAndNeutralInfo.ClearItems();
			dataAndModelInfo.ClearItems();
			titlesAndHeadingsInfo.ClearItems();
			themedCellStylesInfo.ClearItems();
			numberFormatInfo.ClearItems();
		}
		#endregion
		/// <summary>
		/// Empty categories are skipped, so neither gallery shows an empty captioned group; sorting
		/// in place before AddRange gives the flat group the same sorted order.
		/// </summary>
		void MergeGroupInfos(CellStyleGalleryGroupInfo groupInfo, IComparer<CellStyleGalleryItemInfo> comparer) {
			if (groupInfo.Items.Count == 0)
				return;
			groupInfo.SortItems(comparer);
			dropDownGroupInfos.Add(groupInfo);
			commonInfo.AddRange(groupInfo.Items);
		}
		class ItemInfoComparer : IComparer<CellStyleGalleryItemInfo> {
			#region IComparer<CellStyleGalleryItemInfo> Members
			/// <summary>
			/// string.CompareTo compares by the current culture, so item order follows culture
			/// rules.
			/// </summary>
			public virtual int Compare(CellStyleGalleryItemInfo x, CellStyleGalleryItemInfo y) {
				return x.Text.CompareTo(y.Text);
			}
			#endregion
		}
		class GoodBadNormalItemInfoComparer : ItemInfoComparer {
			int normalStyleIndex;
			internal GoodBadNormalItemInfoComparer(int normalStyleIndex) {
				this.normalStyleIndex = normalStyleIndex;
			}
			#region IComparer<CellStyleGalleryItemInfo> Members
			/// <summary>
			/// Puts the Normal style before all others and sorts the rest by text; e.g. Neutral,
			/// Bad, Normal, Good becomes Normal, Bad, Good, Neutral.
			/// </summary>
			public override int Compare(CellStyleGalleryItemInfo x, CellStyleGalleryItemInfo y) {
				if (IsNormalText(x.StyleIndex)) {
					if (IsNormalText(y.StyleIndex))
						return 0;
					return -1;
				}
				if (IsNormalText(y.StyleIndex))
					return 1;
				return base.Compare(x, y);
			}
			#endregion
			bool IsNormalText(int styleIndex) {
				return styleIndex == normalStyleIndex;
			}
		}
	}
	public class CellStyleGalleryBarItemLink : RibbonGalleryBarItemLink {
		static CellStyleGalleryBarItemLink() {
			BarItemLinkControlCreator.Default.RegisterObject(typeof(CellStyleGalleryBarItemLink), typeof(CellStyleGalleryBarItemLinkControl), x => new CellStyleGalleryBarItemLinkControl());
		}
		public CellStyleGalleryBarItemLink() {
		}
	}
	public class CellStyleGalleryBarItemLinkControl : RibbonGalleryBarItemLinkControl {
		public CellStyleGalleryBarItemLinkControl()
			: base() {
			this.DefaultStyleKey = typeof(CellStyleGalleryBarItemLinkControl);
		}
	}
	/// <summary>
	/// Caption becomes the group header; Items is the live list that AddItem, AddRange, ClearItems
	/// and SortItems change in place.
	/// </summary>
	public class CellStyleGalleryGroupInfo {
		List<CellStyleGalleryItemInfo> items;
		public CellStyleGalleryGroupInfo() {
			this.items = new List<CellStyleGalleryItemInfo>();
		}
		public string Caption { get; set; }
		public List<CellStyleGalleryItemInfo> Items { get { return items; } }
		internal void AddItem(CellStyleGalleryItemInfo item) {
			items.Add(item);
		}
		internal void AddRange(IEnumerable<CellStyleGalleryItemInfo> range) {
			items.AddRange(range);
		}
		internal void ClearItems() {
			items.Clear();
		}
		internal void SortItems(IComparer<CellStyleGalleryItemInfo> comparer) {
			Items.Sort(comparer);
		}
	}
	public class CellStyleGalleryItemInfo : INotifyPropertyChanged {
		int styleIndex;
		string text;
		Brush background;
		CellStyleGalleryItemTextSettings textSettings;
		/// <summary>
		/// StyleIndex is kept so clicks and check marks can map the item back to a model style;
		/// display properties are computed once here.
		/// </summary>
		internal CellStyleGalleryItemInfo(CellStyleBase style) {
			this.styleIndex = style.StyleIndex;
			UpdateProperties(style);
		}
		public string Text {
			get { return text; }
			// The setters raise PropertyChanged only on a real change; Background and TextSettings
			// are compared by reference.
			private set {
				if (text == value)
					return;
				text = value;
				RaisePropertyChanged("Text");
			}
		}
		public Brush Background {
			get { return background; }
			private set {
				if (background == value)
					return;
				background = value;
				RaisePropertyChanged("Background");
			}
		}
		public CellStyleGalleryItemTextSettings TextSettings {
			get { return textSettings; }
			private set {
				if (textSettings == value)
					return;
				textSettings = value;
				RaisePropertyChanged("TextSettings");
			}
		}
		internal int StyleIndex {
			get { return styleIndex; }
		}
		void UpdateProperties(CellStyleBase style) {
			// Built-in styles show their localized built-in name; custom styles show their own
			// Name.
			this.Text = style.IsBuiltIn ? BuiltInCellStyleLocalizer.GetLocalizedName(((BuiltInCellStyle)style).BuiltInId) : style.Name;
			// Background stays null when the style does not apply a fill or the fill color is
			// transparent or empty; the brush is frozen, making it immutable.
			Color background = style.ApplyFill ? Cell.GetBackgroundColor(style.ActualFill) : DXColor.Empty;
			if (!DXColor.IsTransparentOrEmpty(background)) {
				Brush brush = new SolidColorBrush(background.ToWpfColor());
				brush.Freeze();
				this.Background = brush;
			}
			// The actual font is used whether or not ApplyFont is set, while the color falls back
			// to black when the font is not applied or has an empty color.
			Font actualFont = style.ActualFont.GetFontInfo().Font;
			Color fontColor = style.ApplyFont ? style.Font.Color : DXColor.Black;
			if (DXColor.IsEmpty(fontColor))
				fontColor = DXColor.Black;
			// Alignment falls back to Left when the style does not apply alignment.
			XlHorizontalAlignment alignment = style.ApplyAlignment ? style.Alignment.Horizontal : XlHorizontalAlignment.Left;
			this.TextSettings = TextInfoCalculator.CalculateCellStyleGalleryItemTextSettings(actualFont, fontColor, alignment);
		}
		public event PropertyChangedEventHandler PropertyChanged;
		void RaisePropertyChanged(string propertyName) {
			if (PropertyChanged != null)
				PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
		}
	}
	public class CellStyleGalleryItemTextSettings : TextSettingsBase {
		public Brush Foreground { get; set; }
		public TextTrimming TextTrimming { get; set; }
		public TextDecorationCollection TextDecorations { get; set; }
		public HorizontalAlignment HorizontalAlignment { get; set; }
		public CellStyleGalleryItemTextSettings() {
		}
	}
}
