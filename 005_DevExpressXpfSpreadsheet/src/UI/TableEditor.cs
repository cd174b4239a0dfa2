/*
 * Builds the table-style galleries for the spreadsheet ribbon and paints their previews. A group
 * collection is bound to one SpreadsheetControl by Initialize, which fills it at once and then
 * rebuilds it whenever a document is created, loaded or cleared, or its table styles change.
 * Subclasses decide the grouping: one flat group, or captioned Custom/Light/Medium/Dark groups.
 * Each item info carries display text, a style name and the control; TableStyleGalleryItem draws a
 * preview from those. TableStyleGalleryBarItem turns a gallery click into EditValue and later
 * ticks the item whose style name matches. Release must be called to drop the event subscriptions
 * and the control references.
 */
namespace DevExpress.Xpf.Spreadsheet.UI {
	using System;
	using System.Windows.Controls;
	using System.Windows;
	using DevExpress.Xpf.Ribbon;
	using DevExpress.Xpf.Bars;
	using DevExpress.XtraSpreadsheet.Localization;
	using DevExpress.Office.Model;
	using DevExpress.Office.Internal;
	using DevExpress.Utils;
	using DevExpress.Xpf.Utils;
	using System.Collections.ObjectModel;
	using System.Collections.Generic;
    using DevExpress.Office.Drawing;
    using DevExpress.Spreadsheet;
	using DevExpress.XtraSpreadsheet.Model;
    using System.ComponentModel;
	
	#region TableStyleGalleryGroupInfo
	/// <summary>
	/// A captioned group of gallery items. The list is created once and has no setter, so callers
	/// fill it in place through Items.
	/// </summary>
	public class TableStyleGalleryGroupInfo { 
		List<TableStyleGalleryItemInfo> items;
		public TableStyleGalleryGroupInfo() {
			this.items = new List<TableStyleGalleryItemInfo>();
		}
		public string Caption { get; set; }
		public List<TableStyleGalleryItemInfo> Items { get { return items; } }
	}
	#endregion
	#region TableStyleGalleryItemInfo
	/// <summary>
	/// Notifies only on real changes. The setters are internal, so only code in this assembly can
	/// change an item after it is created.
	/// </summary>
	public class TableStyleGalleryItemInfo : INotifyPropertyChanged {
		string text;
		string styleName;
		SpreadsheetControl spreadsheet;
		public string Text { 
			get { return this.text; }
			internal set {
				// Strings are compared by value, so assigning the same text again raises no
				// PropertyChanged.
				if(this.text == value)
					return;
				this.text = value;
				RaisePropertyChanged("Text");
			} 
		}
		public string StyleName {
			get { return this.styleName; }
			internal set {
				if(this.styleName == value)
					return;
				this.styleName = value;
				RaisePropertyChanged("StyleName");
			}
		}
		public SpreadsheetControl Spreadsheet {
			get { return this.spreadsheet; }
			internal set {
				if(this.spreadsheet == value)
					return;
				this.spreadsheet = value;
				RaisePropertyChanged("Spreadsheet");
			}
		}
		#region INotifyPropertyChanged Members
		public event PropertyChangedEventHandler PropertyChanged;
		void RaisePropertyChanged(string propertyName) {
			if(PropertyChanged != null)
				PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
		}
		#endregion
	}
	#endregion
	#region TableStyleGalleryGroupsBase
	/// <summary>
	/// Keeps the groups in step with the control's document. Subclasses supply the style-name
	/// prefixes, where custom style names come from, and how the groups are laid out.
	/// </summary>
	public abstract class TableStyleGalleryGroupsBase : ObservableCollection<TableStyleGalleryGroupInfo> {
		/// <summary>
		/// The style name given to the "header row only" entry that opens the light presets.
		/// </summary>
		protected const string nameIsNone = "None";
		protected const string customPrefix = "Custom";
		protected const string lightPrefix = "Light";
		protected const string mediumPrefix = "Medium";
		protected const string darkPrefix = "Dark";
		SpreadsheetControl control;
		protected abstract XtraSpreadsheetStringId StyleNameLocalizedPrefix { get; }
		protected abstract string StyleNamePrefix { get; }
		protected abstract IList<string> GetCustomStyleNames(DocumentModel model);
		protected abstract void PopulateGroups(IList<string> customStyleNames);
		/// <summary>
		/// The control must be stored before the first rebuild, since OnCollectionChanged reads it.
		/// Each call adds another set of event subscriptions.
		/// </summary>
		internal void Initialize(SpreadsheetControl control) {
			this.control = control;
			OnCollectionChanged(null, EventArgs.Empty);
			SubscribeControlEvents();
		}
		void SubscribeControlEvents() {
			// If the control or its model is missing here, nothing is subscribed and the
			// collection will not follow later document changes.
			if(control == null || control.DocumentModel == null)
				return;
			control.EmptyDocumentCreated += OnCollectionChanged;
			control.DocumentLoaded += OnCollectionChanged;
			// These two handlers attach to the model and style sheet that exist at this moment,
			// not to whatever the control holds later.
			control.DocumentModel.DocumentCleared += OnCollectionChanged;
			control.DocumentModel.StyleSheet.TableStyles.CollectionChanged += OnCollectionChanged;
		}
		void UnsubscribeControlEvents() {
			if(control == null || control.DocumentModel == null)
				return;
			control.EmptyDocumentCreated -= OnCollectionChanged;
			control.DocumentLoaded -= OnCollectionChanged;
			control.DocumentModel.DocumentCleared -= OnCollectionChanged;
			control.DocumentModel.StyleSheet.TableStyles.CollectionChanged -= OnCollectionChanged;
		}
		/// <summary>
		/// One handler serves all four events. It ignores sender and arguments and always rebuilds
		/// the whole collection.
		/// </summary>
		void OnCollectionChanged(object sender, EventArgs e) {
			if(control == null || control.DocumentModel == null)
				return;
			// While the model is in set-content mode the rebuild is skipped, and the collection
			// keeps its old groups until a later event arrives.
			if(control.DocumentModel.IsSetContentMode) {
				return;
			}
			// Clear resets the ObservableCollection, so bound galleries drop their old groups
			// before the new ones are added.
			Clear();
			PopulateGroups(GetCustomStyleNames(control.DocumentModel));
		}
		protected TableStyleGalleryGroupInfo CreateGroupInfo(XtraSpreadsheetStringId stringId) {
			TableStyleGalleryGroupInfo result = new TableStyleGalleryGroupInfo();
			result.Caption = XtraSpreadsheetLocalizer.GetString(stringId);
			return result;
		}
		/// <summary>
		/// A group without items is never added, so an empty custom section leaves no empty header.
		/// </summary>
		protected void AddGalleryItemGroup(TableStyleGalleryGroupInfo groupInfo) {
			if(groupInfo.Items.Count > 0)
				Add(groupInfo);
		}
		/// <summary>
		/// For custom styles the name shown and the style name applied are the same string.
		/// </summary>
		protected void PopulateCustomGalleryItems(IList<string> customStyleNames, TableStyleGalleryGroupInfo group) {
			if(customStyleNames != null && customStyleNames.Count > 0)
				foreach(string styleName in customStyleNames)
					group.Items.Add(CreateGalleryItemCore(styleName, styleName));
		}
		/// <summary>
		/// Only the light group gets the extra header-row-only item, which comes first with
		/// nameIsNone as its style name. Presets follow, numbered from 1.
		/// </summary>
		protected void PopulateGalleryItems(TableStyleGalleryGroupInfo group, string groupPrefix, XtraSpreadsheetStringId groupPrefixId, int presetsCount) {
			if(groupPrefix == lightPrefix)
				group.Items.Add(CreateGalleryItemCore(XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.TableStyleGalleryHeaderRowOnly), nameIsNone));
			for(int i = 0; i < presetsCount; i++)
				group.Items.Add(CreateGalleryItem(groupPrefix, groupPrefixId, i));
		}
		/// <summary>
		/// Creates its own captioned group, fills it, and adds it only if it has items.
		/// </summary>
		protected void PopulateGalleryItems(XtraSpreadsheetStringId categoryId, string groupPrefix, XtraSpreadsheetStringId namePartId, int presetsCount) {
			TableStyleGalleryGroupInfo groupInfo = CreateGroupInfo(categoryId);
			PopulateGalleryItems(groupInfo, groupPrefix, namePartId, presetsCount);
			AddGalleryItemGroup(groupInfo);
		}
		/// <summary>
		/// For example, with the common prefixes, groupPrefix "Light" and index 0 give idName "1"
		/// and style name "TableStyleLight1". The text is the localized schema word, a space, the
		/// localized group word, a space and "1".
		/// </summary>
		TableStyleGalleryItemInfo CreateGalleryItem(string groupPrefix, XtraSpreadsheetStringId groupPrefixId, int index) {
			string idName = (index + 1).ToString();
			string text = XtraSpreadsheetLocalizer.GetString(StyleNameLocalizedPrefix) + " " + XtraSpreadsheetLocalizer.GetString(groupPrefixId) + " " + idName;
			string styleName = StyleNamePrefix + groupPrefix + idName;
			return CreateGalleryItemCore(text, styleName);
		}
		/// <summary>
		/// Every item points back to the control so its preview can render. Release clears that
		/// reference.
		/// </summary>
		TableStyleGalleryItemInfo CreateGalleryItemCore(string text, string styleName) {
			TableStyleGalleryItemInfo item = new TableStyleGalleryItemInfo();
			item.Text = text;
			item.Spreadsheet = control;
			item.StyleName = styleName;
			return item;
		}
		/// <summary>
		/// Unsubscribes first, so no rebuild can run while items are being detached. It then clears
		/// each item's control reference before emptying the collection and forgetting the control.
		/// </summary>
		internal void Release() {
			UnsubscribeControlEvents();
			foreach(TableStyleGalleryGroupInfo groupInfo in this) {
				foreach(TableStyleGalleryItemInfo itemInfo in groupInfo.Items)
					itemInfo.Spreadsheet = null;
			}
			Clear();
			control = null;
		}
	}
	#endregion
	#region TableStyleGalleryGroupsCommon
	public abstract class TableStyleGalleryGroupsCommon : TableStyleGalleryGroupsBase {
		/// <summary>
		/// Preset counts per category. Because of the extra "None" entry, the light section holds
		/// 22 items.
		/// </summary>
		protected const int lightPresetsCount = 21;
		protected const int mediumPresetsCount = 28;
		protected const int darkPresetsCount = 11;
		protected override XtraSpreadsheetStringId StyleNameLocalizedPrefix { get { return XtraSpreadsheetStringId.TableStyleGalleryNameSchema; } }
		protected override string StyleNamePrefix { get { return "TableStyle"; } }
		protected override IList<string> GetCustomStyleNames(DocumentModel model) {
			return model.StyleSheet.TableStyles.GetExistingNonHiddenCustomTableStyleNames();
		}
	}
	#endregion
	#region TableStyleGalleryGroups
	/// <summary>
	/// Places everything in one uncaptioned group: custom styles first, then None, Light 1–21,
	/// Medium 1–28 and Dark 1–11. That makes 61 items plus one per custom style.
	/// </summary>
	public class TableStyleGalleryGroups : TableStyleGalleryGroupsCommon {
		protected override void PopulateGroups(IList<string> customStyleNames) {
			TableStyleGalleryGroupInfo customGroup = new TableStyleGalleryGroupInfo();
			PopulateCustomGalleryItems(customStyleNames, customGroup);
			PopulateGalleryItems(customGroup, lightPrefix, XtraSpreadsheetStringId.TableStyleGalleryLightGroup, lightPresetsCount);
			PopulateGalleryItems(customGroup, mediumPrefix, XtraSpreadsheetStringId.TableStyleGalleryMediumGroup, mediumPresetsCount);
			PopulateGalleryItems(customGroup, darkPrefix, XtraSpreadsheetStringId.TableStyleGalleryDarkGroup, darkPresetsCount);
			AddGalleryItemGroup(customGroup);
		}
	}
	#endregion
	#region TableStylePopupGalleryGroups
	/// <summary>
	/// Builds up to four captioned groups in this order: Custom (left out when there are no custom
	/// styles), then Light, Medium and Dark, each created and added by the category overload.
	/// </summary>
	public class TableStylePopupGalleryGroups : TableStyleGalleryGroupsCommon {
		protected override void PopulateGroups(IList<string> customStyleNames) {
			TableStyleGalleryGroupInfo customGroup = CreateGroupInfo(XtraSpreadsheetStringId.TableStyleGalleryCustomGroup);
			PopulateCustomGalleryItems(customStyleNames, customGroup);
			AddGalleryItemGroup(customGroup);
			PopulateGalleryItems(XtraSpreadsheetStringId.TableStyleGalleryLightCategory, lightPrefix, XtraSpreadsheetStringId.TableStyleGalleryLightGroup, lightPresetsCount);
			PopulateGalleryItems(XtraSpreadsheetStringId.TableStyleGalleryMediumCategory, mediumPrefix, XtraSpreadsheetStringId.TableStyleGalleryMediumGroup, mediumPresetsCount);
			PopulateGalleryItems(XtraSpreadsheetStringId.TableStyleGalleryDarkCategory, darkPrefix, XtraSpreadsheetStringId.TableStyleGalleryDarkGroup, darkPresetsCount);
		}
	}
	#endregion
	#region TableStyleGalleryItem
	/// <summary>
	/// Draws a preview of the table style named by StyleName, using the document of the control set
	/// in Spreadsheet.
	/// </summary>
	public class TableStyleGalleryItem : Control {
		#region Dependency properties
		public static readonly DependencyProperty SpreadsheetProperty;
		public static readonly DependencyProperty StyleNameProperty;
		static TableStyleGalleryItem() {
			Type ownerType = typeof(TableStyleGalleryItem);
			SpreadsheetProperty = DependencyPropertyManager.Register("Spreadsheet", typeof(SpreadsheetControl), ownerType);
			StyleNameProperty = DependencyPropertyManager.Register("StyleName", typeof(string), ownerType);
		}
		public TableStyleGalleryItem() {
			// Aliased edges keep the preview's thin grid lines sharp instead of anti-aliased.
			System.Windows.Media.RenderOptions.SetEdgeMode(this, System.Windows.Media.EdgeMode.Aliased);
		}
		public SpreadsheetControl Spreadsheet { get { return (SpreadsheetControl)GetValue(SpreadsheetProperty); } set { SetValue(SpreadsheetProperty, value); } }
		public string StyleName { get { return (string)GetValue(StyleNameProperty); } set { SetValue(StyleNameProperty, value); } }
		#endregion
		protected override void OnRender(System.Windows.Media.DrawingContext dc) {
			base.OnRender(dc);
			// Nothing is drawn until a control is set and its document has an active sheet.
			if (Spreadsheet == null || Spreadsheet.DocumentModel.ActiveSheet == null)
				return;
			TableStyleViewInfoPainter painter = new TableStyleViewInfoPainter(dc);
			// The view info is rebuilt on every render, so the preview reflects the style's
			// current state. Subclasses choose the view-info type by overriding CreateViewInfo.
			painter.Info = CreateViewInfo();
			painter.Draw(new Rect(0, 0, ActualWidth, ActualHeight));
		}
		protected virtual ITableStyleViewInfo CreateViewInfo() {
			return new TableStyleViewInfo(Spreadsheet.DocumentModel, StyleName);
		}
	}
	#endregion
	#region PivotTableStyleGalleryItem
	public class PivotTableStyleGalleryItem : TableStyleGalleryItem {
		protected override ITableStyleViewInfo CreateViewInfo() {
			return new PivotStyleViewInfo(Spreadsheet.DocumentModel, this.StyleName);
		}
	}
	#endregion
	/// <summary>
	/// Ribbon gallery item whose EditValue is the chosen table style name. A click on an item sets
	/// it, and setting it from outside ticks the matching item.
	/// </summary>
	public class TableStyleGalleryBarItem : RibbonGalleryBarItem, IEditValueBarItem {
		public static readonly DependencyProperty EditValueProperty;
		Editors.EditValueChangedEventHandler onEditValueChanged;
		static TableStyleGalleryBarItem() {
			// Registers the link type to create for this item. That link's own static constructor
			// registers the link control.
			BarItemLinkCreator.Default.RegisterObject(typeof(TableStyleGalleryBarItem), typeof(TableStyleGalleryBarItemLink), x => new TableStyleGalleryBarItemLink());
			Type ownerType = typeof(TableStyleGalleryBarItem);
			// EditValue binds two-way by default and is journaled. Each change goes through
			// OnEditValueChanged, and the coerce callback returns the value unchanged. The source
			// is updated on every property change.
			EditValueProperty = 
				DependencyPropertyManager.Register("EditValue", typeof(object), ownerType, 
				new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault | FrameworkPropertyMetadataOptions.Journal, 
				(d, e) => ((TableStyleGalleryBarItem)d).OnEditValueChanged(e.OldValue, e.NewValue), (d, e) => e, true, System.Windows.Data.UpdateSourceTrigger.PropertyChanged));
		}
		#region EditValue
		[TypeConverter(typeof(DevExpress.Utils.Serializing.Helpers.ObjectConverter))]
		public object EditValue { get { return GetValue(EditValueProperty); } set { SetValue(EditValueProperty, value); } }
		public event Editors.EditValueChangedEventHandler EditValueChanged {
			add { onEditValueChanged += value; }
			remove { onEditValueChanged -= value; }
		}
		void RaiseEditValueChanged(object oldValue, object newValue) {
			if (onEditValueChanged != null)
				onEditValueChanged(this, new Editors.EditValueChangedEventArgs(oldValue, newValue));
		}
		/// <summary>
		/// Listeners hear about the change before the check marks are updated.
		/// </summary>
		void OnEditValueChanged(object oldValue, object newValue) {
			RaiseEditValueChanged(oldValue, newValue);
			CheckItems(newValue);
		}
		void CheckItems(object newValue) {
			// The check marks are set later on the dispatcher at Render priority, not inside the
			// property-change callback. A non-string value, null included, leaves the current
			// check marks as they are.
			Dispatcher.BeginInvoke(new System.Action(() => {
				string styleName = newValue as string;
				if (styleName != null) {
					CheckItem(Gallery, styleName);
					CheckItem(DropDownGallery, styleName);
				}
			}), System.Windows.Threading.DispatcherPriority.Render);
		}
		/// <summary>
		/// Every item is touched: items whose info has the same style name are checked, and all
		/// others, including items without an info caption, are unchecked.
		/// </summary>
		void CheckItem(Gallery gallery, string styleName) {
			if (gallery == null)
				return;
			foreach (var group in gallery.Groups) {
				foreach (var item in group.Items) {
					var itemInfo = item.Caption as TableStyleGalleryItemInfo;
					if (itemInfo != null && itemInfo.StyleName == styleName)
						item.IsChecked = true;
					else item.IsChecked = false;
				}
			}
		}
		#endregion
		/// <summary>
		/// The main and drop-down galleries both send clicks to the same handler.
		/// </summary>
		protected override void OnGalleryChanged(Gallery oldValue) {
			base.OnGalleryChanged(oldValue);
			InitializeGallery(oldValue, Gallery);
		}
		protected override void OnDropDownGalleryChanged(Gallery oldValue) {
			base.OnDropDownGalleryChanged(oldValue);
			InitializeGallery(oldValue, DropDownGallery);
		}
		/// <summary>
		/// The handler is detached from the replaced gallery first, so a gallery no longer shown
		/// cannot change EditValue.
		/// </summary>
		void InitializeGallery(Gallery oldValue, Gallery newValue) {
			if (oldValue != null)
				oldValue.ItemClick -= new GalleryItemEventHandler(OnGalleryItemClick);
			if (newValue != null)
				newValue.ItemClick += new GalleryItemEventHandler(OnGalleryItemClick);
		}
		void OnGalleryItemClick(object sender, GalleryItemEventArgs e) {
			// The caption carries the item info. Setting EditValue raises EditValueChanged and
			// then updates the check marks through the property callback.
			TableStyleGalleryItemInfo itemInfo = e.Item.Caption as TableStyleGalleryItemInfo;
			if (itemInfo != null)
				this.EditValue = itemInfo.StyleName;
		}
	}
	public class TableStyleGalleryBarItemLinkControl : RibbonGalleryBarItemLinkControl {
		public TableStyleGalleryBarItemLinkControl() {
			// Points the control at the theme style keyed by this type instead of the base link
			// control's style.
			DefaultStyleKey = typeof(TableStyleGalleryBarItemLinkControl);
		}
	}
	public class TableStyleGalleryBarItemLink : RibbonGalleryBarItemLink {
		static TableStyleGalleryBarItemLink() {
			// Makes the bar manager create a TableStyleGalleryBarItemLinkControl for each link of
			// this type.
			BarItemLinkControlCreator.Default.RegisterObject(typeof(TableStyleGalleryBarItemLink), typeof(TableStyleGalleryBarItemLinkControl), x => new TableStyleGalleryBarItemLinkControl());
		}
	}
}
