// Stand-in for the DevExpress.XtraReports namespace (DevExpress.XtraReports.v19.1): the report interface that
// the print helper takes.
namespace DevExpress.XtraReports
{
    public interface IReport
    {
        DevExpress.XtraPrinting.PrintingSystemBase PrintingSystem { get; }
        void CreateDocument();
    }
}
