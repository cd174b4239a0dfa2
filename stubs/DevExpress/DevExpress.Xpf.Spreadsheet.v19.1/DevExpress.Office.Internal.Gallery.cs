// Stand-in for the DevExpress.Office.Internal.Gallery namespace (DevExpress.Xpf.Spreadsheet.v19.1): part 005 imports it and calls nothing in it.
namespace DevExpress.Office.Internal.Gallery
{
    static class NamespaceHolder { }
}
