// Stand-in for DevExpress.Xpf.Core.ConditionalFormatting (DevExpress.Xpf.Core.v19.1): the look a conditional
// format rule gives a cell, and the rule captions' localizer.
using System.Windows;
using System.Windows.Media;

namespace DevExpress.Xpf.Core.ConditionalFormatting
{
    /// <summary>Ids of the conditional formatting captions; the suite names them by number.</summary>
    public enum ConditionalFormattingStringId { }

    public class ConditionalFormattingLocalizer : DevExpress.Utils.Localization.XtraLocalizer<ConditionalFormattingStringId> { }

    /// <summary>The look of a formatted cell.</summary>
    public class Format : Freezable
    {
        public Brush Background { get; set; }
        public Brush Foreground { get; set; }
        public FontWeight? FontWeight { get; set; }
        public FontStyle? FontStyle { get; set; }
        public double? FontSize { get; set; }
        public FontFamily FontFamily { get; set; }
        public TextDecorationCollection TextDecorations { get; set; }
        public ImageSource Icon { get; set; }
        public VerticalAlignment IconVerticalAlignment { get; set; }
        protected override Freezable CreateInstanceCore() { return new Format(); }
    }
}
