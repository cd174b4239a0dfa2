// Stand-in for the DevExpress.XtraPrinting.Native.Parameters namespace (DevExpress.Xpf.Core.v19.1): part 005 imports it and calls nothing in it.
namespace DevExpress.XtraPrinting.Native.Parameters
{
    static class NamespaceHolder { }
}
