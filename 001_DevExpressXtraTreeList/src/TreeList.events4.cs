namespace DevExpress.XtraTreeList {
	/// <summary>
	/// Represents the method that handles the BeforeFocusNode event.
	/// </summary>
	public delegate void BeforeFocusNodeEventHandler(object sender, BeforeFocusNodeEventArgs e);
}
