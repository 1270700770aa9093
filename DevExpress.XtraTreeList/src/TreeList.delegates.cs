using DevExpress.XtraTreeList.Drawing;

namespace DevExpress.XtraTreeList {
	/// <summary>
	/// Represents the method that handles the CalcNodeDragImageIndex event.
	/// </summary>
	public delegate void CalcNodeDragImageIndexEventHandler(object sender, CalcNodeDragImageIndexEventArgs e);

	/// <summary>
	/// Represents the method that handles the BeforeDragNode event.
	/// </summary>
	public delegate void BeforeDragNodeEventHandler(object sender, BeforeDragNodeEventArgs e);

	/// <summary>
	/// Represents the method that will handle the NodeCellDefaultAlignment event.
	/// </summary>
	public delegate void GetNodeCellDefaultAlignmentEventHandler(object sender, GetNodeCellDefaultAlignmentEventArgs e);

	/// <summary>
	/// Represents the method that will handle the GetCustomNodeCellStyle event.
	/// </summary>
	public delegate void GetCustomNodeCellStyleEventHandler(object sender, GetCustomNodeCellStyleEventArgs e);

	/// <summary>
	/// Represents the method that will handle the GetCustomNodeCellEdit event.
	/// </summary>
	public delegate void GetCustomNodeCellEditEventHandler(object sender, GetCustomNodeCellEditEventArgs e);

	/// <summary>
	/// Represents the method that will handle the CreateDataItem event.
	/// </summary>
	public delegate void CreateDataItemEventHandler(object sender, CreateDataItemEventArgs e);

	/// <summary>
	/// Represents the method that handles the GetSelectImage event.
	/// </summary>
	public delegate void GetSelectImageEventHandler(object sender, GetSelectImageEventArgs e);
	/// <summary>
	/// Represents the method that handles the GetStateImage event.
	/// </summary>
	public delegate void GetStateImageEventHandler(object sender, GetStateImageEventArgs e);
	/// <summary>
	/// Represents the method that handles the CustomDrawNodePreview event.
	/// </summary>
	public delegate void CustomDrawNodePreviewEventHandler(object sender, CustomDrawNodePreviewEventArgs e);
	/// <summary>
	/// Represents the method that handles the CustomDrawColumnHeader event.
	/// </summary>
	public delegate void CustomDrawColumnHeaderEventHandler(object sender, CustomDrawColumnHeaderEventArgs e);
	/// <summary>
	/// Represents the method that handles the CustomDrawEmptyArea event.
	/// </summary>
	public delegate void CustomDrawEmptyAreaEventHandler(object sender, CustomDrawEmptyAreaEventArgs e);
	/// <summary>
	/// Represents the method that handles the CustomDrawFooterCell event.
	/// </summary>
	public delegate void CustomDrawFooterCellEventHandler(object sender, CustomDrawFooterCellEventArgs e);
	/// <summary>
	/// Represents the method that handles the CustomDrawFooter event.
	/// </summary>
	public delegate void CustomDrawFooterEventHandler(object sender, CustomDrawEventArgs e);
	/// <summary>
	/// Represents the method that handles the CustomDrawNodeButton event.
	/// </summary>
	public delegate void CustomDrawNodeButtonEventHandler(object sender, CustomDrawNodeButtonEventArgs e);
	/// <summary>
	/// Represents the method that handles the CustomDrawNodeCell event.
	/// </summary>
	public delegate void CustomDrawNodeCellEventHandler(object sender, CustomDrawNodeCellEventArgs e);
	/// <summary>
	/// Represents the method that handles the CustomDrawNodeImages event.
	/// </summary>
	public delegate void CustomDrawNodeImagesEventHandler(object sender, CustomDrawNodeImagesEventArgs e);
	/// <summary>
	/// Represents the method that handles the CustomDrawNodeIndicator event.
	/// </summary>
	public delegate void CustomDrawNodeIndicatorEventHandler(object sender, CustomDrawNodeIndicatorEventArgs e);
	/// <summary>
	/// Represents the method that handles the CustomDrawRowFooterCell event.
	/// </summary>
	public delegate void CustomDrawRowFooterCellEventHandler(object sender, CustomDrawRowFooterCellEventArgs e);
	/// <summary>
	/// Represents the method that handles the CustomDrawRowFooter event.
	/// </summary>
	public delegate void CustomDrawRowFooterEventHandler(object sender, CustomDrawRowFooterEventArgs e);
	/// <summary>
	/// Represents the method that handles the GetPreviewText event.
	/// </summary>
	public delegate void GetPreviewTextEventHandler(object sender, GetPreviewTextEventArgs e);
	/// <summary>
	/// Represents the method that handles the GetNodeDisplayValue event.
	/// </summary>
	public delegate void GetNodeDisplayValueEventHandler(object sender, GetNodeDisplayValueEventArgs e);
	/// <summary>
	/// Represents the method that handles the CompareNodeValues event.
	/// </summary>
	public delegate void CompareNodeValuesEventHandler(object sender, CompareNodeValuesEventArgs e);
	/// <summary>
	/// Represents the method that handles the CalcNodeHeight event.
	/// </summary>
	public delegate void CalcNodeHeightEventHandler(object sender, CalcNodeHeightEventArgs e);
	/// <summary>
	/// Represents the method that handles the CellValueChanged event.
	/// </summary>
	public delegate void CellValueChangedEventHandler(object sender, CellValueChangedEventArgs e);
	/// <summary>
	/// Represents the method that handles the FocusedColumnChanged event.
	/// </summary>
	public delegate void FocusedColumnChangedEventHandler(object sender, FocusedColumnChangedEventArgs e);
	/// <summary>
	/// Represents the method that handles the FocusedNodeChanged event.
	/// </summary>
	public delegate void FocusedNodeChangedEventHandler(object sender, FocusedNodeChangedEventArgs e);
	/// <summary>
	/// Represents the method that handles the GetCustomSummaryValue event.
	/// </summary>
	public delegate void GetCustomSummaryValueEventHandler(object sender, GetCustomSummaryValueEventArgs e);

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

	/// <summary>
	/// Represents the method that handles the BeforeFocusNode event.
	/// </summary>
	public delegate void BeforeFocusNodeEventHandler(object sender, BeforeFocusNodeEventArgs e);
}
