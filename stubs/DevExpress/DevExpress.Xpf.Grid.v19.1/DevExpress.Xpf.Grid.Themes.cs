// Stand-in for DevExpress.Xpf.Grid.Themes (DevExpress.Xpf.Grid.v19.1): resource keys of the grid row theme.
using System;
using System.Windows;
using System.Windows.Markup;

namespace DevExpress.Xpf.Grid.Themes
{
    public enum GridRowThemeKeys { RowHotTrack, RowStyle, CellStyle }

    /// <summary>A resource key of the grid row theme.</summary>
    public class GridRowThemeKeyExtension : DevExpress.Xpf.Utils.Themes.ThemeKeyExtensionBase<GridRowThemeKeys> { }
}
