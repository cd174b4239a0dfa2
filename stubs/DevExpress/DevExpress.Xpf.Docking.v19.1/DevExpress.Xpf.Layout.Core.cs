// Stand-in for DevExpress.Xpf.Layout.Core (DevExpress.Xpf.Docking.v19.1): where a dock item goes next to another.
namespace DevExpress.Xpf.Layout.Core
{
    public enum DockType { None, Left, Right, Top, Bottom, Fill }
    public enum TabHeaderLayoutType { Default, Scroll, MultiLine, Trim, Stretch }
}
