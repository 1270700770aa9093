/*
 * Names the two tree list menu kinds: summary and column.
 */
namespace DevExpress.XtraTreeList.Menu {
	public enum TreeListMenuType { Summary, Column}
} 
