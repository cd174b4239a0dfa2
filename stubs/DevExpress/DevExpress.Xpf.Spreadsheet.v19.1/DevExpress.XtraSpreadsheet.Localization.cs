// Stand-in for DevExpress.XtraSpreadsheet.Localization (DevExpress.XtraSpreadsheet.v19.1.Core): the spreadsheet's
// caption ids and localizers. The default texts are the id names (see XtraLocalizer).
using DevExpress.Utils.Localization;

namespace DevExpress.XtraSpreadsheet.Localization
{
    public enum XtraSpreadsheetStringId { ChartStyle, ConditionalFormattingIconSetsArrows3, ConditionalFormattingIconSetsArrows4, ConditionalFormattingIconSetsArrows5, ConditionalFormattingIconSetsArrowsGray3, ConditionalFormattingIconSetsArrowsGray4, ConditionalFormattingIconSetsArrowsGray5, ConditionalFormattingIconSetsBoxes5, ConditionalFormattingIconSetsFlags3, ConditionalFormattingIconSetsQuarters5, ConditionalFormattingIconSetsRating4, ConditionalFormattingIconSetsRating5, ConditionalFormattingIconSetsRedToBlack4, ConditionalFormattingIconSetsSigns3, ConditionalFormattingIconSetsStars3, ConditionalFormattingIconSetsSymbols23, ConditionalFormattingIconSetsSymbols3, ConditionalFormattingIconSetsTrafficLights13, ConditionalFormattingIconSetsTrafficLights23, ConditionalFormattingIconSetsTrafficLights4, ConditionalFormattingIconSetsTriangles3, DialogCellStyleCustom, DialogCellStyleDataAndModel, DialogCellStyleGoodBadAndNeutral, DialogCellStyleNumberForamt, DialogCellStyleThemedCellStyles, DialogCellStyleTitlesAndHeadings, GenericFilterOperatorBeginsWith, GenericFilterOperatorContains, GenericFilterOperatorDoesNotBeginWith, GenericFilterOperatorDoesNotContain, GenericFilterOperatorDoesNotEndWith, GenericFilterOperatorDoesNotEqual, GenericFilterOperatorEndsWith, GenericFilterOperatorEqual, GenericFilterOperatorIsAfter, GenericFilterOperatorIsAfterOrEqualTo, GenericFilterOperatorIsBefore, GenericFilterOperatorIsBeforeOrEqualTo, GenericFilterOperatorIsGreaterThan, GenericFilterOperatorIsGreaterThanOrEqualTo, GenericFilterOperatorIsLessThan, GenericFilterOperatorIsLessThanOrEqualTo, GenericFilterOperatorNone, PopupGallery_Custom, PopupGallery_Dark, PopupGallery_Light, PopupGallery_Medium, TableStyleGalleryCustomGroup, TableStyleGalleryDarkCategory, TableStyleGalleryDarkGroup, TableStyleGalleryHeaderRowOnly, TableStyleGalleryLightCategory, TableStyleGalleryLightGroup, TableStyleGalleryMediumCategory, TableStyleGalleryMediumGroup, TableStyleGalleryNameSchema, TableStyle_GroupStyleDark0, TableStyle_GroupStyleLight0, TableStyle_GroupStyleMedium0, TableStyle_PivotStyleName }

    public class XtraSpreadsheetLocalizer : XtraLocalizer<XtraSpreadsheetStringId>
    {
        public static string GetString(XtraSpreadsheetStringId id) { return Active.GetLocalizedString(id); }
    }

    /// <summary>Names of the built-in cell styles by their built-in id (as the Office Open XML file format numbers them); an id without a name keeps its number.</summary>
    public static class BuiltInCellStyleLocalizer
    {
        static readonly string[] names = { "Normal", "RowLevel_1", "ColLevel_1", "Comma", "Currency", "Percent", "Comma [0]", "Currency [0]", "Hyperlink" };
        /// <summary>
        /// Only built-in ids 0 to 8 get a name in this stub. Any other id, negative or higher,
        /// comes back as "Style " plus the number (9 gives "Style 9"), unlike the spreadsheet,
        /// which also names the later built-in styles of the file format.
        /// </summary>
        public static string GetLocalizedName(int builtInId) { return builtInId >= 0 && builtInId < names.Length ? names[builtInId] : "Style " + builtInId; }
    }
}
