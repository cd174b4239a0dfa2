/*
 * Chooses how formula auto-complete matches typed text, by prefix or anywhere; each member's
 * FieldInfo ResourceName equals its member name.
 */
using DevExpress.Xpf.Core;
namespace DevExpress.Xpf.Spreadsheet {
	public enum SpreadsheetFormulaAutoCompleteSearchMode {
		/// <summary>
		/// Implicitly 0, so a default-initialized value means StartsWith.
		/// </summary>
		[FieldInfo(Descriptor = "DesignerWithAutoStaticResourceDescriptor", FieldName = "SpreadsheetFormulaAutoCompleteSearchMode", ResourceName = "StartsWith")]
		StartsWith,
		[FieldInfo(Descriptor = "DesignerWithAutoStaticResourceDescriptor", FieldName = "SpreadsheetFormulaAutoCompleteSearchMode", ResourceName = "Contains")]
		Contains
	}
}
