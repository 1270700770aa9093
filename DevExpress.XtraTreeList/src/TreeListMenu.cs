using DevExpress.XtraTreeList.Menu;
namespace DevExpress.XtraTreeList {
	/// <summary>
	/// Represents the method that will handle the TreeListMenuItemClick event.
	/// </summary>
	public delegate void TreeListMenuItemClickEventHandler(object sender, TreeListMenuItemClickEventArgs e);
	/// <summary>
	/// Represents the method that will handle the TreeListMenu event.
	/// </summary>
	public delegate void TreeListMenuEventHandler(object sender, TreeListMenuEventArgs e);
}
