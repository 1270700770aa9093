/*
 * Declares every tree list event on the component's shared event list, using one private key
 * object per event, and provides the virtual methods that fire those events. Each public event's
 * add and remove accessors pass its key to Events.AddHandler or Events.RemoveHandler. Each Raise
 * method looks up the combined delegate by the same key and calls it only when a handler exists.
 * Several Raise methods take a ref value: they copy the value into event args, let the handlers
 * change it, and copy the result back. When no handler is attached, no args object is created and
 * the caller's value is left exactly as it was.
 */
using System;
using System.ComponentModel;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList {
	/// <summary>
	/// The events of the tree list, kept in the component's event list by the keys below, and the
	/// Raise methods the other partial files call.
	/// </summary>
	public partial class TreeList {
		/// <summary>
		/// The keys are matched by reference, never by value, so each event needs its own distinct
		/// object. The same key must be used in the add and remove accessors and in the Raise
		/// method. If two events shared one object, their handlers would be merged into one
		/// delegate. The keys are static, so all tree lists share them, while each control keeps
		/// its own Events list.
		/// </summary>
		static readonly object afterCollapse = new object();
		static readonly object afterExpand = new object();
		static readonly object afterFocusNode = new object();
		static readonly object afterDragNode = new object();
		static readonly object beforeCollapse = new object();
		static readonly object beforeExpand = new object();
		static readonly object beforeFocusNode = new object();
		static readonly object beforeDragNode = new object();
		static readonly object calcNodeDragImageIndex = new object();
		static readonly object calcNodeHeight = new object();
		static readonly object cellValueChanging = new object();
		static readonly object cellValueChanged = new object();
		static readonly object columnButtonClick = new object();
		static readonly object columnChanged = new object();
		static readonly object compareNodeValues = new object();
		static readonly object customDrawColumnHeader = new object();
		static readonly object customDrawEmptyArea = new object();
		static readonly object customDrawFooter = new object();
		static readonly object customDrawFooterCell = new object();
		static readonly object customDrawNodeButton = new object();
		static readonly object customDrawNodeCell = new object();
		static readonly object customDrawNodeImages = new object();
		static readonly object customDrawNodeIndicator = new object();
		static readonly object customDrawNodePreview = new object();
		static readonly object customDrawRowFooter = new object();
		static readonly object customDrawRowFooterCell = new object();
		static readonly object defaultPaintHelperChanged = new object();
		static readonly object dragCancelNode = new object();
		static readonly object focusedColumnChanged = new object();
		static readonly object focusedNodeChanged = new object();
		static readonly object getCustomNodeCellEdit = new object();
		static readonly object getCustomNodeCellStyle = new object();
		static readonly object getCustomSummaryValue = new object();
		static readonly object getNodeCellDefaultAlignment = new object();
		static readonly object getNodeDisplayValue = new object();
		static readonly object getPreviewText = new object();
		static readonly object getPrintCustomSummaryValue = new object();
		static readonly object getPrintPreviewText = new object();
		static readonly object getSelectImage = new object();
		static readonly object getStateImage = new object();
		static readonly object hiddenEditor = new object();
		static readonly object hideCustomizationForm = new object();
		static readonly object invalidNodeException = new object();
		static readonly object invalidValueException = new object();
		static readonly object leftCoordChanged = new object();
		static readonly object nodeChanged = new object();
		static readonly object nodesReloaded = new object();
		static readonly object selectImageClick = new object();
		static readonly object selectionChanged = new object();
		static readonly object showCustomizationForm = new object();
		static readonly object showingEditor = new object();
		static readonly object showTreeListMenu = new object();
		static readonly object shownEditor = new object();
		static readonly object stateImageClick = new object();
		static readonly object topVisibleNodeIndexChanged = new object();
		static readonly object treeListMenuItemClick = new object();
		static readonly object validateNode = new object();
		static readonly object validatingEditor = new object();

		/// <summary>
		/// Several handlers added under one key are combined into one multicast delegate and called
		/// in the order they were added. Removing a handler that was never added leaves the list
		/// unchanged.
		/// </summary>
		public event NodeEventHandler AfterCollapse { add { Events.AddHandler(afterCollapse, value); } remove { Events.RemoveHandler(afterCollapse, value); } }
		public event NodeEventHandler AfterExpand { add { Events.AddHandler(afterExpand, value); } remove { Events.RemoveHandler(afterExpand, value); } }
		public event NodeEventHandler AfterFocusNode { add { Events.AddHandler(afterFocusNode, value); } remove { Events.RemoveHandler(afterFocusNode, value); } }
		public event NodeEventHandler AfterDragNode { add { Events.AddHandler(afterDragNode, value); } remove { Events.RemoveHandler(afterDragNode, value); } }
		public event BeforeCollapseEventHandler BeforeCollapse { add { Events.AddHandler(beforeCollapse, value); } remove { Events.RemoveHandler(beforeCollapse, value); } }
		public event BeforeExpandEventHandler BeforeExpand { add { Events.AddHandler(beforeExpand, value); } remove { Events.RemoveHandler(beforeExpand, value); } }
		public event BeforeFocusNodeEventHandler BeforeFocusNode { add { Events.AddHandler(beforeFocusNode, value); } remove { Events.RemoveHandler(beforeFocusNode, value); } }
		public event BeforeDragNodeEventHandler BeforeDragNode { add { Events.AddHandler(beforeDragNode, value); } remove { Events.RemoveHandler(beforeDragNode, value); } }
		public event CalcNodeDragImageIndexEventHandler CalcNodeDragImageIndex { add { Events.AddHandler(calcNodeDragImageIndex, value); } remove { Events.RemoveHandler(calcNodeDragImageIndex, value); } }
		public event CalcNodeHeightEventHandler CalcNodeHeight { add { Events.AddHandler(calcNodeHeight, value); } remove { Events.RemoveHandler(calcNodeHeight, value); } }
		/// <summary>
		/// CellValueChanging and CellValueChanged use the same delegate type but separate keys, so
		/// a handler attached to one is never called for the other.
		/// </summary>
		public event CellValueChangedEventHandler CellValueChanging { add { Events.AddHandler(cellValueChanging, value); } remove { Events.RemoveHandler(cellValueChanging, value); } }
		public event CellValueChangedEventHandler CellValueChanged { add { Events.AddHandler(cellValueChanged, value); } remove { Events.RemoveHandler(cellValueChanged, value); } }
		public event EventHandler ColumnButtonClick { add { Events.AddHandler(columnButtonClick, value); } remove { Events.RemoveHandler(columnButtonClick, value); } }
		public event ColumnChangedEventHandler ColumnChanged { add { Events.AddHandler(columnChanged, value); } remove { Events.RemoveHandler(columnChanged, value); } }
		public event CompareNodeValuesEventHandler CompareNodeValues { add { Events.AddHandler(compareNodeValues, value); } remove { Events.RemoveHandler(compareNodeValues, value); } }
		public event CustomDrawColumnHeaderEventHandler CustomDrawColumnHeader { add { Events.AddHandler(customDrawColumnHeader, value); } remove { Events.RemoveHandler(customDrawColumnHeader, value); } }
		public event CustomDrawEmptyAreaEventHandler CustomDrawEmptyArea { add { Events.AddHandler(customDrawEmptyArea, value); } remove { Events.RemoveHandler(customDrawEmptyArea, value); } }
		public event CustomDrawFooterEventHandler CustomDrawFooter { add { Events.AddHandler(customDrawFooter, value); } remove { Events.RemoveHandler(customDrawFooter, value); } }
		public event CustomDrawFooterCellEventHandler CustomDrawFooterCell { add { Events.AddHandler(customDrawFooterCell, value); } remove { Events.RemoveHandler(customDrawFooterCell, value); } }
		public event CustomDrawNodeButtonEventHandler CustomDrawNodeButton { add { Events.AddHandler(customDrawNodeButton, value); } remove { Events.RemoveHandler(customDrawNodeButton, value); } }
		public event CustomDrawNodeCellEventHandler CustomDrawNodeCell { add { Events.AddHandler(customDrawNodeCell, value); } remove { Events.RemoveHandler(customDrawNodeCell, value); } }
		public event CustomDrawNodeImagesEventHandler CustomDrawNodeImages { add { Events.AddHandler(customDrawNodeImages, value); } remove { Events.RemoveHandler(customDrawNodeImages, value); } }
		public event CustomDrawNodeIndicatorEventHandler CustomDrawNodeIndicator { add { Events.AddHandler(customDrawNodeIndicator, value); } remove { Events.RemoveHandler(customDrawNodeIndicator, value); } }
		public event CustomDrawNodePreviewEventHandler CustomDrawNodePreview { add { Events.AddHandler(customDrawNodePreview, value); } remove { Events.RemoveHandler(customDrawNodePreview, value); } }
		public event CustomDrawRowFooterEventHandler CustomDrawRowFooter { add { Events.AddHandler(customDrawRowFooter, value); } remove { Events.RemoveHandler(customDrawRowFooter, value); } }
		public event CustomDrawRowFooterCellEventHandler CustomDrawRowFooterCell { add { Events.AddHandler(customDrawRowFooterCell, value); } remove { Events.RemoveHandler(customDrawRowFooterCell, value); } }
		public event EventHandler DefaultPaintHelperChanged { add { Events.AddHandler(defaultPaintHelperChanged, value); } remove { Events.RemoveHandler(defaultPaintHelperChanged, value); } }
		public event EventHandler DragCancelNode { add { Events.AddHandler(dragCancelNode, value); } remove { Events.RemoveHandler(dragCancelNode, value); } }
		public event FocusedColumnChangedEventHandler FocusedColumnChanged { add { Events.AddHandler(focusedColumnChanged, value); } remove { Events.RemoveHandler(focusedColumnChanged, value); } }
		public event FocusedNodeChangedEventHandler FocusedNodeChanged { add { Events.AddHandler(focusedNodeChanged, value); } remove { Events.RemoveHandler(focusedNodeChanged, value); } }
		public event GetCustomNodeCellEditEventHandler GetCustomNodeCellEdit { add { Events.AddHandler(getCustomNodeCellEdit, value); } remove { Events.RemoveHandler(getCustomNodeCellEdit, value); } }
		public event GetCustomNodeCellStyleEventHandler GetCustomNodeCellStyle { add { Events.AddHandler(getCustomNodeCellStyle, value); } remove { Events.RemoveHandler(getCustomNodeCellStyle, value); } }
		public event GetCustomSummaryValueEventHandler GetCustomSummaryValue { add { Events.AddHandler(getCustomSummaryValue, value); } remove { Events.RemoveHandler(getCustomSummaryValue, value); } }
		public event GetNodeCellDefaultAlignmentEventHandler GetNodeCellDefaultAlignment { add { Events.AddHandler(getNodeCellDefaultAlignment, value); } remove { Events.RemoveHandler(getNodeCellDefaultAlignment, value); } }
		public event GetNodeDisplayValueEventHandler GetNodeDisplayValue { add { Events.AddHandler(getNodeDisplayValue, value); } remove { Events.RemoveHandler(getNodeDisplayValue, value); } }
		public event GetPreviewTextEventHandler GetPreviewText { add { Events.AddHandler(getPreviewText, value); } remove { Events.RemoveHandler(getPreviewText, value); } }
		/// <summary>
		/// The print variants reuse the handler types of GetCustomSummaryValue and GetPreviewText
		/// under their own keys. A screen handler is therefore not called while printing, and a
		/// print handler is not called on screen, unless it is attached to both events.
		/// </summary>
		public event GetCustomSummaryValueEventHandler GetPrintCustomSummaryValue { add { Events.AddHandler(getPrintCustomSummaryValue, value); } remove { Events.RemoveHandler(getPrintCustomSummaryValue, value); } }
		public event GetPreviewTextEventHandler GetPrintPreviewText { add { Events.AddHandler(getPrintPreviewText, value); } remove { Events.RemoveHandler(getPrintPreviewText, value); } }
		public event GetSelectImageEventHandler GetSelectImage { add { Events.AddHandler(getSelectImage, value); } remove { Events.RemoveHandler(getSelectImage, value); } }
		public event GetStateImageEventHandler GetStateImage { add { Events.AddHandler(getStateImage, value); } remove { Events.RemoveHandler(getStateImage, value); } }
		public event EventHandler HiddenEditor { add { Events.AddHandler(hiddenEditor, value); } remove { Events.RemoveHandler(hiddenEditor, value); } }
		public event EventHandler HideCustomizationForm { add { Events.AddHandler(hideCustomizationForm, value); } remove { Events.RemoveHandler(hideCustomizationForm, value); } }
		public event InvalidNodeExceptionEventHandler InvalidNodeException { add { Events.AddHandler(invalidNodeException, value); } remove { Events.RemoveHandler(invalidNodeException, value); } }
		public event InvalidValueExceptionEventHandler InvalidValueException { add { Events.AddHandler(invalidValueException, value); } remove { Events.RemoveHandler(invalidValueException, value); } }
		public event EventHandler LeftCoordChanged { add { Events.AddHandler(leftCoordChanged, value); } remove { Events.RemoveHandler(leftCoordChanged, value); } }
		public event NodeChangedEventHandler NodeChanged { add { Events.AddHandler(nodeChanged, value); } remove { Events.RemoveHandler(nodeChanged, value); } }
		public event EventHandler NodesReloaded { add { Events.AddHandler(nodesReloaded, value); } remove { Events.RemoveHandler(nodesReloaded, value); } }
		/// <summary>
		/// SelectImageClick and StateImageClick also share a delegate type but have separate keys,
		/// and are raised separately by RaiseSelectImageClick and RaiseStateImageClick.
		/// </summary>
		public event NodeClickEventHandler SelectImageClick { add { Events.AddHandler(selectImageClick, value); } remove { Events.RemoveHandler(selectImageClick, value); } }
		public event EventHandler SelectionChanged { add { Events.AddHandler(selectionChanged, value); } remove { Events.RemoveHandler(selectionChanged, value); } }
		public event EventHandler ShowCustomizationForm { add { Events.AddHandler(showCustomizationForm, value); } remove { Events.RemoveHandler(showCustomizationForm, value); } }
		public event CancelEventHandler ShowingEditor { add { Events.AddHandler(showingEditor, value); } remove { Events.RemoveHandler(showingEditor, value); } }
		public event TreeListMenuEventHandler ShowTreeListMenu { add { Events.AddHandler(showTreeListMenu, value); } remove { Events.RemoveHandler(showTreeListMenu, value); } }
		public event EventHandler ShownEditor { add { Events.AddHandler(shownEditor, value); } remove { Events.RemoveHandler(shownEditor, value); } }
		public event NodeClickEventHandler StateImageClick { add { Events.AddHandler(stateImageClick, value); } remove { Events.RemoveHandler(stateImageClick, value); } }
		public event EventHandler TopVisibleNodeIndexChanged { add { Events.AddHandler(topVisibleNodeIndexChanged, value); } remove { Events.RemoveHandler(topVisibleNodeIndexChanged, value); } }
		public event TreeListMenuItemClickEventHandler TreeListMenuItemClick { add { Events.AddHandler(treeListMenuItemClick, value); } remove { Events.RemoveHandler(treeListMenuItemClick, value); } }
		public event ValidateNodeEventHandler ValidateNode { add { Events.AddHandler(validateNode, value); } remove { Events.RemoveHandler(validateNode, value); } }
		public event BaseContainerValidateEditorEventHandler ValidatingEditor { add { Events.AddHandler(validatingEditor, value); } remove { Events.RemoveHandler(validatingEditor, value); } }

		/// <summary>
		/// Events[key] is cast to NodeEventHandler, so this helper may only be given keys whose
		/// public event is declared with that type: afterExpand, afterCollapse or afterFocusNode.
		/// Any other key would fail the cast once a handler is attached. The delegate is read into
		/// a local before it is called, so a handler that detaches itself during the call does not
		/// affect this call.
		/// </summary>
		void RaiseNodeEvent(object key, TreeListNode node) {
			NodeEventHandler handler = (NodeEventHandler)Events[key];
			if(handler != null) handler(this, new NodeEventArgs(node));
		}
		/// <summary>
		/// This helper is for keys whose event is declared as a plain EventHandler. Every key
		/// passed to it in this class belongs to such an event. The tree list is the sender, and
		/// EventArgs.Empty is passed rather than a new object.
		/// </summary>
		void RaiseEvent(object key) {
			EventHandler handler = (EventHandler)Events[key];
			if(handler != null) handler(this, EventArgs.Empty);
		}
		/// <summary>
		/// The Raise methods are virtual, so a subclass can intercept an event. An override that
		/// does not call the base method stops the public handlers from running.
		/// </summary>
		protected virtual void RaiseAfterExpand(TreeListNode node) { RaiseNodeEvent(afterExpand, node); }
		protected virtual void RaiseAfterCollapse(TreeListNode node) { RaiseNodeEvent(afterCollapse, node); }
		protected virtual void RaiseAfterFocusNode(TreeListNode node) { RaiseNodeEvent(afterFocusNode, node); }
		/// <summary>
		/// With no handler attached, canFocus keeps whatever the caller passed. With handlers,
		/// canFocus is replaced by e.CanFocus as the last handler left it. All handlers share one
		/// args object, so a later handler sees and can undo an earlier handler's change. The args
		/// are built only from the two nodes, so CanFocus starts from the args class's own initial
		/// value, not from the caller's canFocus.
		/// </summary>
		protected virtual void RaiseBeforeFocusNode(TreeListNode oldNode, TreeListNode node, ref bool canFocus) {
			BeforeFocusNodeEventHandler handler = (BeforeFocusNodeEventHandler)Events[beforeFocusNode];
			if(handler == null) return;
			BeforeFocusNodeEventArgs e = new BeforeFocusNodeEventArgs(oldNode, node);
			handler(this, e);
			canFocus = e.CanFocus;
		}
		/// <summary>
		/// Creates one FocusedNodeChangedEventArgs holding the previous and new node, and only when
		/// someone is listening.
		/// </summary>
		protected virtual void RaiseFocusedNodeChanged(TreeListNode oldNode, TreeListNode node) {
			FocusedNodeChangedEventHandler handler = (FocusedNodeChangedEventHandler)Events[focusedNodeChanged];
			if(handler != null) handler(this, new FocusedNodeChangedEventArgs(oldNode, node));
		}
		/// <summary>
		/// The old node is the one now shown at the old row index, if any.
		/// </summary>
		protected virtual void RaiseFocusedNodeChanged(int oldRowIndex, int newRowIndex) {
			// A negative old index gives a null old node. For example, -1 is the value the
			// constructor gives focusedRowIndex, so the first focus change reports no previous
			// node. The new node is read from FocusedNode, not derived from newRowIndex, so this
			// overload must be called after the focused node has been updated.
			RaiseFocusedNodeChanged(oldRowIndex < 0 ? null : GetNodeByVisibleIndex(oldRowIndex), FocusedNode);
		}
		/// <summary>
		/// The parameter order is new index, then old index, and the args receive the columns in
		/// that same order. Both indexes go straight into VisibleColumns with no bounds check here.
		/// They are looked up only when a handler is attached.
		/// </summary>
		protected virtual void RaiseFocusedColumnChanged(int newIndex, int oldIndex) {
			FocusedColumnChangedEventHandler handler = (FocusedColumnChangedEventHandler)Events[focusedColumnChanged];
			if(handler != null) handler(this, new FocusedColumnChangedEventArgs(VisibleColumns[newIndex], VisibleColumns[oldIndex]));
		}
		/// <summary>
		/// For this method and the similar ones below, the caller builds the args and passes them
		/// in. Handlers change that same object in place, and any result is read from it by the
		/// caller after the method returns.
		/// </summary>
		protected virtual void RaiseCalcNodeDragImageIndex(CalcNodeDragImageIndexEventArgs e) {
			CalcNodeDragImageIndexEventHandler handler = (CalcNodeDragImageIndexEventHandler)Events[calcNodeDragImageIndex];
			if(handler != null) handler(this, e);
		}
		/// <summary>
		/// The args start with the caller's height, and the final NodeHeight is written back. For
		/// example, if 18 is passed and a handler sets NodeHeight to 30, nodeHeight becomes 30.
		/// With no handler, it stays 18.
		/// </summary>
		protected virtual void RaiseCalcNodeHeight(TreeListNode node, ref int nodeHeight) {
			CalcNodeHeightEventHandler handler = (CalcNodeHeightEventHandler)Events[calcNodeHeight];
			if(handler == null) return;
			CalcNodeHeightEventArgs e = new CalcNodeHeightEventArgs(node, nodeHeight);
			handler(this, e);
			nodeHeight = e.NodeHeight;
		}
		/// <summary>
		/// Comparison handlers pass their outcome through fields of e. This method returns nothing
		/// itself.
		/// </summary>
		protected virtual void RaiseCompareNodeValues(CompareNodeValuesEventArgs e) {
			CompareNodeValuesEventHandler handler = (CompareNodeValuesEventHandler)Events[compareNodeValues];
			if(handler != null) handler(this, e);
		}
		/// <summary>
		/// The custom draw methods from here on only pass the caller's args to the handlers.
		/// Whatever the handlers record in e is read back by the code that called them.
		/// </summary>
		protected virtual void RaiseCustomDrawColumnHeader(CustomDrawColumnHeaderEventArgs e) {
			CustomDrawColumnHeaderEventHandler handler = (CustomDrawColumnHeaderEventHandler)Events[customDrawColumnHeader];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseCustomDrawEmptyArea(CustomDrawEmptyAreaEventArgs e) {
			CustomDrawEmptyAreaEventHandler handler = (CustomDrawEmptyAreaEventHandler)Events[customDrawEmptyArea];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseCustomDrawFooter(CustomDrawEventArgs e) {
			CustomDrawFooterEventHandler handler = (CustomDrawFooterEventHandler)Events[customDrawFooter];
			if(handler != null) handler(this, e);
		}
		/// <summary>
		/// Unlike its neighbours, this method is protected internal, so other types in the same
		/// assembly can raise CustomDrawFooterCell directly.
		/// </summary>
		protected internal virtual void RaiseCustomDrawFooterCell(CustomDrawFooterCellEventArgs e) {
			CustomDrawFooterCellEventHandler handler = (CustomDrawFooterCellEventHandler)Events[customDrawFooterCell];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseCustomDrawNodeButton(CustomDrawNodeButtonEventArgs e) {
			CustomDrawNodeButtonEventHandler handler = (CustomDrawNodeButtonEventHandler)Events[customDrawNodeButton];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseCustomDrawNodeCell(CustomDrawNodeCellEventArgs e) {
			CustomDrawNodeCellEventHandler handler = (CustomDrawNodeCellEventHandler)Events[customDrawNodeCell];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseCustomDrawNodeImages(CustomDrawNodeImagesEventArgs e) {
			CustomDrawNodeImagesEventHandler handler = (CustomDrawNodeImagesEventHandler)Events[customDrawNodeImages];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseCustomDrawNodeIndicator(CustomDrawNodeIndicatorEventArgs e) {
			CustomDrawNodeIndicatorEventHandler handler = (CustomDrawNodeIndicatorEventHandler)Events[customDrawNodeIndicator];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseCustomDrawNodePreview(CustomDrawNodePreviewEventArgs e) {
			CustomDrawNodePreviewEventHandler handler = (CustomDrawNodePreviewEventHandler)Events[customDrawNodePreview];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseCustomDrawRowFooter(CustomDrawRowFooterEventArgs e) {
			CustomDrawRowFooterEventHandler handler = (CustomDrawRowFooterEventHandler)Events[customDrawRowFooter];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseCustomDrawRowFooterCell(CustomDrawRowFooterCellEventArgs e) {
			CustomDrawRowFooterCellEventHandler handler = (CustomDrawRowFooterCellEventHandler)Events[customDrawRowFooterCell];
			if(handler != null) handler(this, e);
		}
		/// <summary>
		/// Both of these fire plain EventHandler events through RaiseEvent, with EventArgs.Empty.
		/// </summary>
		protected virtual void RaiseDefaultPaintHelperChanged() { RaiseEvent(defaultPaintHelperChanged); }
		protected virtual void RaiseDragCancelNode() { RaiseEvent(dragCancelNode); }
		protected virtual void RaiseGetNodeCellDefaultAlignment(GetNodeCellDefaultAlignmentEventArgs e) {
			GetNodeCellDefaultAlignmentEventHandler handler = (GetNodeCellDefaultAlignmentEventHandler)Events[getNodeCellDefaultAlignment];
			if(handler != null) handler(this, e);
		}
		/// <summary>
		/// The args come from the caller, but val is overwritten with e.Value only when a handler
		/// exists. With no handler, val keeps the caller's value even if e holds something
		/// different.
		/// </summary>
		protected virtual void RaiseGetNodeDisplayValue(GetNodeDisplayValueEventArgs e, ref object val) {
			GetNodeDisplayValueEventHandler handler = (GetNodeDisplayValueEventHandler)Events[getNodeDisplayValue];
			if(handler == null) return;
			handler(this, e);
			val = e.Value;
		}
		/// <summary>
		/// The constructor order is (node, imageIndex, focused), which differs from this method's
		/// parameter order. For example, if 2 is passed and a handler sets NodeImageIndex to 5,
		/// imageIndex becomes 5. With no handler, it stays 2.
		/// </summary>
		protected virtual void RaiseGetSelectImage(TreeListNode node, bool focused, ref int imageIndex) {
			GetSelectImageEventHandler handler = (GetSelectImageEventHandler)Events[getSelectImage];
			if(handler == null) return;
			GetSelectImageEventArgs e = new GetSelectImageEventArgs(node, imageIndex, focused);
			handler(this, e);
			imageIndex = e.NodeImageIndex;
		}
		/// <summary>
		/// This uses the same copy-in and copy-back scheme as RaiseGetSelectImage, but without a
		/// focus flag.
		/// </summary>
		protected virtual void RaiseGetStateImage(TreeListNode node, ref int imageIndex) {
			GetStateImageEventHandler handler = (GetStateImageEventHandler)Events[getStateImage];
			if(handler == null) return;
			GetStateImageEventArgs e = new GetStateImageEventArgs(node, imageIndex);
			handler(this, e);
			imageIndex = e.NodeImageIndex;
		}
		protected virtual void RaiseShowCustomizationForm() { RaiseEvent(showCustomizationForm); }
		/// <summary>
		/// This method has the sender-and-args signature of EventHandler, so it can be attached
		/// directly to another object's event. The incoming sender and e are ignored. Subscribers
		/// always receive the tree list as sender and EventArgs.Empty.
		/// </summary>
		protected virtual void RaiseHideCustomizationForm(object sender, EventArgs e) { RaiseEvent(hideCustomizationForm); }
		/// <summary>
		/// These raise notifications about the horizontal offset and the top row, with no args
		/// describing the new values. Handlers read LeftCoord or TopVisibleNodeIndex themselves.
		/// </summary>
		protected virtual void RaiseLeftCoordChanged() { RaiseEvent(leftCoordChanged); }
		protected virtual void RaiseTopVisibleNodeIndexChanged() { RaiseEvent(topVisibleNodeIndexChanged); }
		/// <summary>
		/// Passes the caller's NodeChangedEventArgs to the handlers unchanged.
		/// </summary>
		protected virtual void RaiseNodeChanged(NodeChangedEventArgs e) {
			NodeChangedEventHandler handler = (NodeChangedEventHandler)Events[nodeChanged];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseNodesReloaded() { RaiseEvent(nodesReloaded); }
		/// <summary>
		/// Each click event is looked up under its own key, although both share
		/// NodeClickEventHandler.
		/// </summary>
		protected virtual void RaiseSelectImageClick(NodeClickEventArgs e) {
			NodeClickEventHandler handler = (NodeClickEventHandler)Events[selectImageClick];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseStateImageClick(NodeClickEventArgs e) {
			NodeClickEventHandler handler = (NodeClickEventHandler)Events[stateImageClick];
			if(handler != null) handler(this, e);
		}
		/// <summary>
		/// OnSelectionChanged runs before the public handlers, so whatever it does is finished by
		/// the time SelectionChanged subscribers run. This method is protected internal, so code
		/// elsewhere in the assembly can trigger it.
		/// </summary>
		protected internal virtual void RaiseSelectionChanged() {
			OnSelectionChanged();
			RaiseEvent(selectionChanged);
		}
		/// <summary>
		/// The menu args come from the caller. Any choices the handlers make are read from e after
		/// the call.
		/// </summary>
		protected virtual void RaiseShowTreeListMenu(TreeListMenuEventArgs e) {
			TreeListMenuEventHandler handler = (TreeListMenuEventHandler)Events[showTreeListMenu];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseTreeListMenuItemClick(TreeListMenuItemClickEventArgs e) {
			TreeListMenuItemClickEventHandler handler = (TreeListMenuItemClickEventHandler)Events[treeListMenuItemClick];
			if(handler != null) handler(this, e);
		}
	}
}
