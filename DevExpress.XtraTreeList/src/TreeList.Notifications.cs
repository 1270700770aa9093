/*
 * Keeps the tree list's scroll position, focus, selection, sort order and layout in step with
 * changes to options, nodes, columns and expand state, and repaints only the screen areas that
 * changed. Internal hooks called by other parts of the control pass through here to public events
 * held in the Events list. Several handlers can change the result: the edit, style, image, display
 * value, node height or permission to expand or focus. Shared state such as focusedRowIndex,
 * rowCount, autoHeights and the selection is updated in a set order before LayoutChanged runs.
 */
using System;
using System.Drawing;
using System.Collections;
using System.Windows.Forms;
using System.ComponentModel;
using System.ComponentModel.Design;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.Data.Browsing;
using DevExpress.Data;
using DevExpress.Utils.Drawing;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.DXErrorProvider;
using DevExpress.XtraPrinting;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.ViewInfo;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraEditors.Registrator;
using DevExpress.XtraEditors.Popup;
using DevExpress.XtraEditors.Container;
using DevExpress.XtraTreeList.ViewInfo;
using DevExpress.XtraTreeList.Drawing;
using DevExpress.XtraTreeList.Menu;
using DevExpress.XtraTreeList.Printing;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Handler;
using DevExpress.XtraTreeList.Data;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.Skins;

namespace DevExpress.XtraTreeList {
	public partial class TreeList : EditorContainer, IPrintable, DevExpress.Utils.Serializing.IXtraSerializable, INavigatableControl, IToolTipControlClient {
		
		/// <summary>
		/// Scrolls horizontally so the column starts right of the indicator strip, or so its right
		/// edge fits the client area, and returns true when LeftCoord moved. Example with client
		/// left 0, indicator 20 and column left 5: LeftCoord drops by 15. Example with client width
		/// 300, right 300, indicator 20, column left 250 and width 100: LeftCoord rises by 250 +
		/// min(280, 100) - 300 = 50.
		/// </summary>
		bool MakeColumnVisible(ColumnInfo ci) {
			if(ci.Bounds.Left < viewInfo.ViewRects.Client.Left + viewInfo.ViewRects.IndicatorWidth) {
				LeftCoord -= (viewInfo.ViewRects.Client.Left + viewInfo.ViewRects.IndicatorWidth) - ci.Bounds.Left;
				return true;
			}
			if(ci.Bounds.Left + ci.Column.VisibleWidth > viewInfo.ViewRects.Client.Right) {
				// A column wider than the space beside the indicator is capped at that space, so
				// its left edge stays visible.
				LeftCoord += ci.Bounds.Left + Math.Min(viewInfo.ViewRects.Client.Width - viewInfo.ViewRects.IndicatorWidth, ci.Column.VisibleWidth) - viewInfo.ViewRects.Client.Right;
				return true;
			}
			return false;
		}
		internal void MoveFocusedRow(int delta) {
			// Clears the cached node first, so that only the FocusedRowIndex setter decides which
			// node the moved index points to.
			focusedNode = null;
			FocusedRowIndex += delta;
		}
		/// <summary>
		/// Returns scroll, focus and count caches to their starting state. A value of -1 in
		/// rowCount and allNodesCount marks them for recount, as OnChangeNodeState depends on when
		/// it reads RowCount after setting rowCount to -1.
		/// </summary>
		void ClearInternalSettings() {
			leftCoord = 0;
			topVisibleNodeIndex = 0;
			focusedRowIndex = -1;
			focusedCellIndex = -1;
			rowCount = -1;
			allNodesCount = -1;
			rowAsFooterCount = 0;
			Selection.Clear();
			isFocusedNodeDataModified = false;		   
			focusedNode = null;
			autoHeights.Clear();
			ContainerHelper.DeactivateEditor(false);
		}
		public void ClearSorting() {
			// Passing a null column with clearing on empties SortedColumns, so the loop in
			// RecalcSortColumns resets every column to SortOrder.None before re-sorting.
			RecalcSortColumns(null, true);
		}
		/// <summary>
		/// Rebuilds the sort list from each column's SortOrder. Priority then follows the order of
		/// the Columns collection, not the order in which sorting was applied.
		/// </summary>
		internal void RefreshSortColumns() {
			SortedColumns.Clear();
			foreach(TreeListColumn col in Columns) {
				if(col.SortOrder != SortOrder.None)  SortedColumns.Add(col);
			}
		}
		/// <summary>
		/// Brings one column's change into SortedColumns. A newly sorted column is appended as the
		/// lowest priority, and a column set to None is removed. Any column left out of the list
		/// has its sortOrder field forced to None, and the nodes are then re-sorted from the root.
		/// </summary>
		internal void RecalcSortColumns(TreeListColumn column, bool clearSortedColumns) {
			if(clearSortedColumns) SortedColumns.Clear();
			if(column != null) {
				int index = SortedColumns.IndexOf(column);
				if(index < 0) {
					if(column.SortOrder != SortOrder.None) SortedColumns.Add(column);
				} else {
					if(column.SortOrder == SortOrder.None) SortedColumns.RemoveAt(index);
				}
			}
			foreach(TreeListColumn col in Columns) {
				if(SortedColumns.IndexOf(col) < 0) col.sortOrder = SortOrder.None;
			}
			DoSort(Nodes);   
		}
		public TreeListHitInfo GetHitInfo(Point pt) {
			return new TreeListHitInfo(handler.GetHitTest(pt));
		}
		internal void InvalidateDragArrow() {
			// Repaints a strip as wide as the drag image, just right of the indicator, over the
			// full height of the rows area.
			Invalidate(new Rectangle(viewInfo.ViewRects.Rows.Left + viewInfo.ViewRects.IndicatorWidth, viewInfo.ViewRects.Rows.Top, Painter.NodeDragImages.ImageSize.Width, viewInfo.ViewRects.Rows.Height));
		}
		protected void InvalidateFocusedRowCells() {
			if(FocusedRow != null) Invalidate(FocusedRow.DataRect);
		}
		public virtual void InvalidateColumnPanel() {
			if(IsSetOption(ViewOptionsFlags.ShowColumns)) Invalidate(viewInfo.ViewRects.ColumnPanel);
		}
		public virtual void InvalidateColumnHeader(TreeListColumn column) {
			ColumnInfo ci = viewInfo.ColumnsInfo[column];
			if(ci != null) Invalidate(ci.Bounds);
		}
		public virtual void InvalidateNodes() {
			Invalidate(viewInfo.ViewRects.Rows);
		}
		public virtual void InvalidateNode(TreeListNode node) {
			RowInfo ri = viewInfo.RowsInfo[node];
			if(ri != null) Invalidate(ri.Bounds);
		}
		public virtual void InvalidateCell(TreeListNode node, TreeListColumn column) {
			// For the cell that is being edited, the active editor refreshes itself in place of a
			// repaint of the cell beneath it.
			if((node == FocusedNode) && (column == FocusedColumn) && (ActiveEditor != null)) {
				ActiveEditor.Refresh();
				return;
			}
			RowInfo ri = viewInfo.RowsInfo[node];
			// Nodes with no RowInfo are not on screen, so there is nothing to repaint.
			if(ri == null) return;
			CellInfo ci = ri[column];
			if(ci != null) Invalidate(ci.CellRect);
		}
		public virtual void InvalidateSummaryFooterPanel() {
			if(IsSetOption(ViewOptionsFlags.ShowSummaryFooter)) Invalidate(viewInfo.ViewRects.Footer);
		}
		/// <summary>
		/// Must be paired with EndUnboundLoad. Nested calls raise lockUnbound and the BeginSort
		/// count, and each End lowers both by one.
		/// </summary>
		public virtual void BeginUnboundLoad() {
			BeginSort();
			lockUnbound++;
		}
		public virtual void EndUnboundLoad() {
			lockUnbound--;
			// Indent width is corrected on every End, nested or not, before EndSort.
			CorrectIndentWidth();
			EndSort();
		}
		void OnHScroll(object sender, EventArgs e) {
			LeftCoord = scrollInfo.HScrollPos;
		}
		void OnVScroll(object sender, EventArgs e) {
			TopVisibleNodeIndex = scrollInfo.VScrollPos;
		}
		/// <summary>
		/// Responds to a horizontal scroll. The editor is hidden even while updates are locked, but
		/// the recalculation and repaint are skipped under a lock.
		/// </summary>
		protected void DoLeftCoordChanged() {
			HideEditor();
			if(lockUpdate != 0) return;
			viewInfo.SummaryFooterInfo.NeedsRecalcRects = true;
			viewInfo.CalcViewInfo();
			RefreshVisibleColumnsIndexes();
			UpdateScrollBars();
			// Rows and column panel are invalidated without the indicator strip. The footer is
			// repainted whole.
			Rectangle r = viewInfo.ViewRects.Rows;
			r.Location = new Point(r.Location.X + viewInfo.ViewRects.IndicatorWidth, r.Location.Y);
			r.Width -= viewInfo.ViewRects.IndicatorWidth;
			Invalidate(r);
			r = viewInfo.ViewRects.ColumnPanel;
			r.Location = new Point(r.Location.X + viewInfo.ViewRects.IndicatorWidth, r.Location.Y);
			r.Width -= viewInfo.ViewRects.IndicatorWidth;
			Invalidate(r);
			Invalidate(viewInfo.ViewRects.Footer);
			RaiseLeftCoordChanged();
		}
		/// <summary>
		/// With no handler attached, expanding or collapsing is allowed.
		/// </summary>
		protected internal virtual bool OnBeforeChangeExpanded(TreeListNode node, bool newVal) {
			bool canExpand = true;
			if(newVal) 
				RaiseBeforeExpand(node, ref canExpand);
			else 
				RaiseBeforeCollapse(node, ref canExpand);
			return canExpand;
		}
		/// <summary>
		/// prevIndex is the node's visible index before the change. After a collapse that hides the
		/// focused node, focus moves to the collapsed node if validation and BeforeFocusNode allow
		/// it. Otherwise focus and selection are cleared.
		/// </summary>
		protected internal virtual void OnAfterChangeExpanded(TreeListNode node, int prevIndex) {
			TreeListNode prevFocusedNode = FocusedNode;
			bool needEvent = OnChangeNodeState(prevIndex, node.Expanded);
			if(node.Expanded) {
				RaiseAfterExpand(node);
				// Read after AfterExpand so that children added by its handlers count; an expanded
				// node left with no children loses its expand button.
				node.HasChildren = node.Nodes.Count > 0;
			} else {
				RaiseAfterCollapse(node);
				if((prevFocusedNode != null) && prevFocusedNode.HasAsParent(node))  {					
					if(InternalCanFocusNode(prevFocusedNode, node)) {					  
						// Data position is moved before FocusedNode is set, so that the data
						// source and the tree agree on the current node.
						Data.Position = node.Id;
						FocusedNode = node;
						if(prevFocusedNode != FocusedNode) {
							Selection.InternalRemove(prevFocusedNode);
							Selection.Add(FocusedNode);
						}
					}
					else {						
						focusedNode = null;
						focusedRowIndex = -1;
						Selection.InternalClear();
						RefreshRowsInfo();
						needEvent = true;
					}				  
					// FocusedNodeChanged is raised only when the focused node actually changed,
					// either by shifting in OnChangeNodeState or by being cleared here.
					if(needEvent) RaiseFocusedNodeChanged(prevFocusedNode, focusedNode);
				}
			}			
		}
		/// <summary>
		/// Shifts focusedRowIndex by the number of rows an expand or collapse at absoluteIndex
		/// added or removed. Expand example: node at 3 gains 4 rows and focus at 7 becomes 11.
		/// Collapse example: node at 3 loses 4 rows, focus at 10 becomes 6, and focus at 5 becomes
		/// max(3, 1) = 3, the collapsed node itself. It returns true only when a collapse moved
		/// focus.
		/// </summary>
		bool OnChangeNodeState(int absoluteIndex, bool expand) {
			int prevRowCount = RowCount;
			// Invalidates the cached row count so the RowCount reads below give the count after
			// the change.
			rowCount = -1;
			// A node with no visible index changes no visible rows, so focus and layout are left
			// as they are.
			if(absoluteIndex == -1) return false;
			bool focusedNodeChanged = false;
			if(expand) {
				if(FocusedRowIndex > absoluteIndex) focusedRowIndex += RowCount - prevRowCount;
			} else {
				if(FocusedRowIndex > absoluteIndex) {
					focusedRowIndex = Math.Max(absoluteIndex, FocusedRowIndex - (prevRowCount - RowCount));
					focusedNode = GetNodeByVisibleIndex(focusedRowIndex);
					focusedNodeChanged = true;
					// In single-select mode the selection follows the new focused node. In
					// multi-select mode it is kept as it was.
					if(!IsSetOption(BehaviorOptionsFlags.MultiSelect))
						Selection.InternalSet(focusedNode);
				}
			}
			LayoutChanged();
			return focusedNodeChanged;
		}
		protected virtual void ViewOptionsChanged(ViewOptionsFlags changedOptions) {
			if((changedOptions & ViewOptionsFlags.ShowIndicator) != 0) viewInfo.CalcIndicatorWidth();   
			FitColumns();
			viewInfo.RC.NeedsRestore = true;
			// Footer rectangles are recalculated only if the footer, AutoWidth or indicator flags
			// changed, because those change the footer's geometry.
			viewInfo.SummaryFooterInfo.NeedsRecalcRects = ((changedOptions & ViewOptionsFlags.ShowSummaryFooter) != 0) ||
				((changedOptions & ViewOptionsFlags.AutoWidth) != 0) ||
				((changedOptions & ViewOptionsFlags.ShowIndicator) != 0);
			LayoutChanged();
		}
		protected virtual void BehaviorOptionsChanged(BehaviorOptionsFlags changedOptions) {
			// AllowDrop mirrors the DragNodes flag.
			if((changedOptions & BehaviorOptionsFlags.DragNodes) != 0) AllowDrop = IsSetOption(BehaviorOptionsFlags.DragNodes);
			// Switching MultiSelect in either direction cuts the selection back to the focused
			// node.
			if((changedOptions & BehaviorOptionsFlags.MultiSelect) != 0) Selection.Set(FocusedNode);
			if((changedOptions & BehaviorOptionsFlags.AutoNodeHeight) != 0) LayoutChanged();
			// Recomputes whether the cursor is over the control. This needs a window handle for
			// the screen conversion.
			if((changedOptions & BehaviorOptionsFlags.SmartMouseHover) != 0 && IsHandleCreated) mouseIn = RectangleToScreen(Bounds).Contains(Cursor.Position);
		}
		protected virtual void PrintOptionsChanged(PrintOptionsFlags changedOptions) {
			if((changedOptions & PrintOptionsFlags.UsePrintStyles) != 0) printer.PrintLayoutChanged();
			if((changedOptions & PrintOptionsFlags.AutoRowHeight) != 0) printer.PrintLayoutChanged();
		}
		/// <summary>
		/// A null node means the whole collection changed, and every node in it is reported with
		/// the same change type.
		/// </summary>
		internal void NodeCollectionChanged(TreeListNodes nodes, TreeListNode node, NodeChangeTypeEnum changeType) {
			LayoutChanged();
			if(node == null) 
				foreach(TreeListNode t in nodes) InternalNodeChanged(t, changeType);
			else 
				InternalNodeChanged(node, changeType);			
		}
		internal void ColumnOptionsChanged(TreeListColumn column, ColumnOptions options) {
			if((options & ColumnOptions.CanFocused) != 0)
				FocusedCellIndex ++;
			if((options & ColumnOptions.ShowInCustomizationForm) != 0)
				RefreshCustomizationForm();
			if(column != null) RaiseColumnChanged(column);
		}
		internal void InternalColumnChanged(TreeListColumn column, TreeListColumns columns) {
			// While the control is being disposed, the data, footer and layout work is skipped,
			// but ColumnChanged is still raised.
			if(!TreeListDisposing) {
				if(columns != null && Data is NodesData)
					((NodesData)Data).ColumnsChanged(columns);
				viewInfo.SummaryFooterInfo.NeedsRecalcAll = true;
				// Column changes make the cached automatic row heights stale, because widths and
				// editors may differ.
				autoHeights.Clear();
				LayoutChanged();
				RefreshCustomizationForm();
			}
			if(column != null) RaiseColumnChanged(column);
		}
		internal void OnColumnSizeChanged(TreeListColumn column) {
			if(lockUpdate != 0) return;
			FitColumns();
		}
		internal void InternalColumnButtonClick() {
			RaiseColumnButtonClick();
		}
		internal void InternalNodeChanged(TreeListNode node, NodeChangeTypeEnum changeType) {
			// A change to HasChildren needs a new layout, since it decides whether an expand
			// button is drawn.
			if(changeType == NodeChangeTypeEnum.HasChildren) LayoutChanged();
			switch(changeType) {
				case NodeChangeTypeEnum.ImageIndex:
				case NodeChangeTypeEnum.StateImageIndex:
				case NodeChangeTypeEnum.SelectImageIndex:
					NodeImageChanged(node);
					break;
			}
			RaiseNodeChanged(new NodeChangedEventArgs(node, changeType));
		}
		internal int InternalGetStateImage(TreeListNode node) {
			int imageIndex = node.StateImageIndex;
			RaiseGetStateImage(node, ref imageIndex);
			return imageIndex;
		}
		internal int InternalGetSelectImage(TreeListNode node, bool focused) {
			// An index from the data source, if there is one (-1 means none), wins over the node's
			// own indexes. Otherwise focused nodes use SelectImageIndex and others use ImageIndex.
			// The GetSelectImage handler gets the last word.
			int imageIndex = GetImageIndexFromDataSource(node);
			if(imageIndex == -1) 
				imageIndex = focused ? node.SelectImageIndex : node.ImageIndex;
			RaiseGetSelectImage(node, focused, ref imageIndex);
			return imageIndex;
		}
		internal void InternalSelectImageClick(TreeListHitTest ht) {
			if(ht.RowInfo != null) {
				NodeClickEventArgs e = new NodeClickEventArgs(ht.RowInfo.Node, ht.MousePoint);
				RaiseSelectImageClick(e);
			}
		}
		internal void InternalStateImageClick(TreeListHitTest ht) {
			if(ht.RowInfo != null) {				
				NodeClickEventArgs e = new NodeClickEventArgs(ht.RowInfo.Node, ht.MousePoint);
				RaiseStateImageClick(e);
			}
		}
		internal object InternalGetNodeValue(TreeListNode node, TreeListColumn column) {
			object val = node[column];
			// The handler receives the raw value and may replace it. The value it leaves is what
			// gets displayed.
			RaiseGetNodeDisplayValue(new GetNodeDisplayValueEventArgs(column, node, val), ref val);
			return val;
		}
		internal HorzAlignment InternalGetNodeCellDefaultAlignment(CellInfo cell) {
			GetNodeCellDefaultAlignmentEventArgs e = new GetNodeCellDefaultAlignmentEventArgs(cell.ColumnInfo.Column, cell.RowInfo.Node, cell.ColumnInfo.Column.DefaultCellTextAlignment);
			RaiseGetNodeCellDefaultAlignment(e);
			return e.DefaultAlignment;
		}
		/// <summary>
		/// Returns a row height. Without AutoNodeHeight, the CalcNodeHeight handler sets it and
		/// cells stays empty. With it, the passed nodeHeight is the minimum, raised to the tallest
		/// height-adaptable editor across the given columns; each editor is measured two pixels
		/// narrower than its column. Example: 16 passed in and a memo needing 40 gives 40. A cache
		/// hit returns an empty cells list.
		/// </summary>
		internal int InternalCalcNodeHeight(TreeListNode node, int nodeHeight, ArrayList ColumnWidthes, bool useCache, out ArrayList cells, bool even) {
			cells = new ArrayList();
			if(!IsSetOption(BehaviorOptionsFlags.AutoNodeHeight)) {				
				RaiseCalcNodeHeight(node, ref nodeHeight);
				return nodeHeight;
			}
			if(useCache) {
				object val = autoHeights[node];
				if(val != null) return (int)val;
			}
			ViewStyle style;
			if(even)
				style = viewInfo.RC.EvenRowStyle;
			else 
				style = viewInfo.RC.OddRowStyle;
			GraphicsCache cache = new GraphicsCache(this.ViewInfo.Graphics);
			foreach(ColumnWidthInfo info in ColumnWidthes) {
				RepositoryItem item = InternalGetCustomNodeCellEdit(info.Column, node);
				BaseEditViewInfo eVI = item.CreateViewInfo();
				// A column's own style overrides the even or odd row style, and a custom cell
				// style handler can override both.
				ViewStyle cellStyle = info.Column.Style != null ? info.Column.Style : style;
				eVI.Style = InternalGetCustomNodeCellStyle(info.Column, node, cellStyle);
				eVI.EditValue = node[info.Column];
				IHeightAdaptable adapt = eVI as IHeightAdaptable;
				if(adapt != null) 
					nodeHeight = Math.Max(adapt.CalcHeight(cache, info.Width - 2), nodeHeight);
				cells.Add(new AutoHeightInfo(info.Column, eVI, item));
			}
			cache.Dispose();
			// Only computations made with useCache are stored, so callers that bypass the cache
			// neither read it nor update it.
			if(useCache) autoHeights[node] = nodeHeight;
			return nodeHeight;
		}
		internal int InternalCalcNodeDragImageIndex(CalcNodeDragImageIndexEventArgs e) {
			RaiseCalcNodeDragImageIndex(e);
			return e.ImageIndex;
		}
		/// <summary>
		/// Validates the node that currently has focus. On failure it sets
		/// isFocusedNodeDataModified and either throws HideException, when the container helper
		/// allows it, or returns false. On success it commits the pending edit and then asks
		/// BeforeFocusNode.
		/// </summary>
		internal bool InternalCanFocusNode(TreeListNode oldNode, TreeListNode node) {
			isFocusedNodeDataModified = !CheckValidateFocusNode();
			if(isFocusedNodeDataModified) {
				if(ContainerHelper.AllowHideException) throw new HideException();
				return false;
			}
			Data.EndCurrentEdit();
			bool canFocus = true;
			RaiseBeforeFocusNode(oldNode, node, ref canFocus);
			return canFocus;			
		}		
		/// <summary>
		/// Lets callers find out whether a custom CompareNodeValues handler is attached without
		/// raising the event.
		/// </summary>
		internal bool ExistsCompareNodeValuesHandler { 
			get { return Events[compareNodeValues] != null; } 
		}
		internal int InternalGetCompareResult(CompareNodeValuesEventArgs e) {			
			RaiseCompareNodeValues(e);
			return e.Result;
		}
		internal void InternalDragCancelNode() {
			RaiseDragCancelNode();
		}
		internal void InternalCustomDrawNodeIndicator(CustomDrawNodeIndicatorEventArgs e) {
			RaiseCustomDrawNodeIndicator(e);
		}
		internal void InternalCustomDrawColumnHeader(CustomDrawColumnHeaderEventArgs e) {
			RaiseCustomDrawColumnHeader(e);
		}
		internal void InternalCustomDrawNodePreview(CustomDrawNodePreviewEventArgs e) {
			RaiseCustomDrawNodePreview(e);
		}
		internal void InternalCustomDrawNodeCell(CustomDrawNodeCellEventArgs e) {
			RaiseCustomDrawNodeCell(e);
		}
		internal void InternalCustomDrawFooter(CustomDrawEventArgs e) {
			RaiseCustomDrawFooter(e);
		}
		internal void InternalCustomDrawRowFooter(CustomDrawRowFooterEventArgs e) {
			RaiseCustomDrawRowFooter(e);
		}
		internal void InternalCustomDrawRowFooterCell(CustomDrawRowFooterCellEventArgs e) {
			RaiseCustomDrawRowFooterCell(e);
		}
		internal void InternalCustomDrawEmptyArea(CustomDrawEmptyAreaEventArgs e) {
			RaiseCustomDrawEmptyArea(e);
		}
		internal void InternalCustomDrawNodeImages(CustomDrawNodeImagesEventArgs e) {
			RaiseCustomDrawNodeImages(e);
		}
		internal void InternalCustomDrawNodeButton(CustomDrawNodeButtonEventArgs e) {
			RaiseCustomDrawNodeButton(e);
		}
		internal void InternalDefaultPaintHelperChanged() {
			Invalidate();
			RaiseDefaultPaintHelperChanged();
		}
		/// <summary>
		/// The sizing state is checked both before and after drawing.
		/// </summary>
		protected override void OnPaint(PaintEventArgs e) {
			handler.CheckSizingState();
			painter.DoDraw(viewInfo, e);
			handler.CheckSizingState();
		}
		/// <summary>
		/// Finishes setup once the control is loaded. viewInfo gets the Graphics used for
		/// measuring, for example in InternalCalcNodeHeight. The setup runs inside an update lock
		/// that is released in finally even if a step throws.
		/// </summary>
		protected override void OnLoaded() {
			base.OnLoaded ();
			viewInfo.Graphics = CreateGraphics();
			BeginUpdate();
			try {
				CorrectIndentWidth();
				CheckDefaultStylesLoaded();
				printer.CheckPrintStylesLoaded();
				viewInfo.RC.NeedsRestore = true;
				RefreshVisibleColumnsList();
				RefreshSortColumns();
				FitColumns();
			} finally {
				CancelUpdate();
			}
			// DoSort returning false means no layout came from sorting, so the layout is rebuilt
			// here.
			if(!DoSort(Nodes))
				LayoutChanged();
			// Focus is restored from the data source's current position, on the first cell.
			FocusedNode = FindNodeByID(Data.Position);
			FocusedCellIndex = 0;			
		}
		protected override void OnSystemColorsChanged(EventArgs e) {
			base.OnSystemColorsChanged (e);
			DevExpress.Utils.WXPaint.Painter.ThemeChanged();
			LayoutChanged();
		}
		protected override void OnBindingContextChanged(EventArgs e) {
			base.OnBindingContextChanged (e);
			Data.ResetBindingManager();
		}

		protected virtual void OnLookAndFeel_StyleChanged(object sender, EventArgs e) {
			// A look-and-feel change needs styles restored, footer rectangles recalculated and
			// element painters updated before a new layout.
			ViewInfo.RC.NeedsRestore = true;
			ViewInfo.SummaryFooterInfo.NeedsRecalcRects = true;
			Painter.UpdateElementPainters();
			LayoutChanged();
		}
		protected virtual void RaiseCellValueChanging(CellValueChangedEventArgs e) {
			CellValueChangedEventHandler handler = (CellValueChangedEventHandler)Events[cellValueChanging];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseCellValueChanged(CellValueChangedEventArgs e) {
			CellValueChangedEventHandler handler = (CellValueChangedEventHandler)Events[cellValueChanged];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseColumnChanged(TreeListColumn column) {
			ColumnChangedEventHandler handler = (ColumnChangedEventHandler)Events[columnChanged];
			if(handler != null) handler(this, new ColumnChangedEventArgs(column));
		}
		protected virtual void RaiseColumnButtonClick() {
			System.EventHandler handler = (System.EventHandler)Events[columnButtonClick];
			if(handler != null) handler(this, System.EventArgs.Empty);
		}
		protected internal virtual void RaiseValidatingEditor(BaseContainerValidateEditorEventArgs e) {
			BaseContainerValidateEditorEventHandler handler = (BaseContainerValidateEditorEventHandler)Events[validatingEditor];
			if(handler != null) handler(this, e);
		}
		protected virtual void RaiseShowingEditor(ref bool cancel) {
			// Reset first, so the editor is shown when no handler is attached.
			cancel = false;
			CancelEventHandler handler = (CancelEventHandler)Events[showingEditor];
			if (handler != null) {
				CancelEventArgs e = new CancelEventArgs();
				handler(this, e);
				cancel = e.Cancel;
			}
		}
		protected virtual void RaiseShownEditor() {
			System.EventHandler handler = (System.EventHandler)Events[shownEditor];
			if (handler != null) handler(this, System.EventArgs.Empty);
		}
		protected virtual void RaiseHiddenEditor() {
			System.EventHandler handler = (System.EventHandler)Events[hiddenEditor];
			if (handler != null) handler(this, System.EventArgs.Empty);
		}		
		protected internal virtual void RaiseInvalidValueException(InvalidValueExceptionEventArgs e) {
			InvalidValueExceptionEventHandler handler = (InvalidValueExceptionEventHandler)Events[invalidValueException];
			if(handler != null) handler(this, e);
		}
		protected internal virtual void RaiseValidateNode(ValidateNodeEventArgs e) {
			ValidateNodeEventHandler handler = (ValidateNodeEventHandler)Events[validateNode];
			if(handler != null) handler(this, e);
		}
		/// <summary>
		/// After the handler runs, Default mode asks the user with a Yes/No box, and No switches to
		/// Ignore. Ignore cancels the current edit, and Display rethrows the exception. Yes leaves
		/// Default, so nothing further happens here.
		/// </summary>
		protected virtual void RaiseInvalidNodeException(InvalidNodeExceptionEventArgs ex) {
			InvalidNodeExceptionEventHandler handler = (InvalidNodeExceptionEventHandler)Events[invalidNodeException];
			if(handler != null) handler(this, ex);
			if(ex.ExceptionMode == DevExpress.XtraEditors.Controls.ExceptionMode.Default) {
				DialogResult res = MessageBox.Show(ex.ErrorText, ex.WindowCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Error);
				if(res == DialogResult.No) {
					ex.ExceptionMode = DevExpress.XtraEditors.Controls.ExceptionMode.Ignore;
				}
			}
			if(ex.ExceptionMode == DevExpress.XtraEditors.Controls.ExceptionMode.Ignore) {
				Data.CancelCurrentEdit();
			}
			if(ex.ExceptionMode == DevExpress.XtraEditors.Controls.ExceptionMode.Display) throw ex.Exception;			
		}
		protected virtual void RaiseGetCustomNodeCellEdit(GetCustomNodeCellEditEventArgs e, ref RepositoryItem item) {
			GetCustomNodeCellEditEventHandler handler = (GetCustomNodeCellEditEventHandler)Events[getCustomNodeCellEdit];
			if(handler != null) {
				handler(this, e);
				// With a handler attached, item is always replaced by what the event args hold.
				item = e.RepositoryItem;
			}
		}
		protected virtual void RaiseGetCustomNodeCellStyle(GetCustomNodeCellStyleEventArgs e, ref ViewStyle style) {
			GetCustomNodeCellStyleEventHandler handler = (GetCustomNodeCellStyleEventHandler)Events[getCustomNodeCellStyle];
			if(handler != null) {
				handler(this, e);
				style = e.Style;
			}
		}
		protected virtual void RaiseGetPreviewText(TreeListNode node, ref string text) {
			GetPreviewTextEventHandler handler = (GetPreviewTextEventHandler)Events[getPreviewText];
			if(handler != null) { 
				GetPreviewTextEventArgs e = new GetPreviewTextEventArgs(node, text);
				handler(this, e);
				text = e.PreviewText;
			}
		}
		/// <summary>
		/// Falls back to the on-screen GetPreviewText event when no print-specific handler is
		/// attached.
		/// </summary>
		protected virtual void RaiseGetPrintPreviewText(TreeListNode node, ref string text) {
			GetPreviewTextEventHandler handler = (GetPreviewTextEventHandler)Events[getPrintPreviewText];
			if(handler != null) {
				GetPreviewTextEventArgs e = new GetPreviewTextEventArgs(node, text);
				handler(this, e);
				text = e.PreviewText;
			} else  RaiseGetPreviewText(node, ref text);
		}
		/// <summary>
		/// Falls back to the on-screen custom summary event when no print-specific handler is
		/// attached.
		/// </summary>
		protected virtual void RaiseGetPrintCustomSummaryValue(TreeListNodes nodes, TreeListColumn col, ref object val) {			
			GetCustomSummaryValueEventHandler handler = (GetCustomSummaryValueEventHandler)Events[getPrintCustomSummaryValue];
			if(handler == null) RaiseGetCustomSummaryValue(nodes, col, ref val);
			else {
				// The third argument is true when the summary covers the root node collection.
				GetCustomSummaryValueEventArgs e = new GetCustomSummaryValueEventArgs(nodes, col, nodes == Nodes);
				handler(this, e);
				val = e.CustomValue;
			}			
		}
		protected virtual void RaiseGetCustomSummaryValue(TreeListNodes nodes, TreeListColumn col, ref object val) {
			GetCustomSummaryValueEventHandler handler = (GetCustomSummaryValueEventHandler)Events[getCustomSummaryValue];
			if(handler != null) {
				GetCustomSummaryValueEventArgs e = new GetCustomSummaryValueEventArgs(nodes, col, nodes == Nodes);
				handler(this, e);
				val = e.CustomValue;
			}			
		}
		protected virtual void RaiseBeforeExpand(TreeListNode node, ref bool canExpand) {
			BeforeExpandEventHandler handler = (BeforeExpandEventHandler)Events[beforeExpand];
			if(handler != null) {
				BeforeExpandEventArgs e = new BeforeExpandEventArgs(node);
				handler(this, e);
				// The handler's CanExpand replaces the incoming value, which
				// OnBeforeChangeExpanded starts at true.
				canExpand = e.CanExpand;
			}
		}		
		protected virtual void RaiseBeforeCollapse(TreeListNode node, ref bool canCollapse) {
			BeforeCollapseEventHandler handler = (BeforeCollapseEventHandler)Events[beforeCollapse];
			if(handler != null) {
				BeforeCollapseEventArgs e = new BeforeCollapseEventArgs(node);
				handler(this, e);
				canCollapse = e.CanCollapse;
			}
		}
		protected virtual void RaiseBeforeDragNode(TreeListNode node, ref bool canDrag) {
			BeforeDragNodeEventHandler handler = (BeforeDragNodeEventHandler)Events[beforeDragNode];
			if(handler != null) {
				BeforeDragNodeEventArgs e = new BeforeDragNodeEventArgs(node);
				handler(this, e);
				canDrag = e.CanDrag;
			}
		}
		protected virtual void RaiseAfterDragNode(TreeListNode node) {
			NodeEventHandler handler = (NodeEventHandler)Events[afterDragNode];
			if(handler != null) handler(this, new NodeEventArgs(node));
		}	
	}
}
