namespace DevExpress.XtraTreeList
{
	/// <summary>
	/// Represents the method that will handle the NodeClick event.
	/// <seealso cref="T:DevExpress.XtraTreeList.NodeClickEventArgs"/>.
	/// </summary>
	public delegate void NodeClickEventHandler(object sender, NodeClickEventArgs e);
}
