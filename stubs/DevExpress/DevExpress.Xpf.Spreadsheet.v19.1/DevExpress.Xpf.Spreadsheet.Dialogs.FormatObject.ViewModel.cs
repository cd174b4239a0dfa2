// Stand-in for the DevExpress.Xpf.Spreadsheet.Dialogs.FormatObject.ViewModel namespace (DevExpress.Xpf.Spreadsheet.v19.1): part 005 imports it and calls nothing in it.
namespace DevExpress.Xpf.Spreadsheet.Dialogs.FormatObject.ViewModel
{
    static class NamespaceHolder { }
}
