namespace DevExpress.XtraTreeList
{
	/// <summary>
	/// Contains values that specify the type of changes that were made to a node.
	/// </summary>
	public enum NodeChangeTypeEnum
	{
		/// <summary>
		/// Node's data that reflects in the tree list changed.
		/// </summary>
		Data,
		/// <summary>
		/// Node's expansion state changed.
		/// </summary>
		Expanded,
		/// <summary>
		/// One or more child nodes are added or removed.
		/// </summary>
		HasChildren,
		/// <summary>
		/// Node's indicator image was changed.
		/// </summary>
		ImageIndex,
		/// <summary>
		/// Node's check box image was changed.
		/// </summary>
		SelectImageIndex,
		/// <summary>
		/// Node's image was changed.
		/// </summary>
		StateImageIndex,
		/// <summary>
		/// Node's parent was changed.
		/// </summary>
		Parent,
		/// <summary>
		/// New node was added.
		/// </summary>
		Add,
		/// <summary>
		/// Node was removed.
		/// </summary>
		Remove,
		/// <summary>
		/// The first user specific node change. To learn more see the TreeList.NodePropsChange method description.
		/// </summary>
		User1,
		/// <summary>
		/// The second user specific node change. To learn more see the TreeList.NodePropsChange method description.
		/// </summary>
		User2,
		/// <summary>
		/// The third user specific node change. To learn more see the TreeList.NodePropsChange method description.
		/// </summary>
		User3
	}
}
