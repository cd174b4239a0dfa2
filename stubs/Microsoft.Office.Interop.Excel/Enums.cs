// Stand-in for the Excel object model's enumerations (Microsoft.Office.Interop.Excel.Xl*): the members callers use.
namespace Microsoft.Office.Interop.Excel
{
    public enum XlFindLookIn
    {
        xlFormulas = -4123,
        xlValues = -4163
    }

    public enum XlLinkType
    {
        xlLinkTypeExcelLinks = 1
    }

    public enum XlCalculation
    {
        xlCalculationAutomatic = -4105,
        xlCalculationManual = -4135
    }
}
