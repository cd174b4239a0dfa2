/*
 * Exposes the chosen chart style as a two-way bindable EditValue on a ribbon gallery and keeps the
 * gallery's check marks in step with it. A click on an item whose DataContext is a
 * ChartStyleGalleryItemInfo writes that item's StyleIndex into EditValue. The property callback
 * then raises EditValueChanged and queues a check-mark pass on the dispatcher. When the Gallery is
 * replaced, the click and group handlers move from the old gallery to the new one. Adding groups
 * re-applies the current value. Static constructors register the link and link-control types so
 * the bar framework builds these subclasses.
 */
using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Windows;
using DevExpress.Xpf.Bars;
using DevExpress.Office.Internal;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Ribbon;
using DevExpress.Xpf.Utils;
using DevExpress.XtraSpreadsheet.Localization;
using DevExpress.Xpf.Printing;
namespace DevExpress.Xpf.Spreadsheet.UI {
    public class ChartStyleGalleryBarItem : RibbonGalleryBarItem, IEditValueBarItem {
        public static readonly DependencyProperty EditValueProperty;
        static ChartStyleGalleryBarItem() {
            BarItemLinkCreator.Default.RegisterObject(typeof(ChartStyleGalleryBarItem), typeof(ChartStyleGalleryBarItemLink), x => new ChartStyleGalleryBarItemLink());
            Type ownerType = typeof(ChartStyleGalleryBarItem);
            // Binds two-way by default and pushes to the source on every change. The change
            // callback forwards both old and new values, and the coerce callback returns the value
            // unchanged.
            EditValueProperty = DependencyPropertyManager.Register("EditValue", typeof(object), ownerType, new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault | FrameworkPropertyMetadataOptions.Journal,
                (d, e) => ((ChartStyleGalleryBarItem)d).OnEditValueChanged(e.OldValue, e.NewValue), (d, e) => e, true, System.Windows.Data.UpdateSourceTrigger.PropertyChanged));
        }
        [TypeConverter(typeof(Core.ObjectConverter))]
        public object EditValue {
            get { return GetValue(EditValueProperty); }
            set { SetValue(EditValueProperty, value); }
        }
        public event EditValueChangedEventHandler EditValueChanged;
        private void RaiseEditValueChanged(object oldValue, object newValue) {
            if(EditValueChanged != null)
                EditValueChanged(this, new EditValueChangedEventArgs(oldValue, newValue));
        }
        private void OnEditValueChanged(object oldValue, object newValue) {
            RaiseEditValueChanged(oldValue, newValue);
            CheckItems(newValue);
        }
        private void CheckItems(object newValue) {
            // Deferred to Loaded priority rather than run inline, so it applies after the current
            // dispatcher work, such as groups still being added.
            Dispatcher.BeginInvoke(new Action(() => {
                // Null maps to 0, and any value of 0 or less leaves the current checks as they
                // are. A non-int boxed value throws at the cast. Example: a value of 3 checks the
                // item with StyleIndex 3.
                int styleIndex = (newValue != null) ? (int)newValue : 0;
                        if(styleIndex > 0)
                            CheckItem(Gallery, styleIndex);
                    }), System.Windows.Threading.DispatcherPriority.Loaded);
        }
        private void CheckItem(Gallery gallery, int styleIndex) {
            if (gallery == null)
                return;
            foreach (GalleryItemGroup group in gallery.Groups) {
                foreach (GalleryItem item in group.Items) {
                    ChartStyleGalleryItemInfo info = item.DataContext as ChartStyleGalleryItemInfo;
                    // Every item is assigned, so a previously checked item is cleared. Items
                    // without a ChartStyleGalleryItemInfo are always left unchecked.
                    item.IsChecked = info != null && info.StyleIndex == styleIndex;
                }
            }
        }
        protected override void OnGalleryChanged(Gallery oldValue) {
            base.OnGalleryChanged(oldValue);
            InitializeGallery(oldValue, Gallery);
        }
        /// <summary>
        /// Detaches from the old gallery before attaching to the new one, so a discarded gallery
        /// neither keeps this item alive nor writes EditValue.
        /// </summary>
        void InitializeGallery(Gallery oldValue, Gallery newValue) {
            if (oldValue != null) {
                oldValue.Groups.CollectionChanged -= OnGroupsCollectionChanged;
                oldValue.ItemClick -= OnGalleryItemClick;
            }
            if (newValue != null) {
                newValue.Groups.CollectionChanged += OnGroupsCollectionChanged;
                newValue.ItemClick += OnGalleryItemClick;
            }
        }
        void OnGroupsCollectionChanged(object sender, NotifyCollectionChangedEventArgs e) {
            // Only additions with a value already set trigger a re-check; removals, and any change
            // made while EditValue is null, do nothing.
            if (e.NewItems != null && EditValue != null)
                CheckItems(EditValue);
        }
        void OnGalleryItemClick(object sender, GalleryItemEventArgs e) {
            ChartStyleGalleryItemInfo item = e.Item.DataContext as ChartStyleGalleryItemInfo;
            if (item != null)
                EditValue = item.StyleIndex;
        }
    }
    public class ChartStyleGalleryBarItemLink : RibbonGalleryBarItemLink {
        static ChartStyleGalleryBarItemLink() {
            BarItemLinkControlCreator.Default.RegisterObject(typeof(ChartStyleGalleryBarItemLink), typeof(ChartStyleGalleryBarItemLinkControl), x => new ChartStyleGalleryBarItemLinkControl());
        }
    }
    public class ChartStyleGalleryBarItemLinkControl : RibbonGalleryBarItemLinkControl {
        public ChartStyleGalleryBarItemLinkControl() {
            DefaultStyleKey = typeof(ChartStyleGalleryBarItemLinkControl);
        }
    }
}
