// Stand-in for the DevExpress.XtraPrinting.Native namespace (DevExpress.Xpf.Core.v19.1): part 005 imports it and calls nothing in it.
namespace DevExpress.XtraPrinting.Native
{
    static class NamespaceHolder { }
}
