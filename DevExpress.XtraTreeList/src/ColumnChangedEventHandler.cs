namespace DevExpress.XtraTreeList {
	/// <summary>
	/// Represents the method that handles the ColumnChanged event.
	/// </summary>
	public delegate void ColumnChangedEventHandler(object sender, ColumnChangedEventArgs e);
}
