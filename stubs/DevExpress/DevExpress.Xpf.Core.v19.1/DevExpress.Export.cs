// Stand-in for DevExpress.Export (DevExpress.Printing.v19.1.Core): which exporter the grid export options ask for.
namespace DevExpress.Export
{
    public enum ExportType { Default, DataAware, WYSIWYG }
}
