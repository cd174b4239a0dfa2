// Stand-in for the DevExpress.Data namespace (DevExpress.Data.v19.1): sort order, summary kinds, unbound column
// types and custom summary arguments, as the grids and reports of the suite use them.
namespace DevExpress.Data
{
    public enum ColumnSortOrder { None, Ascending, Descending }
    public enum SummaryItemType { Sum, Min, Max, Count, Average, Custom, None }
    public enum UnboundColumnType { Bound, Integer, Decimal, DateTime, String, Boolean, Object }
    public enum CustomSummaryProcess { Start, Calculate, Finalize }

    /// <summary>A data source that names itself and its fields for the report designer's field list.</summary>
    public interface IDisplayNameProvider
    {
        string GetDataSourceDisplayName();
        string GetFieldDisplayName(string[] fieldAccessors);
    }

    /// <summary>One step of a custom summary: Start, then Calculate per row, then Finalize.</summary>
    public class CustomSummaryEventArgs : System.EventArgs
    {
        public CustomSummaryProcess SummaryProcess { get; set; }
        public object FieldValue { get; set; }
        public object TotalValue { get; set; }
        public bool TotalValueReady { get; set; }
        public object Item { get; set; }
        public object Row { get { return Item; } }
        public int RowHandle { get; set; }
        public object GroupRowHandle { get; set; }
        public bool IsTotalSummary { get; set; }
        public bool IsGroupSummary { get; set; }
        public object SummaryItem { get; set; }
        public int GroupLevel { get; set; }
    }
    public delegate void CustomSummaryEventHandler(object sender, CustomSummaryEventArgs e);
}
