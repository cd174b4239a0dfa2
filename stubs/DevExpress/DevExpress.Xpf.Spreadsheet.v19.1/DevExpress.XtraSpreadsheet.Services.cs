// Stand-in for DevExpress.XtraSpreadsheet.Services (DevExpress.XtraSpreadsheet.v19.1.Core): the service that makes commands.
namespace DevExpress.XtraSpreadsheet.Services
{
    public interface ISpreadsheetCommandFactoryService
    {
        DevExpress.XtraSpreadsheet.Commands.SpreadsheetCommand CreateCommand(DevExpress.XtraSpreadsheet.Commands.SpreadsheetCommandId id);
    }

    /// <summary>Makes the controllers that draw charts; a document model holds one as a service.</summary>
    public interface IChartControllerFactoryService { }
}
