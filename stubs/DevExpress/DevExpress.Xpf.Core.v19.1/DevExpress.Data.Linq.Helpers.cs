// Stand-in for the DevExpress.Data.Linq.Helpers namespace (DevExpress.Xpf.Core.v19.1): part 005 imports it and calls nothing in it.
namespace DevExpress.Data.Linq.Helpers
{
    static class NamespaceHolder { }
}
