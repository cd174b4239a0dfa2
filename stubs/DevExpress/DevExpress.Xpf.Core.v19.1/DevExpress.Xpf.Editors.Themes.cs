// Stand-in for DevExpress.Xpf.Editors.Themes (DevExpress.Xpf.Core.v19.1): theme resource keys of the spin editor.
namespace DevExpress.Xpf.Editors.Themes
{
    public enum SpinEditThemeKeys { Button_Border, Button_Background }
    public class SpinEditThemeKeyExtension : DevExpress.Xpf.Utils.Themes.ThemeKeyExtensionBase<SpinEditThemeKeys> { }
}
