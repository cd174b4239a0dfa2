/*
 * Names the three hyperlink target kinds: file or web page, place in this document, or email
 * address.
 */
namespace DevExpress.Xpf.Spreadsheet.Forms {
	public enum HyperlinkType {
		ExistingFileOrWebPage,
		PlaceInThisDocument,
		EmailAddress
	}
}
