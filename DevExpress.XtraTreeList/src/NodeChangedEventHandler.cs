namespace DevExpress.XtraTreeList {
	/// <summary>
	/// Represents the method that will handle the NodeChanged event.
	/// </summary>
	public delegate void NodeChangedEventHandler(object sender, NodeChangedEventArgs e);
}
