namespace DevExpress.XtraTreeList {
	/// <summary>
	/// Represents the method that handles the BeforeExpand event.
	/// </summary>
	public delegate void BeforeExpandEventHandler(object sender, BeforeExpandEventArgs e);
	/// <summary>
	/// Represents the method that handles the BeforeCollapse event.
	/// </summary>
	public delegate void BeforeCollapseEventHandler(object sender, BeforeCollapseEventArgs e);
	/// <summary>
	/// Represents the method that handles the ValidateNode event.
	/// </summary>
	public delegate void ValidateNodeEventHandler(object sender, ValidateNodeEventArgs e);
	/// <summary>
	/// Represents the method that handles the InvalidNodeException event.
	/// </summary>
	public delegate void InvalidNodeExceptionEventHandler(object sender, InvalidNodeExceptionEventArgs e);
}
