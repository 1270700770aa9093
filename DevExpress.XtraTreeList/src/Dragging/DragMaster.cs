namespace DevExpress.XtraTreeList.Dragging {
	/// <summary>
	/// Held by the handler's state for dragging; the tree list's own drags keep their state in
	/// DragScrollInfo, so it carries nothing yet.
	/// </summary>
	internal class DragMaster {
	}
}
