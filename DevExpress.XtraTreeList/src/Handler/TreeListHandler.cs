/*
 * Translates mouse, drag-and-drop and key events into tree list actions through a small state
 * machine. GetHitTest classifies a point as customization form, header, footer, a part of a row, a
 * row footer or the empty area, and the mouse handlers start from its result. OnMouseDown chooses
 * a state such as ColumnSizing, ColumnPressed or NodePressed. OnMouseMove advances that state, by
 * resizing or by turning a press into a column or node drag. OnMouseUp finishes the state and
 * returns to Regular unless the control is editing. The pressed column and node, sizingIndex and
 * the StateData in data carry information from one event to the next. Keys go through ProcessKey,
 * which serves an open editor before navigation.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Menu;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.ViewInfo;

namespace DevExpress.XtraTreeList.Handler {
	/// <summary>
	/// Turns mouse and keys into tree list actions: focusing and editing cells, expanding nodes,
	/// sizing and sorting columns, the header and footer menus, and keyboard navigation.
	/// </summary>
	public class TreeListHandler {
		TreeList treeList;
		/// <summary>
		/// Shared between events: the last down hit test and point, the sizing line, the selection
		/// anchor, the drag info and the menus, which are created once.
		/// </summary>
		StateData data;
		TreeListState state;
		TreeListColumn pressedColumn;
		TreeListNode pressedNode;
		/// <summary>
		/// The visible index of the column being sized, fixed when the press lands on its edge.
		/// </summary>
		int sizingIndex;

		public TreeListHandler(TreeList treeList) {
			this.treeList = treeList;
			this.data = new StateData(treeList);
			this.state = TreeListState.Regular;
		}
		public TreeListState State { get { return state; } }
		public void SetControlState(TreeListState newState) {
			// The state is set without any cleanup; the mouse handlers act on it at the next
			// event.
			state = newState;
		}
		/// <summary>
		/// A sizing drag ends when the mouse button was released outside the control.
		/// </summary>
		public void CheckSizingState() {
			if(state == TreeListState.ColumnSizing && Control.MouseButtons == MouseButtons.None) {
				state = TreeListState.Regular;
				// -1 in sizingLineX means there is no sizing line.
				data.sizingLineX = -1;
			}
		}
		public void OnPositionChanged() {
			treeList.InvalidateNodes();
		}
		/// <summary>
		/// The anchor of a Shift range follows the focus unless a range is being extended.
		/// </summary>
		public void OnSelectionChanged() {
			// SelectNode clears canChangeAnchor for a multi-select Shift click, so the anchor
			// stays put while a range is extended.
			if(data.canChangeAnchor) data.anchorNode = treeList.FocusedNode;
		}

		#region hit test
		public TreeListHitTest GetHitTest(Point pt) {
			TreeListHitTest ht = new TreeListHitTest();
			ht.MousePoint = pt;
			TreeListViewInfo vi = treeList.ViewInfo;
			ViewRects vr = vi.ViewRects;
			Form form = treeList.CustomizationForm;
			// The form is tested first, in screen coordinates, because it floats above the control
			// and could cover headers or rows.
			if(form != null && form.Visible && form.Bounds.Contains(treeList.PointToScreen(pt))) {
				ht.HitInfoType = HitInfoType.CustomizationForm;
				return ht;
			}
			// Outside the client area the hit keeps its default type.
			if(!vr.Client.Contains(pt)) return ht;
			if(vr.ColumnPanel.Contains(pt)) {
				foreach(ColumnInfo ci in vi.ColumnsInfo.Columns) {
					if(!ci.Bounds.Contains(pt)) continue;
					ht.ColumnInfo = ci;
					ht.MouseDest = ci.Bounds;
					// The last 4 pixels of a resizable header count as its edge. For example, a
					// header spanning X 100 to 180 gives ColumnEdge for X 176 through 179.
					if(ci.Type == ColumnInfo.ColumnInfoType.BehindColumn) ht.HitInfoType = HitInfoType.BehindColumn;
					else if(ci.Type == ColumnInfo.ColumnInfoType.ColumnButton) ht.HitInfoType = HitInfoType.ColumnButton;
					else if(pt.X >= ci.Bounds.Right - 4 && ci.Column.IsOption(ColumnOptions.CanResized)) ht.HitInfoType = HitInfoType.ColumnEdge;
					else ht.HitInfoType = HitInfoType.Column;
					return ht;
				}
				// A point on the header panel but past every header gives a hit with no column.
				return ht;
			}
			if(vr.Footer.Contains(pt)) {
				ht.HitInfoType = HitInfoType.SummaryFooter;
				ht.MouseDest = vr.Footer;
				foreach(ColumnInfo ci in vi.ColumnsInfo.Columns) {
					// Only X is compared, so each column owns a vertical strip of the footer. A
					// column without a summary still yields an empty FooterItem, so the footer
					// menu can open for it.
					if(ci.Column == null || pt.X < ci.Bounds.Left || pt.X >= ci.Bounds.Right) continue;
					ht.FooterItem = vi.SummaryFooterInfo[ci.Column];
					if(ht.FooterItem == null) ht.FooterItem = new FooterItem(Rectangle.Empty, string.Empty, ci.Column, SummaryItemType.None);
				}
				return ht;
			}
			foreach(RowInfo ri in vi.RowsInfo.Rows) {
				if(!ri.Bounds.Contains(pt)) continue;
				ht.RowInfo = ri;
				ht.MouseDest = ri.Bounds;
				// The row parts are tested in this order, so a point inside two of these
				// rectangles takes the first one matched.
				if(ri.IndicatorRect.Contains(pt)) ht.HitInfoType = HitInfoType.RowIndicator;
				else if(ri.ButtonRect.Contains(pt)) ht.HitInfoType = HitInfoType.Button;
				else if(ri.SelectImageRect.Contains(pt)) ht.HitInfoType = HitInfoType.SelectImage;
				else if(ri.StateImageRect.Contains(pt)) ht.HitInfoType = HitInfoType.StateImage;
				else if(ri.PreviewRect.Contains(pt)) ht.HitInfoType = HitInfoType.RowPreview;
				else if(ri.IndentInfo.Bounds.Contains(pt)) ht.HitInfoType = HitInfoType.RowIndent;
				else ht.HitInfoType = HitInfoType.Row;
				foreach(CellInfo cell in ri.Cells) {
					// Cells are searched only when no more specific part of the row was hit.
					if(ht.HitInfoType != HitInfoType.Row || !cell.CellRect.Contains(pt)) continue;
					ht.HitInfoType = HitInfoType.Cell;
					ht.CellInfo = cell;
					ht.ColumnInfo = cell.ColumnInfo;
					ht.MouseDest = cell.CellRect;
				}
				return ht;
			}
			foreach(RowFooterInfo rf in vi.RowsInfo.RowFooters) {
				if(!rf.FooterRect.Contains(pt)) continue;
				ht.HitInfoType = HitInfoType.RowFooter;
				ht.RowFooterInfo = rf;
				ht.MouseDest = rf.FooterRect;
				foreach(FooterItem item in rf.FooterItems)
					if(pt.X >= item.ItemRect.Left && pt.X < item.ItemRect.Right) ht.FooterItem = item;
				foreach(ColumnInfo ci in vi.ColumnsInfo.Columns)
					if(ht.FooterItem == null && ci.Column != null && pt.X >= ci.Bounds.Left && pt.X < ci.Bounds.Right)
						ht.FooterItem = new FooterItem(Rectangle.Empty, string.Empty, ci.Column, SummaryItemType.None);
				return ht;
			}
			// A point inside the rows area but on no row is Empty; the rest of the client area
			// keeps the default type.
			if(vr.Rows.Contains(pt)) ht.HitInfoType = HitInfoType.Empty;
			return ht;
		}
		/// <summary>
		/// The full text of a cell or caption that is cut off.
		/// </summary>
		public ToolTipControlInfo GetObjectTipInfo(Point pt) {
			TreeListHitTest ht = GetHitTest(pt);
			string text = null;
			Rectangle r = Rectangle.Empty;
			System.Drawing.Font font = null;
			if(ht.HitInfoType == HitInfoType.Cell) {
				text = ht.CellInfo.ViewInfo.DisplayText;
				r = ht.CellInfo.CellValueRect;
				font = ht.CellInfo.Style.Font;
			}
			else if(ht.HitInfoType == HitInfoType.Column) {
				text = ht.ColumnInfo.Caption;
				r = ht.ColumnInfo.CaptionRect;
				font = ht.ColumnInfo.Style.Font;
			}
			// A point without text gives no tip.
			if(text == null || text.Length == 0) return null;
			// A tip appears only when the measured text is wider than its rectangle. For example,
			// text 130 wide in a 100-wide cell gets a tip, while text 90 wide does not.
			if(treeList.ViewInfo.Graphics.MeasureString(text, font).Width <= r.Width) return null;
			return new ToolTipControlInfo(ht.MouseDest, text);
		}
		#endregion

		#region mouse
		public void OnMouseDown(MouseEventArgs e) {
			Point pt = new Point(e.X, e.Y);
			TreeListHitTest ht = GetHitTest(pt);
			// These are saved so that OnMouseMove can measure the drag distance and OnMouseUp can
			// compare the release with the press.
			data.downHitTest = ht;
			data.lastDownPoint = pt;
			switch(ht.HitInfoType) {
				case HitInfoType.CustomizationForm:
					// A press on the form starts a column drag only when its list box has a
					// pressed column.
					if(treeList.CustomizationForm.PressedColumn == null) break;
					pressedColumn = treeList.CustomizationForm.PressedColumn;
					state = TreeListState.ColumnDragging;
					break;
				case HitInfoType.ColumnEdge:
					if(e.Button != MouseButtons.Left) break;
					// The open editor is closed first, which posts its value, before the layout
					// starts to change.
					treeList.CloseEditor();
					state = TreeListState.ColumnSizing;
					// The column is remembered by its visible index, and OnMouseMove sums the
					// widths of the columns left of it.
					sizingIndex = ht.ColumnInfo.Column.VisibleIndex;
					data.sizingLineX = e.X;
					break;
				case HitInfoType.Column:
					treeList.CloseEditor();
					if(e.Button == MouseButtons.Right) {
						ShowColumnMenu(ht.ColumnInfo.Column, pt);
						break;
					}
					if(e.Button != MouseButtons.Left) break;
					state = TreeListState.ColumnPressed;
					pressedColumn = ht.ColumnInfo.Column;
					// The header is only drawn pressed here; sorting is decided on release.
					ht.ColumnInfo.Pressed = true;
					treeList.Invalidate(ht.ColumnInfo.Bounds);
					break;
				case HitInfoType.SummaryFooter:
				case HitInfoType.RowFooter:
					if(e.Button == MouseButtons.Right && ht.FooterItem != null) ShowFooterMenu(ht.FooterItem.Column, ht.HitInfoType == HitInfoType.SummaryFooter, pt);
					break;
				case HitInfoType.Button:
					// The expand button toggles at once, whatever mouse button is pressed.
					ht.RowInfo.Node.Expanded = !ht.RowInfo.Node.Expanded;
					break;
				case HitInfoType.SelectImage:
					FocusNode(ht.RowInfo.Node);
					treeList.InternalSelectImageClick(ht);
					break;
				case HitInfoType.StateImage:
					FocusNode(ht.RowInfo.Node);
					treeList.InternalStateImageClick(ht);
					break;
				case HitInfoType.RowIndicator:
				case HitInfoType.RowIndent:
				case HitInfoType.Row:
				case HitInfoType.RowPreview:
					SelectNode(ht.RowInfo.Node);
					PressNode(e, ht.RowInfo.Node);
					break;
				case HitInfoType.Cell:
					SelectNode(ht.RowInfo.Node);
					// If the focus did not reach the node, the focused column and the editor are
					// left as they were.
					if(treeList.FocusedNode != ht.RowInfo.Node) break;
					treeList.FocusedColumn = ht.ColumnInfo.Column;
					// A left press opens the editor at once unless MouseUpEditorActivation defers
					// it to the release. The press can start a node drag only when no editor is
					// open.
					if(e.Button == MouseButtons.Left && treeList.FocusedColumn == ht.ColumnInfo.Column &&
						!treeList.IsSetOption(BehaviorOptionsFlags.MouseUpEditorActivation))
						treeList.ShowEditor();
					if(treeList.ActiveEditor == null) PressNode(e, ht.RowInfo.Node);
					break;
			}
		}
		public void OnMouseMove(MouseEventArgs e) {
			if(state == TreeListState.ColumnSizing) {
				// The delta is measured from the previous event, not from the press, because
				// sizingLineX moves after each resize.
				int delta = e.X - data.sizingLineX;
				if(delta == 0) return;
				int left = 0;
				// left is the X offset of the sized column. The last argument is therefore the
				// room from its left edge to the client's right edge, less the indicator.
				for(int i = 0; i < sizingIndex; i++) left += treeList.VisibleColumns[i].VisibleWidth;
				treeList.ResizeColumn(sizingIndex, delta, treeList.ClientWidth - treeList.ViewInfo.ViewRects.IndicatorWidth - left);
				data.sizingLineX = e.X;
				return;
			}
			if(state == TreeListState.NodePressed) {
				Size drag = SystemInformation.DragSize;
				// Moving more than half the system drag size on either axis starts the drag. For
				// example, with a 4-pixel drag size, a move of 3 pixels does.
				if(Math.Abs(e.X - data.lastDownPoint.X) > drag.Width / 2 || Math.Abs(e.Y - data.lastDownPoint.Y) > drag.Height / 2) DragNode();
				return;
			}
			// A header press becomes a drag only after more than 4 pixels of horizontal movement,
			// and only if the column may be moved; otherwise the release sorts the column.
			if(state == TreeListState.ColumnPressed && Math.Abs(e.X - data.lastDownPoint.X) > 4 && pressedColumn.IsOption(ColumnOptions.CanMoved))
				state = TreeListState.ColumnDragging;
			if(state == TreeListState.ColumnDragging) {
				treeList.Cursor = Cursors.Hand;
				return;
			}
			TreeListHitTest ht = GetHitTest(new Point(e.X, e.Y));
			// With nothing pressed, only the cursor and the hot tracking follow the mouse.
			treeList.Cursor = ht.HitInfoType == HitInfoType.ColumnEdge ? Cursors.VSplit : Cursors.Default;
			data.mouseHover.CheckMouseHotTrack(ht);
		}
		public void OnMouseUp(MouseEventArgs e) {
			TreeListState old = state;
			// The Editing state survives the release; every other state goes back to Regular.
			if(state != TreeListState.Editing) state = TreeListState.Regular;
			pressedNode = null;
			if(old == TreeListState.ColumnSizing) {
				data.sizingLineX = -1;
				return;
			}
			if(old == TreeListState.ColumnDragging) {
				TreeListColumn column = pressedColumn;
				pressedColumn = null;
				treeList.Cursor = Cursors.Default;
				// The drag may have started on the customization form, whose list box forwards the
				// release; the cursor's own position is taken rather than the forwarded one.
				DropColumn(column, treeList.PointToClient(Control.MousePosition));
				treeList.RefreshColumnsInfo();
				return;
			}
			if(old == TreeListState.ColumnPressed) {
				TreeListColumn column = pressedColumn;
				pressedColumn = null;
				TreeListHitTest ht = GetHitTest(new Point(e.X, e.Y));
				// The column sorts only when released on the same header it was pressed on.
				// Ascending becomes Descending, and any other order, including None, becomes
				// Ascending.
				if(ht.HitInfoType == HitInfoType.Column && ht.ColumnInfo.Column == column && column.IsOption(ColumnOptions.CanSorted))
					column.SortOrder = column.SortOrder == SortOrder.Ascending ? SortOrder.Descending : SortOrder.Ascending;
				treeList.RefreshColumnsInfo();
				return;
			}
			// With MouseUpEditorActivation the editor opens only when the press and the release
			// hit the same cell.
			if(e.Button == MouseButtons.Left && data.downHitTest.HitInfoType == HitInfoType.Cell &&
				treeList.IsSetOption(BehaviorOptionsFlags.MouseUpEditorActivation)) {
				TreeListHitTest ht = GetHitTest(new Point(e.X, e.Y));
				if(ht.HitInfoType == HitInfoType.Cell && ht.IsEqual(data.downHitTest)) treeList.ShowEditor();
			}
		}
		/// <summary>
		/// Dropped on the header panel the column goes between the headers left and right of the
		/// point; dropped on the customization form it is hidden, if its options allow.
		/// </summary>
		void DropColumn(TreeListColumn column, Point pt) {
			TreeListHitTest ht = GetHitTest(pt);
			if(treeList.ViewInfo.ViewRects.ColumnPanel.Contains(pt)) {
				int index = 0;
				// Counts the headers whose midpoint lies left of the point, skipping the dragged
				// column itself. For example, a drop at X 150 over midpoints 50, 120 and 200 gives
				// index 2.
				foreach(ColumnInfo ci in treeList.ViewInfo.ColumnsInfo.Columns)
					if(ci.Type == ColumnInfo.ColumnInfoType.Column && ci.Column != column && ci.Bounds.Left + ci.Bounds.Width / 2 < pt.X) index++;
				column.VisibleIndex = index;
			}
			else if(ht.HitInfoType == HitInfoType.CustomizationForm && column.IsOption(ColumnOptions.CanMovedToCustomizationForm))
				column.VisibleIndex = -1;
		}
		/// <summary>
		/// An open editor is posted first: moving the focus lays the rows out again, which would
		/// close it without its value.
		/// </summary>
		void FocusNode(TreeListNode node) {
			if(treeList.ActiveEditor != null && node != treeList.FocusedNode) treeList.CloseEditor();
			if(treeList.ActiveEditor == null && !treeList.Focused) treeList.Focus();
			treeList.FocusedNode = node;
		}
		/// <summary>
		/// With MultiSelect, Ctrl adds or removes the node and Shift selects the visible rows
		/// from the anchor node; a plain click selects only the node.
		/// </summary>
		void SelectNode(TreeListNode node) {
			Keys keys = Control.ModifierKeys;
			bool multi = treeList.IsSetOption(BehaviorOptionsFlags.MultiSelect);
			// Anchor updates are blocked only for a multi-select Shift click. The finally block
			// allows them again even if focusing throws.
			data.canChangeAnchor = !(multi && (keys & Keys.Shift) != 0);
			try {
				FocusNode(node);
				// The selection changes only when the focus reached the node and MultiSelect is
				// on.
				if(treeList.FocusedNode != node || !multi) return;
				if((keys & Keys.Control) != 0) {
					if(treeList.Selection.Contains(node)) treeList.Selection.Remove(node);
					else treeList.Selection.Add(node);
				}
				else if((keys & Keys.Shift) != 0 && data.anchorNode != null) {
					int from = treeList.GetVisibleIndexByNode(data.anchorNode), to = treeList.GetVisibleIndexByNode(node);
					treeList.Selection.InternalClear();
					// Both ends are included in either direction. For example, an anchor at
					// visible row 5 and a click on row 2 select rows 2 through 5.
					for(int i = Math.Min(from, to); i <= Math.Max(from, to); i++) treeList.Selection.Add(treeList.GetNodeByVisibleIndex(i));
				}
				else treeList.Selection.Set(node);
			}
			finally {
				data.canChangeAnchor = true;
			}
		}
		void ShowColumnMenu(TreeListColumn column, Point pt) {
			// The menu is created once, then filled again for each column before it is shown.
			if(data.columnMenu == null) data.columnMenu = new TreeListColumnMenu();
			data.columnMenu.InitMenu(column, treeList);
			treeList.DoShowTreeListMenu(data.columnMenu, pt);
		}
		void ShowFooterMenu(TreeListColumn column, bool isFooter, Point pt) {
			if(data.footerMenu == null) data.footerMenu = new TreeListFooterMenu();
			data.footerMenu.InitMenu(column, isFooter);
			treeList.DoShowTreeListMenu(data.footerMenu, pt);
		}
		#endregion

		#region node dragging
		/// <summary>
		/// A left press on the focused node may start dragging it, when nodes can be dragged.
		/// </summary>
		void PressNode(MouseEventArgs e, TreeListNode node) {
			// Only the focused node can start a drag, so a click that failed to move the focus
			// does not drag.
			if(e.Button != MouseButtons.Left || !treeList.IsSetOption(BehaviorOptionsFlags.DragNodes) || treeList.FocusedNode != node) return;
			pressedNode = node;
			state = TreeListState.NodePressed;
		}
		/// <summary>
		/// Drags the pressed node, unless a BeforeDragNode handler refuses; a drag dropped
		/// nowhere is reported as cancelled.
		/// </summary>
		void DragNode() {
			TreeListNode node = pressedNode;
			pressedNode = null;
			// When the drag is refused, the handler goes back to Regular without starting a drag.
			if(!treeList.InternalGetCanDragNode(node)) {
				state = TreeListState.Regular;
				return;
			}
			state = TreeListState.NodeDragging;
			data.dragInfo.Reset();
			DragDropEffects effect = DragDropEffects.None;
			try {
				// DoDragDrop blocks until the drop ends. The finally block resets the state and
				// the drag arrow even if an event handler throws.
				effect = treeList.DoDragDrop(node, DragDropEffects.Move | DragDropEffects.Copy);
			}
			finally {
				state = TreeListState.Regular;
				SetDragTarget(null, Point.Empty);
				data.dragInfo.Reset();
			}
			if(effect == DragDropEffects.None) treeList.InternalDragCancelNode();
		}
		/// <summary>
		/// The node dragged over the row under the point, or null when it may not be dropped
		/// there: on itself, on a node inside it, or from another tree list.
		/// </summary>
		RowInfo GetDropRow(DragEventArgs e, out TreeListNode node) {
			node = e.Data.GetData(typeof(TreeListNode)) as TreeListNode;
			// Only TreeListNode data that belongs to this same tree list can be dropped.
			if(node == null || node.TreeList != treeList) return null;
			RowInfo ri = GetHitTest(treeList.PointToClient(new Point(e.X, e.Y))).RowInfo;
			// A drop on the node itself or on one of its descendants would make the node its own
			// ancestor, so it is refused.
			if(ri == null || ri.Node == node || ri.Node.HasAsParent(node)) return null;
			return ri;
		}
		void SetDragTarget(RowInfo ri, Point screenPoint) {
			if(ri == null) {
				// With no target shown there is nothing to repaint, and the painter keeps its
				// current info.
				if(data.dragInfo.RowInfo == null) return;
				data.dragInfo.RowInfo = null;
				treeList.InvalidateDragArrow();
			}
			else {
				Point pt = treeList.PointToClient(screenPoint);
				data.RefreshDragArrow(ri, screenPoint);
				// The upper quarter of the row means inserting before it. For example, a row from
				// Y 100 to 120 inserts before it when Y is below 105.
				data.RefreshDragArrow(pt.Y < ri.Bounds.Top + ri.Bounds.Height / 4, screenPoint);
			}
			treeList.Painter.dragInfo = data.dragInfo;
		}
		/// <summary>
		/// Ctrl copies when the options allow cloning; the view scrolls near its top and bottom
		/// edges, and a collapsed target opens with ExpandNodeOnDrag.
		/// </summary>
		public void OnDragOver(DragEventArgs e) {
			TreeListNode node;
			RowInfo ri = GetDropRow(e, out node);
			Point pt = treeList.PointToClient(new Point(e.X, e.Y));
			ViewRects vr = treeList.ViewInfo.ViewRects;
			// Within 8 pixels of the top or bottom of the rows, each drag-over scrolls one row,
			// even when the target is not valid.
			if(pt.Y < vr.Rows.Top + 8) treeList.TopVisibleNodeIndex--;
			else if(pt.Y > vr.Rows.Bottom - 8) treeList.TopVisibleNodeIndex++;
			if(ri == null) {
				e.Effect = DragDropEffects.None;
				SetDragTarget(null, Point.Empty);
				return;
			}
			// Bit 8 of KeyState is the Ctrl key.
			bool copy = (e.KeyState & 8) != 0 && treeList.IsSetOption(BehaviorOptionsFlags.CanCloneNodesOnDrop);
			e.Effect = copy ? DragDropEffects.Copy : DragDropEffects.Move;
			data.dragInfo.LastEffect = e.Effect;
			if(treeList.IsSetOption(BehaviorOptionsFlags.ExpandNodeOnDrag) && ri.Node.HasChildren && !ri.Node.Expanded) {
				ri.Node.Expanded = true;
				// Expanding the node rebuilds the rows, so the row info is fetched again for the
				// same node.
				ri = treeList.ViewInfo.RowsInfo[ri.Node];
			}
			SetDragTarget(ri, new Point(e.X, e.Y));
		}
		public void OnDragLeave() {
			SetDragTarget(null, Point.Empty);
		}
		/// <summary>
		/// Dropped on the upper quarter of a row the node goes before it, among its siblings;
		/// lower down it becomes the row's last child, and its new parents are expanded.
		/// </summary>
		public void OnDragDrop(DragEventArgs e) {
			TreeListNode node;
			RowInfo ri = GetDropRow(e, out node);
			// The insert position comes from the last drag-over; the drop itself does not compute
			// it again.
			bool before = data.dragInfo.insertBefore;
			SetDragTarget(null, Point.Empty);
			if(ri == null) return;
			// Inserting before makes the node a sibling of the target, so its parent is the
			// target's parent; otherwise the target becomes the parent.
			TreeListNode target = ri.Node, parent = before ? target.ParentNode : target;
			bool modify = treeList.IsSetOption(BehaviorOptionsFlags.AutoChangeParent);
			// A null result from CopyNode ends the drop below.
			if(e.Effect == DragDropEffects.Copy) node = treeList.CopyNode(node, parent, true, modify);
			else if(node.ParentNode != parent) treeList.MoveNode(node, parent, modify);
			if(node == null) return;
			// When the node already sits before the target among the same siblings, one is
			// subtracted from the target's index. For example, a node at 1 and a target at 4 give
			// index 3.
			if(before) treeList.SetNodeIndex(node, treeList.GetNodeIndex(target) - (node.owner.IndexOf(node) < node.owner.IndexOf(target) ? 1 : 0));
			treeList.MakeNodeVisible(node);
			treeList.InternalAfterDragNode(node);
		}
		#endregion

		#region keys
		public void OnKeyDown(KeyEventArgs e) {
			if(ProcessKey(e)) e.Handled = true;
		}
		/// <summary>
		/// While a cell is edited, Escape drops the edit and Enter (except in a memo), Up and Down
		/// post it; the arrows then move on. Otherwise the keys navigate. Returns whether the key
		/// was used.
		/// </summary>
		public bool ProcessKey(KeyEventArgs e) {
			// The editor keys apply only in the Editing state and only while an editor is open.
			if(state == TreeListState.Editing && treeList.ActiveEditor != null) {
				bool memo = treeList.ActiveEditor is MemoEdit;
				switch(e.KeyCode) {
					case Keys.Escape:
						treeList.HideEditor();
						return true;
					case Keys.Enter:
						// In a memo, Enter is left to the editor itself.
						if(memo) return false;
						treeList.CloseEditor();
						return true;
					case Keys.Up:
					case Keys.Down:
						if(memo || e.Modifiers != Keys.None) return false;
						treeList.CloseEditor();
						// If the editor is still open after CloseEditor, the key counts as used
						// but the focus stays; otherwise Up or Down goes on to Navigate.
						if(treeList.ActiveEditor != null) return true;
						break;
					default:
						return false;
				}
			}
			return Navigate(e);
		}
		bool Navigate(KeyEventArgs e) {
			TreeListNode node = treeList.FocusedNode;
			switch(e.KeyCode) {
				case Keys.Up:
					// With no focused node, both Up and Down go to the first node.
					if(node == null) treeList.MoveFirst();
					else treeList.MovePrevVisible();
					return true;
				case Keys.Down:
					if(node == null) treeList.MoveFirst();
					else treeList.MoveNextVisible();
					return true;
				case Keys.PageUp:
					// PageUp and PageDown move by the number of rows in view, at least one.
					treeList.FocusedRowIndex -= Math.Max(1, treeList.ViewInfo.VisibleRowCount);
					return true;
				case Keys.PageDown:
					treeList.FocusedRowIndex += Math.Max(1, treeList.ViewInfo.VisibleRowCount);
					return true;
				case Keys.Home:
					if(e.Control) treeList.MoveFirst();
					else treeList.FocusedCellIndex = 0;
					return true;
				case Keys.End:
					if(e.Control) treeList.MoveLastVisible();
					else treeList.FocusedCellIndex = treeList.VisibleColumnCount - 1;
					return true;
				case Keys.Left:
					// Left moves one cell left when not in the first cell and Ctrl is not held.
					// Otherwise it collapses an expanded node, or else moves to the parent.
					if(treeList.FocusedCellIndex > 0 && treeList.FocusedColumn != null && treeList.FocusedColumn.VisibleIndex > 0 && !e.Control)
						treeList.FocusedCellIndex--;
					else if(node != null && node.Expanded) node.Expanded = false;
					else if(node != null && node.ParentNode != null) treeList.FocusedNode = node.ParentNode;
					return true;
				case Keys.Right:
					// Right expands a collapsed node that has children when on the first cell or
					// with Ctrl held; otherwise it moves one cell right.
					if(node != null && node.HasChildren && !node.Expanded && (e.Control || treeList.FocusedCellIndex <= 0)) node.Expanded = true;
					else treeList.FocusedCellIndex++;
					return true;
				case Keys.Add:
					if(node != null) node.Expanded = true;
					return true;
				case Keys.Subtract:
					if(node != null) node.Expanded = false;
					return true;
				case Keys.Multiply:
					if(node != null) treeList.FullExpandNode(node);
					return true;
				case Keys.Enter:
				case Keys.F2:
					treeList.ShowEditor();
					return true;
				case Keys.Tab:
					// Without UseTabKey the Tab key is reported as not used.
					if(!treeList.IsSetOption(BehaviorOptionsFlags.UseTabKey)) return false;
					treeList.FocusedCellIndex += e.Shift ? -1 : 1;
					return true;
			}
			return false;
		}
		#endregion
	}
}
