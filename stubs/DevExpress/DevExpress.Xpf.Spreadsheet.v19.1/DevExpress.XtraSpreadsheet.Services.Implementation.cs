// Stand-in for the DevExpress.XtraSpreadsheet.Services.Implementation namespace (DevExpress.Xpf.Spreadsheet.v19.1): part 005 imports it and calls nothing in it.
namespace DevExpress.XtraSpreadsheet.Services.Implementation
{
    static class NamespaceHolder { }
}
