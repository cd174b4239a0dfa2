// Stand-in for the DevExpress.Xpf.Images namespace (DevExpress.Xpf.Core.v19.1): part 005 imports it and calls nothing in it.
namespace DevExpress.Xpf.Images
{
    static class NamespaceHolder { }
}
