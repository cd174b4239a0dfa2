// Stand-in for the DevExpress.Office.DrawingML namespace (DevExpress.Xpf.Spreadsheet.v19.1): part 005 imports it and calls nothing in it.
namespace DevExpress.Office.DrawingML
{
    static class NamespaceHolder { }
}
