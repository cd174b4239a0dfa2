/*
 * Builds the single group of chart style thumbnails shown in the gallery, based on the chart
 * currently selected in a SpreadsheetControl. Initialize stores the control, creates a private
 * DocumentModel used only for rendering, populates once, and subscribes to selection, chart-type,
 * active-sheet and load events; Release undoes this. On each rebuild, the selected chart's first
 * view is copied into a new chart in the private model and rendered to one strip image. Each item
 * then crops its own tile from that strip. The collection is cleared and refilled with one new
 * group every time.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using DevExpress.Office;
using DevExpress.Spreadsheet;
using DevExpress.Utils;
using DevExpress.Xpf.Core;
using DevExpress.XtraSpreadsheet.Internal;
using DevExpress.XtraSpreadsheet.Localization;
using DevExpress.XtraSpreadsheet.Model;
using DevExpress.XtraSpreadsheet.Services;
namespace DevExpress.Xpf.Spreadsheet.UI {
    public class ChartStyleGalleryGroups : ObservableCollection<ChartStyleGalleryGroupInfo> {
        SpreadsheetControl control;
        /// <summary>
        /// The chart used for the last rebuild. IsChartSelected compares against it to skip
        /// re-rendering when the same chart is selected again.
        /// </summary>
        Chart chart = null;
        /// <summary>
        /// Both the number of tiles cropped from the strip and the number of items created. Items
        /// get StyleIndex 1 through 48.
        /// </summary>
        public const int presetsCount = 48;
        DocumentModel thumbnailDocumentModel;
        ImageSource chartStylesImage;
        /// <summary>
        /// Must run before any other member. The chart is reset so the first populate renders
        /// whatever chart is selected.
        /// </summary>
        internal void Initialize(SpreadsheetControl control) {
            this.control = control;
            this.thumbnailDocumentModel = new DocumentModel();
            this.chart = null;
            this.PopulateGalleryGroup();
            this.SubscribeControlEvents();
        }
        void SubscribeControlEvents() {
            // Subscription is skipped entirely if, at this moment, there is no active sheet or its
            // DrawingObjects is null. In that case the gallery does not follow later changes.
            // Unsubscribe uses the same guards.
            if (this.control == null || this.control.DocumentModel == null)
                return;
            InternalSheetBase sheet = this.control.DocumentModel.GetActiveSheetCore();
            if (sheet == null || sheet.DrawingObjects == null)
                return;
            this.control.DocumentModel.InnerSelectionChanged += OnInnerSelectionChanged;
            this.control.DocumentModel.InnerChartTypeChanged += OnInnerChartTypeChanged;
            this.control.DocumentModel.ActiveSheetChanged += OnActiveSheetChanged;
            this.control.DocumentLoaded += OnDocumentLoaded;
        }
        void UnsubscribeControlEvents() {
            if (this.control == null || this.control.DocumentModel == null)
                return;
            InternalSheetBase sheet = this.control.DocumentModel.GetActiveSheetCore();
            if (sheet == null || sheet.DrawingObjects == null)
                return;
            this.control.DocumentModel.InnerSelectionChanged -= OnInnerSelectionChanged;
            this.control.DocumentModel.InnerChartTypeChanged -= OnInnerChartTypeChanged;
            this.control.DocumentModel.ActiveSheetChanged -= OnActiveSheetChanged;
            this.control.DocumentLoaded -= OnDocumentLoaded;
        }
        void OnInnerSelectionChanged(object sender, EventArgs e) {
            this.PopulateGalleryGroup();
        }
        void OnInnerChartTypeChanged(object sender, EventArgs e) {
            // Calls the core builder directly, bypassing the same-chart check, because the
            // selected chart's own type changed and its thumbnails must be redrawn.
            this.PopulateGalleryGroupCore();
        }
        void OnActiveSheetChanged(object sender, ActiveSheetChangedEventArgs e) {
            if (this.control == null || this.control.DocumentModel == null)
                return;
            this.PopulateGalleryGroup();
        }
        void OnDocumentLoaded(object sender, EventArgs e) {
            if (this.control == null || this.control.DocumentModel == null)
                return;
            InternalSheetBase activeSheet = ((InnerSpreadsheetDocumentServer)this.control.InnerControl).DocumentModel.GetActiveSheetCore();
            // On load, a rebuild happens only when the active sheet is a chartsheet.
            if (activeSheet is DevExpress.XtraSpreadsheet.Model.Chartsheet)
                this.PopulateGalleryGroup();
        }
        /// <summary>
        /// Returns true only for a newly selected chart with at most one drawing selected, and
        /// records that chart as a side effect. Deselecting does not clear the stored chart, so
        /// reselecting the same chart returns false.
        /// </summary>
        bool IsChartSelected() {
            if (this.control == null || this.control.DocumentModel == null)
                return false;
            InternalSheetBase activeSheet = ((InnerSpreadsheetDocumentServer)this.control.InnerControl).DocumentModel.GetActiveSheetCore();
            if (activeSheet == null)
                return false;
            SheetViewSelectionBase selection = activeSheet.Selection;
            if (selection == null || selection.SelectedChart == null)
                return false;
            if (selection.SelectedDrawingIndexes.Count > 1)
                return false;
            if (this.chart != null && this.chart == selection.SelectedChart)
                return false;
            this.chart = selection.SelectedChart;
            return this.chart != null;
        }
        void PopulateGalleryGroup() {
            if (!this.IsChartSelected())
                return;
            this.PopulateGalleryGroupCore();
        }
        void PopulateGalleryGroupCore() {
            // The group is fully built before Clear and Add, so the collection is empty only
            // between those two calls.
            ChartStyleGalleryGroupInfo galleryGroup = new ChartStyleGalleryGroupInfo();
            this.PopulateGalleryItems(galleryGroup);
            this.Clear();
            this.Add(galleryGroup);
        }
        void PopulateGalleryItems(ChartStyleGalleryGroupInfo group) {
            // Rendered once per rebuild; all 48 items crop from this one image.
            this.chartStylesImage = this.GetChartStylesImage();
            for (int i = 0; i < presetsCount; i++)
                group.Items.Add(CreateGalleryItem(i));
        }
        ChartStyleGalleryItemInfo CreateGalleryItem(int index) {
            return new ChartStyleGalleryItemInfo(control, index, GetChartStyleItemImage(index));
        }
        ImageSource GetChartStyleItemImage(int index) {
            int canvasWidth = (int)ChartStyleImageCreator.ImageSize.Width;
            int canvasHeight = (int)ChartStyleImageCreator.ImageSize.Height;
            int padWidth = 8;
            // The W/2 terms cancel, so x = W*index + 8 and y = 8, with tiles W-16 by H-16. For
            // example, if W were 100, index 2 would give x = 208 and width 84, trimming the
            // 8-pixel padding on both sides.
            int x = canvasWidth / 2 + canvasWidth * index - (canvasWidth / 2 - padWidth);
            int y = canvasHeight / 2 - (canvasHeight / 2 - padWidth);
            int width = canvasWidth - padWidth * 2;
            int height = canvasHeight - padWidth * 2;
            Int32Rect rect = new Int32Rect(x, y, width, height);
            // With no strip bitmap (the chart gave no image) the item gets no thumbnail.
            BitmapSource stylesBitmap = this.chartStylesImage as BitmapSource;
            if (stylesBitmap == null)
                return null;
            return new CroppedBitmap(stylesBitmap, rect);
        }
        ImageSource GetChartStylesImage() {
            ChartStyleImageCreator imageCreator = new ChartStyleImageCreator(this.thumbnailDocumentModel);
            return this.CalculateChartImage(imageCreator, this.chart);
        }
        ImageSource CalculateChartImage(ChartStyleImageCreator creator, Chart chart) {
            if (this.thumbnailDocumentModel == null)
                return null;
            // Borrows the live document's chart controller factory for rendering. The finally
            // block removes it again, even if rendering throws, so the private model does not keep
            // it between calls.
            IChartControllerFactoryService chartControllerFactory = chart.DocumentModel.GetService<IChartControllerFactoryService>();
            if (chartControllerFactory != null)
                this.thumbnailDocumentModel.AddService(typeof(IChartControllerFactoryService), chartControllerFactory);
            try {
                Chart exampleChart = CreateThumbnailChart(chart);
                if (exampleChart == null)
                    return null;
                return creator.CreateChartImage(exampleChart);
            }
            finally {
                if (chartControllerFactory != null)
                    this.thumbnailDocumentModel.RemoveService(typeof(IChartControllerFactoryService));
            }
        }
        Chart CreateThumbnailChart(Chart originalChart) {
            this.thumbnailDocumentModel.BeginSetContent();
            try {
                // Clones the live document's theme, so the thumbnail colors follow the workbook's
                // theme.
                this.thumbnailDocumentModel.OfficeTheme = ((InnerSpreadsheetDocumentServer)control.InnerControl).DocumentModel.OfficeTheme.Clone();
                this.thumbnailDocumentModel.Sheets.Add(this.thumbnailDocumentModel.CreateWorksheet());
                this.thumbnailDocumentModel.ActiveSheetIndex = 0;
                Chart result = new Chart(this.thumbnailDocumentModel.ActiveSheet);
                result.BeginUpdate();
                try {
                    // Only the first view of the original chart is copied. A null view yields no
                    // strip image, and so no thumbnails.
                    IChartView view = CreateThumbnailView(result, originalChart.Views[0]);
                    if (view == null)
                        return null;
                    result.Views.Add(view);
                }
                finally {
                    result.EndUpdate();
                }
                return result;
            }
            finally {
                this.thumbnailDocumentModel.EndSetContent(DevExpress.XtraSpreadsheet.Model.DocumentModelChangeType.None);
            }
        }
        IChartView CreateThumbnailView(Chart targetChart, IChartView originalView) {
            ChartViewThumbnailFactory factory = new ChartViewThumbnailFactory(targetChart);
            // The original view dispatches to the factory method for its concrete type. SetupChart
            // then finishes the target chart, and Result may be null.
            originalView.Visit(factory);
            factory.SetupChart();
            return factory.Result;
        }
        internal void Release() {
            this.UnsubscribeControlEvents();
            // Clears the underlying list directly, which raises no CollectionChanged. After
            // Release, Initialize must run again before further use.
            this.Items.Clear();
            this.chart = null;
            this.thumbnailDocumentModel = null;
            this.control = null;
        }
    }
    public class ChartStyleGalleryGroupInfo {
        List<ChartStyleGalleryItemInfo> items;
        public ChartStyleGalleryGroupInfo() {
            this.items = new List<ChartStyleGalleryItemInfo>();
        }
        public string Caption { get; set; }
        public List<ChartStyleGalleryItemInfo> Items { get { return this.items; } }
    }
    public class ChartStyleGalleryItemInfo {
        #region Fields
        int styleIndex;
        #endregion
        public ChartStyleGalleryItemInfo(SpreadsheetControl control, int index, ImageSource image) {
            Guard.ArgumentNotNull(control, "control");
            // The zero-based position becomes a one-based StyleIndex, so 0 never names a style,
            // matching the check pass that ignores values of 0 or less. For example, index 4 gives
            // StyleIndex 5 and a hint ending in "5".
            styleIndex = index + 1;
            this.Hint = string.Format("{0} {1}", XtraSpreadsheetLocalizer.GetString(XtraSpreadsheetStringId.ChartStyle), (index + 1).ToString());
            this.Image = image;
        }
        public int StyleIndex { get { return this.styleIndex; } }
        public string Hint { get; set; }
        public ImageSource Image { get; set; }
    }
}
