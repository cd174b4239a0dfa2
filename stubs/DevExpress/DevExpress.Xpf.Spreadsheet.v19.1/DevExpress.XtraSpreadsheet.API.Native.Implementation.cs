// Stand-in for the DevExpress.XtraSpreadsheet.API.Native.Implementation namespace (DevExpress.Xpf.Spreadsheet.v19.1): part 005 imports it and calls nothing in it.
namespace DevExpress.XtraSpreadsheet.API.Native.Implementation
{
    static class NamespaceHolder { }
}
