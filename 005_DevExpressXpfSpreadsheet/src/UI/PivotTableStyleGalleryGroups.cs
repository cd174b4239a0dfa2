/*
 * Supplies gallery groups of pivot table styles. The common base fixes the pivot style name
 * prefix, its localized prefix, and the source of custom styles, which is the document's existing
 * non-hidden custom pivot styles. The two subclasses differ only in layout: one builds a single
 * flat group holding custom styles followed by the light, medium and dark presets. The popup
 * variant adds a captioned Custom group itself and then calls the caption-taking
 * PopulateGalleryItems overload for Light, Medium and Dark.
 */
using System.Collections.Generic;
using DevExpress.XtraSpreadsheet;
using DevExpress.XtraSpreadsheet.API.Native.Implementation;
using DevExpress.XtraSpreadsheet.Model;
using DevExpress.XtraSpreadsheet.Localization;
using DevExpress.XtraSpreadsheet.UI;
using DevExpress.Utils;
using DevExpress.XtraSpreadsheet.Internal.Gallery;
using DevExpress.Office.Drawing;
using DevExpress.Export.Xl;
using DevExpress.Office.API.Internal;
using DevExpress.Office.Internal.Gallery;
using DevExpress.Xpf.Images;
namespace DevExpress.Xpf.Spreadsheet.UI {
	public abstract class PivotTableStyleGalleryGroupsCommon : TableStyleGalleryGroupsBase {
		/// <summary>
		/// Each preset range has 28 entries, 84 presets in all.
		/// </summary>
		protected const int lightPresetsCount = 28;
		protected const int mediumPresetsCount = 28;
		protected const int darkPresetsCount = 28;
		protected override XtraSpreadsheetStringId StyleNameLocalizedPrefix { get { return XtraSpreadsheetStringId.TableStyle_PivotStyleName; } }
		protected override string StyleNamePrefix { get { return "PivotStyle"; } }
		protected override IList<string> GetCustomStyleNames(DocumentModel model) {
			return model.StyleSheet.TableStyles.GetExistingNonHiddenCustomPivotStyleNames();
		}
	}
	public class PivotTableStyleGalleryGroups : PivotTableStyleGalleryGroupsCommon {
		protected override void PopulateGroups(IList<string> customStyleNames) {
			TableStyleGalleryGroupInfo commonInfo = new TableStyleGalleryGroupInfo();
			// Custom styles go first in the flat group, ahead of all presets.
			PopulateCustomGalleryItems(customStyleNames, commonInfo);
			PopulateGalleryItems(commonInfo, lightPrefix, XtraSpreadsheetStringId.TableStyle_GroupStyleLight0, lightPresetsCount);
			PopulateGalleryItems(commonInfo, mediumPrefix, XtraSpreadsheetStringId.TableStyle_GroupStyleMedium0, mediumPresetsCount);
			PopulateGalleryItems(commonInfo, darkPrefix, XtraSpreadsheetStringId.TableStyle_GroupStyleDark0, darkPresetsCount);
			// The flat group is added once, after all its items have been filled in.
			AddGalleryItemGroup(commonInfo);
		}
	}
	public class PivotTableStylePopupGalleryGroups : PivotTableStyleGalleryGroupsCommon {
		protected override void PopulateGroups(IList<string> customStyleNames) {
			// The Custom group is added before the preset groups, so it comes first in the popup.
			TableStyleGalleryGroupInfo customInfo = CreateGroupInfo(XtraSpreadsheetStringId.PopupGallery_Custom);
			PopulateCustomGalleryItems(customStyleNames, customInfo);
			AddGalleryItemGroup(customInfo);
			PopulateGalleryItems(XtraSpreadsheetStringId.PopupGallery_Light, lightPrefix, XtraSpreadsheetStringId.TableStyle_GroupStyleLight0, lightPresetsCount);
			PopulateGalleryItems(XtraSpreadsheetStringId.PopupGallery_Medium, mediumPrefix, XtraSpreadsheetStringId.TableStyle_GroupStyleMedium0, mediumPresetsCount);
			PopulateGalleryItems(XtraSpreadsheetStringId.PopupGallery_Dark, darkPrefix, XtraSpreadsheetStringId.TableStyle_GroupStyleDark0, darkPresetsCount);
		}
	}
}
