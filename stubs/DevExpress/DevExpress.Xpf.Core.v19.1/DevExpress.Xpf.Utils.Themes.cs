// Stand-in for DevExpress.Xpf.Utils.Themes (DevExpress.Xpf.Core.v19.1): theme resource keys. No theme
// dictionaries ship here, so looking such a key up finds only what the program itself put under it.
using System;
using System.Windows;

namespace DevExpress.Xpf.Utils.Themes
{
    public enum FloatingContainerThemeKey { WindowBackground, FloatingContainerBorder }
    public enum BrushesThemeKeys { SeparatorLine, BorderBrush }

    /// <summary>A key made of a theme name and a key enum value; equal keys find the same resource.</summary>
    public abstract class ThemeKeyExtensionBase<T> : ResourceKey
    {
        public T ResourceKey { get; set; }
        public string ThemeName { get; set; }
        public override System.Reflection.Assembly Assembly { get { return GetType().Assembly; } }
        public override object ProvideValue(IServiceProvider serviceProvider) { return this; }
        public override bool Equals(object obj)
        {
            var o = obj as ThemeKeyExtensionBase<T>;
            return o != null && o.GetType() == GetType() && Equals(o.ResourceKey, ResourceKey) && o.ThemeName == ThemeName;
        }
        public override int GetHashCode() { return ResourceKey.GetHashCode(); }
    }

    public class FloatingContainerThemeKeyExtension : ThemeKeyExtensionBase<FloatingContainerThemeKey> { }
    public class BrushesThemeKeyExtension : ThemeKeyExtensionBase<BrushesThemeKeys> { }
}
