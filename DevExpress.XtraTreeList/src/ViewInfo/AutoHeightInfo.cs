/*
 * Groups a column with an editor view info and a repository item; the parameterless constructor
 * leaves all three null.
 */
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraEditors.ViewInfo;
namespace DevExpress.XtraTreeList.ViewInfo {
	internal class AutoHeightInfo {
		internal TreeListColumn col;
		internal BaseEditViewInfo vi;
		internal RepositoryItem item;
		internal AutoHeightInfo(TreeListColumn col, BaseEditViewInfo vi, RepositoryItem item) {
			this.col = col;
			this.vi = vi;
			this.item = item;
		}
		internal AutoHeightInfo() : this(null, null, null) { }
	}
}
