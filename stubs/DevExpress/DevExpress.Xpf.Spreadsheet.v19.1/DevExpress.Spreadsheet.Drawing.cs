// Stand-in for the DevExpress.Spreadsheet.Drawing namespace (DevExpress.Xpf.Spreadsheet.v19.1): part 005 imports it and calls nothing in it.
namespace DevExpress.Spreadsheet.Drawing
{
    static class NamespaceHolder { }
}
