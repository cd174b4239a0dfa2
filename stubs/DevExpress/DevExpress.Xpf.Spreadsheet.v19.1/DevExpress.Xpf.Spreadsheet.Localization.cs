// Stand-in for DevExpress.Xpf.Spreadsheet.Localization (DevExpress.Xpf.Spreadsheet.v19.1): the WPF control's caption
// ids and localizer. The default texts are the id names (see XtraLocalizer).
using DevExpress.Utils.Localization;

namespace DevExpress.Xpf.Spreadsheet.Localization
{
    public enum SpreadsheetControlStringId { Caption_ConditionalFormattingIconSetsCustom, Caption_FillEffectsFormatCellsDiagonalDown, Caption_FillEffectsFormatCellsDiagonalUp, Caption_FillEffectsFormatCellsFromCenter, Caption_FillEffectsFormatCellsFromCorner, Caption_FillEffectsFormatCellsHorizontal, Caption_FillEffectsFormatCellsVertical }

    public class XpfSpreadsheetLocalizer : XtraLocalizer<SpreadsheetControlStringId>
    {
        public static string GetString(SpreadsheetControlStringId id) { return Active.GetLocalizedString(id); }
    }
}
