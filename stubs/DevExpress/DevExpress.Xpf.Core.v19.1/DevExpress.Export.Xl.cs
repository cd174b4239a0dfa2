// Stand-in for DevExpress.Export.Xl (DevExpress.Printing.v19.1.Core): spreadsheet export enums.
namespace DevExpress.Export.Xl
{
    public enum XlFontSchemeStyles { None, Minor, Major }
    public enum XlHorizontalAlignment { General, Left, Center, Right, Fill, Justify, CenterContinuous, Distributed }
}
