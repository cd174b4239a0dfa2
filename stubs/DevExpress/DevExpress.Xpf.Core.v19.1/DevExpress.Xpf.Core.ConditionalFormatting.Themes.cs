// Stand-in for DevExpress.Xpf.Core.ConditionalFormatting.Themes (DevExpress.Xpf.Core.v19.1): the icon of an icon set
// by name. No icon images ship here, so the icon is empty.
using System;
using System.Windows.Markup;

namespace DevExpress.Xpf.Core.ConditionalFormatting.Themes
{
    public class ConditionalFormattingIconSetIconExtension : MarkupExtension
    {
        public string IconName { get; set; }
        public override object ProvideValue(IServiceProvider serviceProvider) { return null; }
    }
}
