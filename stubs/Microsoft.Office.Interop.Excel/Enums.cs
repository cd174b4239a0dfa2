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

    public enum XlDirection
    {
        xlDown = -4121,
        xlToLeft = -4159,
        xlToRight = -4161,
        xlUp = -4162
    }

    public enum XlLineStyle
    {
        xlContinuous = 1,
        xlDash = -4115,
        xlDot = -4118,
        xlLineStyleNone = -4142
    }

    public enum XlCutCopyMode
    {
        xlCopy = 1,
        xlCut = 2
    }

    public enum XlSaveAsAccessMode
    {
        xlNoChange = 1,
        xlShared = 2,
        xlExclusive = 3
    }

    public enum XlWindowState
    {
        xlMaximized = -4137,
        xlMinimized = -4140,
        xlNormal = -4143
    }

    /// <summary>
    /// Excel's enum also has xlCalculationSemiautomatic, absent here.
    /// </summary>
    public enum XlCalculation
    {
        xlCalculationAutomatic = -4105,
        xlCalculationManual = -4135
    }
}
