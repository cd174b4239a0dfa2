/*
 * Declares the handler signature taking a sender and CollapsedChangedEventArgs.
 */
namespace DevExpress.Xpf.Spreadsheet.Internal {
	public delegate void CollapsedChangedEventHandler(object sender, CollapsedChangedEventArgs e);
}
