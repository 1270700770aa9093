namespace DevExpress.XtraTreeList {
	/// <summary>
	/// Represents the method that will handle the Node events.
	/// </summary>
	public delegate void NodeEventHandler(object sender, NodeEventArgs e);
}
