// Stand-in for the DevExpress.Xpf.Printing namespace (DevExpress.Xpf.Printing.v19.1): printing and previewing of
// reports and WPF content. There is no printer or preview window here: Print and ShowPrintPreview build the
// document (raising the link's CreateDetail for each detail) and record what was printed.
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports;

namespace DevExpress.Xpf.Printing
{
    public enum TargetType { None, Panel, Text, Image, PageNumber, Boolean }

    /// <summary>Attached export settings of a template element.</summary>
    public static class ExportSettings
    {
        public static readonly DependencyProperty TargetTypeProperty = DependencyProperty.RegisterAttached("TargetType", typeof(TargetType), typeof(ExportSettings), new PropertyMetadata(TargetType.None));
        public static readonly DependencyProperty BorderThicknessProperty = DependencyProperty.RegisterAttached("BorderThickness", typeof(Thickness), typeof(ExportSettings), new PropertyMetadata(new Thickness()));
        public static readonly DependencyProperty BorderColorProperty = DependencyProperty.RegisterAttached("BorderColor", typeof(Color), typeof(ExportSettings), new PropertyMetadata(Colors.Transparent));
        public static TargetType GetTargetType(DependencyObject d) { return (TargetType)d.GetValue(TargetTypeProperty); }
        public static void SetTargetType(DependencyObject d, TargetType value) { d.SetValue(TargetTypeProperty, value); }
    }

    public class CreateAreaEventArgs : EventArgs
    {
        public CreateAreaEventArgs(int detailIndex) { DetailIndex = detailIndex; }
        public int DetailIndex { get; private set; }
        public object Data { get; set; }
    }
    public delegate void CreateAreaEventHandler(object sender, CreateAreaEventArgs e);

    /// <summary>A printable document made from templates and data handed in per area.</summary>
    public abstract class LinkBase : IDisposable
    {
        public PrintingSystem PrintingSystem { get; } = new PrintingSystem();
        public bool Landscape { get { return PrintingSystem.PageSettings.Landscape; } set { PrintingSystem.PageSettings.Landscape = value; } }
        public System.Drawing.Printing.PaperKind PaperKind { get { return PrintingSystem.PageSettings.PaperKind; } set { PrintingSystem.PageSettings.PaperKind = value; } }
        public System.Drawing.Printing.Margins Margins { get { return PrintingSystem.PageSettings.Margins; } set { PrintingSystem.PageSettings.Margins = value; } }
        public string DocumentName { get; set; }
        public abstract void CreateDocument(bool buildPagesInBackground);
        public void CreateDocument() { CreateDocument(false); }
        public void ShowPrintPreviewDialog(Window owner) { ShowPrintPreviewDialog(owner, DocumentName); }
        /// <summary>
        /// This only builds the document and ignores the title, where DevExpress opens a modal
        /// preview window.
        /// </summary>
        public void ShowPrintPreviewDialog(Window owner, string title) { CreateDocument(false); }
        public void ShowPrintPreview(FrameworkElement owner) { ShowPrintPreviewDialog(null, DocumentName); }
        public void ShowPrintPreview(FrameworkElement owner, string title) { ShowPrintPreviewDialog(null, title); }
        /// <summary>
        /// This adds the link to PrintHelper.Printed instead of sending it to a printer, as
        /// DevExpress does. PrintDirect here is the same call.
        /// </summary>
        public void Print() { CreateDocument(false); PrintHelper.Record(this); }
        public void PrintDirect() { Print(); }
        public void Dispose() { }
    }

    /// <summary>DetailCount areas, each asked for its data through CreateDetail.</summary>
    public class SimpleLink : LinkBase
    {
        readonly List<object> details = new List<object>();
        public SimpleLink() { }
        public SimpleLink(DataTemplate detailTemplate, int detailCount) { DetailTemplate = detailTemplate; DetailCount = detailCount; }
        public DataTemplate DetailTemplate { get; set; }
        public int DetailCount { get; set; }
        public DataTemplate PageHeaderTemplate { get; set; }
        public object PageHeaderData { get; set; }
        public DataTemplate PageFooterTemplate { get; set; }
        public object PageFooterData { get; set; }
        public IList<object> Details { get { return details; } }
        public event CreateAreaEventHandler CreateDetail;
        public override void CreateDocument(bool buildPagesInBackground)
        {
            details.Clear();
            PrintingSystem.ClearContent();
            // The loop makes one empty Page per detail, whatever the DetailTemplate or page size,
            // where DevExpress lays detail areas out and fills pages as they fit.
            // buildPagesInBackground is ignored.
            for (int i = 0; i < DetailCount; i++)
            {
                var e = new CreateAreaEventArgs(i);
                CreateDetail?.Invoke(this, e);
                details.Add(e.Data);
                PrintingSystem.Pages.Add(new Page());
            }
        }
    }

    /// <summary>Prints a grid view (or other printable control).</summary>
    public class PrintableControlLink : LinkBase
    {
        public PrintableControlLink(object printableControl) { PrintableControl = printableControl; }
        public object PrintableControl { get; private set; }
        public DataTemplate ReportHeaderTemplate { get; set; }
        public object ReportHeaderData { get; set; }
        public DataTemplate PageHeaderTemplate { get; set; }
        public object PageHeaderData { get; set; }
        public DataTemplate PageFooterTemplate { get; set; }
        public object PageFooterData { get; set; }
        /// <summary>
        /// This always gives one empty page and does not render the printable control, as
        /// DevExpress does.
        /// </summary>
        public override void CreateDocument(bool buildPagesInBackground) { PrintingSystem.ClearContent(); PrintingSystem.Pages.Add(new Page()); }
    }

    /// <summary>Sends reports and links to the printer; here it builds them and records them as printed.</summary>
    public static class PrintHelper
    {
        static readonly List<object> printed = new List<object>();
        public static IList<object> Printed { get { return printed; } }
        internal static void Record(object document) { printed.Add(document); }
        public static void Print(IReport report) { report.CreateDocument(); Record(report); }
        public static void PrintDirect(IReport report) { Print(report); }
        /// <summary>
        /// Both preview methods build the report and record it as printed, with no preview window.
        /// </summary>
        public static void ShowPrintPreview(FrameworkElement owner, IReport report) { Print(report); }
        public static void ShowPrintPreviewDialog(Window owner, IReport report) { Print(report); }
    }
}
