/*
 * The three states a tab selector item can take: normal, active or selected.
 */
namespace DevExpress.Xpf.Spreadsheet.Internal {
	public enum TabSelectorItemState { Normal, Active, Selected }
}
