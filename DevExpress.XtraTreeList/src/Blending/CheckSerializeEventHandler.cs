namespace DevExpress.XtraTreeList.Blending {
	/// <summary>
	/// Represents the method that will handle the CheckSerialize event.
	/// </summary>
	public delegate void CheckSerializeEventHandler(object sender, CheckSerializeEventArgs e);
}
