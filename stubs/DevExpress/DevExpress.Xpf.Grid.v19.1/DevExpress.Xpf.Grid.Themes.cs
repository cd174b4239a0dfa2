// Stand-in for DevExpress.Xpf.Grid.Themes (DevExpress.Xpf.Grid.v19.1): resource keys of the grid row theme.
using System;
using System.Windows;
using System.Windows.Markup;

namespace DevExpress.Xpf.Grid.Themes
{
    public enum GridRowThemeKeys { RowHotTrack, BorderNoneBrush, GridDataRowDelimiterBrush, RowSelectedBrush, RowFocusedBrush }

    /// <summary>A theme resource key; the key itself is the value.</summary>
    public class GridRowThemeKeyExtension : ResourceKey
    {
        public GridRowThemeKeys ResourceKey { get; set; }
        public string ThemeName { get; set; }
        public override System.Reflection.Assembly Assembly { get { return typeof(GridRowThemeKeyExtension).Assembly; } }
        public override object ProvideValue(IServiceProvider serviceProvider) { return this; }
        public override bool Equals(object obj) { var o = obj as GridRowThemeKeyExtension; return o != null && o.ResourceKey == ResourceKey && o.ThemeName == ThemeName; }
        public override int GetHashCode() { return ResourceKey.GetHashCode(); }
    }
}
