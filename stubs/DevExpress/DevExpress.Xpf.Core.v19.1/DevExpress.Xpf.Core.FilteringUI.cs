// Stand-in for the DevExpress.Xpf.Core.FilteringUI namespace (DevExpress.Xpf.Core.v19.1): part 005 imports it and calls nothing in it.
namespace DevExpress.Xpf.Core.FilteringUI
{
    static class NamespaceHolder { }
}
