// Stand-in for DevExpress.XtraReports.UI (DevExpress.XtraReports.v19.1): the report object model - reports,
// bands, tables, rows, cells, labels, page info, styles and data bindings - as the suite builds its printouts.
// The objects keep what is set on them; no page is laid out or drawn (CreateDocument makes no pages).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using DevExpress.XtraPrinting;

namespace DevExpress.XtraReports.UI
{
    /// <summary>A value of a data field bound to a property of a control ("Text", "Font", "Padding"...).</summary>
    public class XRBinding
    {
        public XRBinding(string propertyName, object dataSource, string dataMember) : this(propertyName, dataSource, dataMember, "") { }
        public XRBinding(string propertyName, object dataSource, string dataMember, string formatString)
        { PropertyName = propertyName; DataSource = dataSource; DataMember = dataMember; FormatString = formatString; }
        public string PropertyName { get; private set; }
        public object DataSource { get; set; }
        public string DataMember { get; set; }
        public string FormatString { get; set; }
    }

    public class XRBindingCollection : Collection<XRBinding>
    {
        public void AddRange(XRBinding[] bindings) { foreach (var b in bindings) Add(b); }
        public XRBinding this[string propertyName] { get { return this.FirstOrDefault(b => b.PropertyName == propertyName); } }
    }

    public class XRControlCollection : Collection<XRControl>
    {
        readonly XRControl owner;
        internal XRControlCollection(XRControl owner) { this.owner = owner; }
        public void AddRange(XRControl[] controls) { foreach (var c in controls) Add(c); }
        protected override void InsertItem(int index, XRControl item) { item.Parent = owner; base.InsertItem(index, item); }
    }

    /// <summary>An element of a report: its place, size, text, look and bindings.</summary>
    public class XRControl : Component
    {
        public XRControl() { Controls = new XRControlCollection(this); }
        public string Name { get; set; }
        public virtual string Text { get; set; }
        public float LeftF { get; set; }
        public float TopF { get; set; }
        public virtual float WidthF { get; set; }
        public virtual float HeightF { get; set; }
        public float RightF { get { return LeftF + WidthF; } }
        public float BottomF { get { return TopF + HeightF; } }
        public int Left { get { return (int)LeftF; } set { LeftF = value; } }
        public int Height { get { return (int)HeightF; } set { HeightF = value; } }
        public DevExpress.Utils.PointFloat LocationFloat { get { return new DevExpress.Utils.PointFloat(LeftF, TopF); } set { LeftF = value.X; TopF = value.Y; } }
        public PointF LocationF { get { return new PointF(LeftF, TopF); } set { LeftF = value.X; TopF = value.Y; } }
        public SizeF SizeF { get { return new SizeF(WidthF, HeightF); } set { WidthF = value.Width; HeightF = value.Height; } }
        public Size Size { get { return new Size((int)WidthF, (int)HeightF); } set { WidthF = value.Width; HeightF = value.Height; } }
        public Font Font { get; set; }
        public Color ForeColor { get; set; } = Color.Black;
        public Color BackColor { get; set; } = Color.Transparent;
        public Color BorderColor { get; set; } = Color.Black;
        public BorderSide Borders { get; set; }
        public float BorderWidth { get; set; } = 1;
        public BorderDashStyle BorderDashStyle { get; set; }
        public PaddingInfo Padding { get; set; }
        public TextAlignment TextAlignment { get; set; }
        public bool Multiline { get; set; }
        public bool WordWrap { get; set; } = true;
        public bool CanGrow { get; set; } = true;
        public bool CanShrink { get; set; }
        public bool Visible { get; set; } = true;
        public string Bookmark { get; set; }
        public string StyleName { get; set; }
        public string XlsxFormatString { get; set; }
        public string TextFormatString { get; set; }
        public object Tag { get; set; }
        public XRControlCollection Controls { get; private set; }
        public XRBindingCollection DataBindings { get; } = new XRBindingCollection();
        public XRControl Parent { get; internal set; }
        public XtraReportBase Report { get { var p = this; while (p != null && !(p is XtraReportBase)) p = p.Parent; return p as XtraReportBase; } }
        public event PrintEventHandler BeforePrint;
        protected void OnBeforePrint(PrintEventArgs e) { BeforePrint?.Invoke(this, e); }
        /// <summary>Which of the control's own look settings win over its style's.</summary>
        public StylePriority StylePriority { get; } = new StylePriority();
        // Raised by a report preview when the user clicks the control; no preview runs here.
        public event PreviewMouseEventHandler PreviewClick;
        public event PreviewMouseEventHandler PreviewDoubleClick;
        public event PreviewMouseEventHandler PreviewMouseDown;
    }

    public class StylePriority
    {
        public bool UseBackColor { get; set; } = true;
        public bool UseBorders { get; set; } = true;
        public bool UseFont { get; set; } = true;
        public bool UseForeColor { get; set; } = true;
        public bool UseTextAlignment { get; set; } = true;
    }

    public delegate void PreviewMouseEventHandler(object sender, PreviewMouseEventArgs e);

    public class PreviewMouseEventArgs : EventArgs { }

    /// <summary>Rich text kept as the RTF string it is given.</summary>
    public class XRRichText : XRFieldEmbeddableControl
    {
        public string SerializableRtfString { get; set; }
    }

    public class XRFieldEmbeddableControl : XRControl { }

    public class XRLabel : XRFieldEmbeddableControl
    {
        public bool AutoWidth { get; set; }
        public string Summary { get; set; }
    }

    public class XRPageInfo : XRControl
    {
        /// <summary>
        /// No page number is computed here, so Text stays as set and an export writes nothing for
        /// this control unless Text is given.
        /// </summary>
        public PageInfo PageInfo { get; set; } = PageInfo.NumberOfTotal;
        public string Format { get; set; }
        public string TextFormatStringPage { get; set; }
        public int StartPageNumber { get; set; } = 1;
    }

    public class XRPageBreak : XRControl { }

    /// <summary>A cell; with Weight set, its width is its share of the row.</summary>
    public class XRTableCell : XRLabel
    {
        /// <summary>
        /// Weight is only stored and WidthF is not derived from it, while in DevExpress a cell's
        /// width is its weight's share of the row.
        /// </summary>
        public double Weight { get; set; } = 1;
        public int RowSpan { get; set; } = 1;
        public XRTableRow Row { get { return Parent as XRTableRow; } }
    }

    public class XRTableCellCollection : Collection<XRTableCell>
    {
        readonly XRTableRow owner;
        internal XRTableCellCollection(XRTableRow owner) { this.owner = owner; }
        public void AddRange(XRTableCell[] cells) { foreach (var c in cells) Add(c); }
        protected override void InsertItem(int index, XRTableCell item) { item.Parent = owner; base.InsertItem(index, item); }
    }

    public class XRTableRow : XRControl
    {
        public XRTableRow() { Cells = new XRTableCellCollection(this); }
        public XRTableCellCollection Cells { get; private set; }
        public double Weight { get; set; } = 1;
        public XRTable Table { get { return Parent as XRTable; } }
    }

    public class XRTableRowCollection : Collection<XRTableRow>
    {
        readonly XRTable owner;
        internal XRTableRowCollection(XRTable owner) { this.owner = owner; }
        public void AddRange(XRTableRow[] rows) { foreach (var r in rows) Add(r); }
        public XRTableRow LastRow { get { return Count == 0 ? null : this[Count - 1]; } }
        public XRTableRow FirstRow { get { return Count == 0 ? null : this[0]; } }
        protected override void InsertItem(int index, XRTableRow item) { item.Parent = owner; base.InsertItem(index, item); }
    }

    /// <summary>A table; its height is the sum of its rows' heights (25 where a row sets none).</summary>
    public class XRTable : XRControl
    {
        float height = -1;
        public XRTable() { Rows = new XRTableRowCollection(this); }
        public XRTableRowCollection Rows { get; private set; }
        public override float HeightF
        {
            // Once HeightF is set, that value is returned and the rows keep their heights, whereas
            // DevExpress resizes rows with the table. While it is unset, rows of 30 and 0 give 30
            // + 25 = 55.
            get { return height >= 0 ? height : Rows.Sum(r => r.HeightF > 0 ? r.HeightF : 25f); }
            set { height = value; }
        }
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class XRControlStyle : Component
    {
        public string Name { get; set; }
        public Font Font { get; set; }
        public Color ForeColor { get; set; }
        public Color BackColor { get; set; }
        public Color BorderColor { get; set; }
        public BorderSide Borders { get; set; }
        public float BorderWidth { get; set; }
        public PaddingInfo Padding { get; set; }
        public TextAlignment TextAlignment { get; set; }
    }

    public class XRControlStyleCollection : Collection<XRControlStyle>
    {
        public XRControlStyle this[string name] { get { return this.FirstOrDefault(s => s.Name == name); } }
        public void AddRange(XRControlStyle[] styles) { foreach (var s in styles) Add(s); }
    }

    public class Band : XRControl
    {
        public bool Expanded { get; set; } = true;
        public bool KeepTogether { get; set; }
    }

    public class DetailBand : Band { }
    public class TopMarginBand : Band { }
    public class BottomMarginBand : Band { }
    public class PageHeaderBand : Band { }
    public class PageFooterBand : Band { }
    public class ReportHeaderBand : Band { }
    public class ReportFooterBand : Band { }
    public class GroupHeaderBand : Band { }
    public class GroupFooterBand : Band { }

    public class BandCollection : Collection<Band>
    {
        readonly XtraReportBase owner;
        internal BandCollection(XtraReportBase owner) { this.owner = owner; }
        public void AddRange(Band[] bands) { foreach (var b in bands) Add(b); }
        protected override void InsertItem(int index, Band item) { item.Parent = owner; base.InsertItem(index, item); }
        public T GetBandByType<T>() where T : Band { return this.OfType<T>().FirstOrDefault(); }
    }

    public class CalculatedField : Component
    {
        public CalculatedField() { }
        public CalculatedField(object dataSource, string dataMember) { DataSource = dataSource; DataMember = dataMember; }
        public string Name { get; set; }
        public string Expression { get; set; }
        public object DataSource { get; set; }
        public string DataMember { get; set; }
        public FieldType FieldType { get; set; }
        public string DisplayName { get; set; }
        /// <summary>Asks the handlers for the field's value in a row.</summary>
        public event GetValueEventHandler GetValue;
        /// <summary>
        /// Expression is ignored, whereas DevExpress evaluates it. The value comes only from
        /// GetValue handlers and is null when there are none.
        /// </summary>
        public object Evaluate(object row) { var e = new GetValueEventArgs(row); GetValue?.Invoke(this, e); return e.Value; }
    }

    public class GetValueEventArgs : EventArgs
    {
        public GetValueEventArgs(object row) { Row = row; }
        public object Row { get; private set; }
        public object Value { get; set; }
        public object GetColumnValue(string name) { return Row == null ? null : TypeDescriptor.GetProperties(Row)[name]?.GetValue(Row); }
    }
    public delegate void GetValueEventHandler(object sender, GetValueEventArgs e);

    public enum FieldType { None, String, DateTime, TimeSpan, Byte, Int16, Int32, Float, Double, Decimal, Boolean, Guid }

    public class CalculatedFieldCollection : Collection<CalculatedField>
    {
        public void AddRange(CalculatedField[] fields) { foreach (var f in fields) Add(f); }
    }

    /// <summary>A report or detail report: its bands and data.</summary>
    public class XtraReportBase : Band
    {
        public XtraReportBase() { Bands = new BandCollection(this); }
        public BandCollection Bands { get; private set; }
        public object DataSource { get; set; }
        public string DataMember { get; set; }
        public string FilterString { get; set; }
    }

    public class DetailReportBand : XtraReportBase
    {
        public int Level { get; set; }
    }

    /// <summary>A report: page settings and bands. Exports write the report's text content, one line per table row.</summary>
    public class XtraReport : XtraReportBase, ISupportInitialize, DevExpress.XtraReports.IReport
    {
        readonly PrintingSystem printingSystem = new PrintingSystem();
        public Margins Margins { get { return printingSystem.PageSettings.Margins; } set { printingSystem.PageSettings.Margins = value; } }
        public PaperKind PaperKind { get { return printingSystem.PageSettings.PaperKind; } set { printingSystem.PageSettings.PaperKind = value; } }
        public bool Landscape { get { return printingSystem.PageSettings.Landscape; } set { printingSystem.PageSettings.Landscape = value; } }
        int pageWidth = -1, pageHeight = -1;
        /// <summary>Page size in hundredths of an inch: set for a custom paper, else that of the paper kind.</summary>
        public int PageWidth { get { return pageWidth >= 0 ? pageWidth : printingSystem.PageSettings.PaperSize.Width; } set { pageWidth = value; } }
        public int PageHeight { get { return pageHeight >= 0 ? pageHeight : printingSystem.PageSettings.PaperSize.Height; } set { pageHeight = value; } }
        public string Version { get; set; }
        public string DisplayName { get; set; }
        public XRControlStyleCollection StyleSheet { get; } = new XRControlStyleCollection();
        public CalculatedFieldCollection CalculatedFields { get; } = new CalculatedFieldCollection();
        public DevExpress.XtraReports.Parameters.ParameterCollection Parameters { get; } = new DevExpress.XtraReports.Parameters.ParameterCollection();
        public PrintingSystemBase PrintingSystem { get { return printingSystem; } }
        public PageList Pages { get { return printingSystem.Pages; } }
        public object CurrentRow { get; set; }
        /// <summary>
        /// This reads only CurrentRow as the caller set it, since nothing here moves it through the
        /// data source as DevExpress printing does.
        /// </summary>
        public object GetCurrentColumnValue(string columnName) { return CurrentRow == null ? null : TypeDescriptor.GetProperties(CurrentRow)[columnName]?.GetValue(CurrentRow); }
        /// <summary>There is no preview window here: the document is built only.</summary>
        public void ShowPreview() { CreateDocument(); }
        public void ShowPreviewDialog() { CreateDocument(); }
        public bool RequestParameters { get; set; }
        public void BeginInit() { }
        public void EndInit() { }

        /// <summary>The saved layout (.repx or XML) the report was loaded from, kept as read.</summary>
        public string LayoutText { get; private set; }
        /// <summary>
        /// Unlike DevExpress, this does not rebuild bands, styles or parameters from the file and
        /// keeps only its text.
        /// </summary>
        public void LoadLayout(string fileName) { LayoutText = File.ReadAllText(fileName); }
        public void LoadLayout(Stream stream) { LayoutText = new StreamReader(stream).ReadToEnd(); }
        public void LoadLayoutFromXml(string fileName) { LoadLayout(fileName); }
        public void LoadLayoutFromXml(Stream stream) { LoadLayout(stream); }
        /// <summary>The layout is kept as read, so a faulty one is never found here to throw on.</summary>
        public void LoadLayoutFromXml(Stream stream, bool throwOnError) { LoadLayout(stream); }
        /// <summary>
        /// This writes back the text last loaded, or an empty file if none was loaded, not the
        /// report's current bands as DevExpress saves them.
        /// </summary>
        public void SaveLayout(string fileName) { File.WriteAllText(fileName, LayoutText ?? ""); }
        public void SaveLayoutToXml(string fileName) { SaveLayout(fileName); }

        /// <summary>The designer is a program of its own that is not here: opening it raises DesignerLoaded only.</summary>
        public void ShowDesignerDialog() { DesignerLoaded?.Invoke(this, new DevExpress.XtraReports.UserDesigner.DesignerLoadedEventArgs(null)); }
        public void ShowDesigner() { ShowDesignerDialog(); }
        public event DevExpress.XtraReports.UserDesigner.DesignerLoadedEventHandler DesignerLoaded;

        /// <summary>Raises BeforePrint; there is no page renderer here, so no pages are made.</summary>
        public void CreateDocument() { OnBeforePrint(new PrintEventArgs()); }
        /// <summary>
        /// buildPagesInBackground is ignored, and only the report's own BeforePrint fires, not
        /// those of its bands and controls as in DevExpress.
        /// </summary>
        public void CreateDocument(bool buildPagesInBackground) { CreateDocument(); }

        /// <summary>
        /// Every export writes plain UTF-8 text through WriteText rather than a PDF, Excel, RTF or
        /// Word file, and export options are ignored.
        /// </summary>
        public void ExportToPdf(string path) { WriteText(path); }
        public void ExportToPdf(Stream stream) { WriteText(stream); }
        public void ExportToXlsx(string path) { WriteText(path); }
        public void ExportToXlsx(string path, XlsxExportOptions options) { WriteText(path); }
        public void ExportToXlsx(Stream stream, XlsxExportOptions options) { WriteText(stream); }
        public void ExportToXls(string path) { WriteText(path); }
        public void ExportToXls(string path, XlsExportOptions options) { WriteText(path); }
        public void ExportToRtf(string path) { WriteText(path); }
        public void ExportToRtf(string path, RtfExportOptions options) { WriteText(path); }
        public void ExportToDocx(string path) { WriteText(path); }

        void WriteText(string path) { using (var f = File.Create(path)) WriteText(f); }
        void WriteText(Stream stream)
        {
            var w = new StreamWriter(stream);
            foreach (var band in Bands) WriteControl(w, band);
            w.Flush();
        }
        /// <summary>
        /// Unlike DevExpress exports, this ignores Visible and DataBindings, so hidden controls are
        /// written and bound text is empty unless Text is set. A band's own Text is skipped. For
        /// example, a row with cells A and B gives one line: A, a tab, B.
        /// </summary>
        static void WriteControl(StreamWriter w, XRControl c)
        {
            var row = c as XRTableRow;
            if (row != null) { w.WriteLine(string.Join("\t", row.Cells.Select(x => x.Text))); return; }
            var table = c as XRTable;
            if (table != null) { foreach (var r in table.Rows) WriteControl(w, r); return; }
            var rep = c as XtraReportBase;
            if (rep != null) foreach (var b in rep.Bands) WriteControl(w, b);
            if (!(c is Band) && !string.IsNullOrEmpty(c.Text)) w.WriteLine(c.Text);
            foreach (var child in c.Controls) WriteControl(w, child);
        }
    }
}
