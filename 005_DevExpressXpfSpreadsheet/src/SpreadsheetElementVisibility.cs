/*
 * Three-way visibility setting with explicit values 0, 1 and 2; each member carries a FieldInfo
 * attribute giving the designer descriptor, the enum name and a resource name.
 */
using DevExpress.Xpf.Core;
namespace DevExpress.Xpf.Spreadsheet {
	public enum SpreadsheetElementVisibility {
		/// <summary>
		/// Default is 0, so an unassigned field of this enum type reads as Default.
		/// </summary>
		[FieldInfo(Descriptor = "DesignerWithAutoStaticResourceDescriptor", FieldName = "SpreadsheetElementVisibility", ResourceName = "SpreadsheetInvisible")]
		Default = 0,
		[FieldInfo(Descriptor = "DesignerWithAutoStaticResourceDescriptor", FieldName = "SpreadsheetElementVisibility", ResourceName = "SpreadsheetVisible")]
		Visible = 1,
		[FieldInfo(Descriptor = "DesignerWithAutoStaticResourceDescriptor", FieldName = "SpreadsheetElementVisibility", ResourceName = "SpreadsheetHidden")]
		Hidden = 2
	}
}
