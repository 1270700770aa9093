using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Design;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraEditors;
using DevExpress.XtraTreeList.Scrolling;
using DevExpress.XtraTreeList.ViewInfo;
using DevExpress.XtraTreeList.Registrator;
using DevExpress.XtraEditors.Drawing;
using DevExpress.Utils.Drawing;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Painter;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.Nodes.Operations;
using DevExpress.XtraTreeList.Handler;
using DevExpress.XtraPrinting;
using DevExpress.Utils.Serializing;
using DevExpress.Utils.Serializing.Helpers;

namespace DevExpress.XtraTreeList {
	#region TreeList
	/// <summary>
	/// A tree list control. Displays data in multiple columns and allows to organize entries in hierarchical structures.
	/// </summary>
	public partial class TreeList : DevExpress.XtraEditors.Container.EditorContainer, IPrintable, IBasePrintable, IXtraSerializable, INavigatableControl, IToolTipControlClient {
		/// <summary>
		/// Calculates the number of tree list rows required to display all nodes of a specified node and its childs. 
		/// </summary>
		/// <param name="from">The node which defines the range of nodes to be displayed.</param>
		/// <param name="to">The node which defines the range of nodes to be displayed.</param>
		/// <returns>The number of tree list rows required to display all nodes between the nodes specified by the 'from' and 'to' parameters and their childs.</returns>
		protected int GetVisibleParentNodesCount(TreeListNode from, TreeListNode to) {
			// Visible rows between two nodes are counted through their root nodes, because each
			// root's expanded subtree sets how many rows it takes up.
			TreeListNode rootFrom = from.RootNode, rootTo = to.RootNode;
			int fromIndex = Nodes.IndexOf(rootFrom), toIndex = Nodes.IndexOf(rootTo);
			// A 'from' root that is missing or that comes after the 'to' root gives an empty
			// range, so the count is zero.
			if(fromIndex > toIndex || fromIndex == -1) return 0;
			TreeListOperationGroupNodesCount op = new TreeListOperationGroupNodesCount();
			// The roots are walked from the 'to' root back to the 'from' root. Each expanded root
			// strictly between them adds its visible descendants plus one row for itself.
			for(int i = toIndex; i >= fromIndex; i--) {
				TreeListNode node = Nodes[i];
				if(node == rootFrom || node == rootTo) {
					// When both nodes share a root, the answer is the row offset of 'to' minus the
					// row offset of 'from', each counted from that root. If 'from' sits two rows
					// below the root and 'to' sits seven, the result is 5.
					if(rootFrom == rootTo) {
						TreeListOperationGroupNodesCount vis = new TreeListOperationGroupNodesCount();
						GetTopParents(rootFrom, from, vis); 
						int startCount = vis.Count;
						vis.Count = 0;
						GetTopParents(rootTo, to, vis);
						return vis.Count - startCount;
					}
					// For the 'from' root, the count is the root's row (when expanded) plus all of
					// its visible descendants, minus the rows that come before 'from'. This leaves
					// only the rows from 'from' downward.
					if(node == rootFrom) {
						TreeListOperationGroupNodesCount vis1 = new TreeListOperationGroupNodesCount(); 
						GetTopParents(node, from, vis1); 
						int startCount = vis1.Count; 
						vis1.Count = node.Expanded ? 1 : 0;
						nodesIterator.DoLocalOperation(vis1, node.Nodes);
						op.Count += vis1.Count - startCount; 
					}
					// For the 'to' root, only the rows before 'to' inside that root are added.
					if(node == rootTo) GetTopParents(node, to, op);
					continue;
				}
				if(!node.HasChildren || !node.Expanded) continue;
				nodesIterator.DoLocalOperation(op, node.Nodes);
				op.Count += 1;
			}
			return op.Count;
		}
		private void GetTopParents(TreeListNode rootNode, TreeListNode from, TreeListOperationGroupNodesCount op) {
			// The recursion stops at the root or past the top level. Each level adds the expanded
			// earlier siblings of 'from' with their visible subtrees, and each of those siblings
			// also counts one row for itself.
			if(rootNode == from || from == null) return;
			int index = from.owner.IndexOf(from), i;
			for(i = 0; i < index; i++) {
				TreeListNode node = from.owner[i];
				if(!node.HasChildren || !node.Expanded) continue;
				nodesIterator.DoLocalOperation(op, node.Nodes);
				op.Count++;
			}
			from = from.ParentNode;
			GetTopParents(rootNode, from, op);
		}

		#region events
		/// <summary>
		/// Invokes the CreateNode method of the tree list which owns the specified tree list node's nodes' collection.
		/// </summary>
		/// <param name="nodeID">The id of the node which should be created.</param>
		/// <param name="owner">The parent node's collection.</param>
		/// <returns>The TreeListNode object created.</returns>
		protected internal virtual TreeListNode CreateNode(int nodeID, TreeListNodes owner) {
			return new TreeListNode(nodeID, owner);
		}
		/// <summary>
		/// Creates an object which is used to traverse the nodes collection of an instance of the TreeList class in a specific order.
		/// </summary>
		/// <returns>A TreeListNodesIterator object.</returns>
		protected virtual TreeListNodesIterator CreateNodesIterator() {
			return new TreeListNodesIterator(this, true);
		}
		private TreeListPainter CreatePainterCore() {
			TreeListPainter res = CreatePainter();
			res.EventHelper = new EventHelper(this);
			return res;
		}
		/// <summary>
		/// Returns the tree list's painter, which is responsible for rendering the tree list.
		/// </summary>
		/// <returns>A TreeListPainter object.</returns>
		protected virtual TreeListPainter CreatePainter() { return TreeListPainter.NewInstance; }
		/// <summary>
		/// Returns an object to store the information which is necessary to display tree list's visual elements.
		/// </summary>
		/// <returns>A TreeListViewInfo object.</returns>
		protected virtual TreeListViewInfo CreateViewInfo() { return new TreeListViewInfo(this); }
		/// <summary>
		/// Returns a handler used to process various interactive events that occur at run-time.
		/// </summary>
		/// <returns>A TreeListHandler object.</returns>
		protected virtual TreeListHandler CreateHandler() { return new TreeListHandler(this); }
		/// <summary>
		/// Returns a collection of the TreeListColumn objects representing columns of the TreeList.
		/// </summary>
		/// <returns>A TreeListColumns object.</returns>
		protected virtual TreeListColumns CreateColumns() { return new TreeListColumns(this); }
		/// <summary>
		/// Creates a container helper to handle edit-in-place activity between the container and its descendants.
		/// </summary>
		/// <returns>A TreeListContainerHelper  object.</returns>
		protected override DevExpress.XtraEditors.Container.EditorContainerHelper CreateHelper() {
			return new TreeListContainerHelper(this);
		}

		/// <summary>
		/// Invokes the OnSelectionChanged method of the handler object.
		/// </summary>
		protected internal virtual void OnSelectionChanged() {
			handler.OnSelectionChanged();
		}
		/// <summary>
		/// The index is the position the removed node held in its owner collection, which the node
		/// still refers to. When the focused node or one of its ancestors is removed, focus moves
		/// to the node that took that position. If none did, it moves to the previous sibling, or
		/// to the parent for nested nodes.
		/// </summary>
		private void CheckFocusedNodeRemoved(TreeListNode node, int index) {
			if(FocusedNode == null) return;
			if(FocusedNode == node || FocusedNode.HasAsParent(node)) {
				// Clearing the row index first makes the FocusedNode setter below recompute it
				// rather than compare against a row that no longer exists.
				focusedRowIndex = -1;
				// With no nodes left, focus is cleared directly and the layout is rebuilt before
				// FocusedNodeChanged is raised.
				if(Nodes.Count == 0) {
					focusedNode = null;
					LayoutChanged();
					RaiseFocusedNodeChanged(node, null);
					return;
				}
				// Here index equals Count, so the removed node was last. A top-level node that was
				// also first leaves nothing to focus, which gives null.
				if(index == node.owner.Count) FocusedNode = node.ParentNode == null ? 
						(index == 0 ? null : node.owner[index - 1]) : 
						node.ParentNode;
				else FocusedNode = node.owner[index];
			}
		}
		private void CheckFocusedNode() { 
			CheckFocusedNode(FocusedNode); 
		}
		private void CheckFocusedNode(TreeListNode node) {
			if(FocusedNode == node) {
				focusedRowIndex = GetVisibleIndexByNode(node);
			}
		}
		internal void SynchronizeNodesID(int indexFrom, int step) {
			TreeListOperation op = new TreeListOperationSynchronizeNodesID(indexFrom, step);
			nodesIterator.DoOperation(op);
		} 
		private void BoundSynchronizeNodesID(int indexFrom, int step, int indexTo) {
			TreeListOperation op = new TreeListOperationBoundSynchronizeNodesID(indexFrom, step, indexTo);
			nodesIterator.DoOperation(op);
		}
		/// <summary>
		/// Stores the absolute visible index of data rows and losts information about expanded/collapsed detail rows
		/// </summary>
		protected virtual Hashtable SaveNodesData() {
			if(Nodes.Count == 0) return null;
			TreeListOperationSaveNodesData saveRows = new TreeListOperationSaveNodesData();
			nodesIterator.DoOperation(saveRows);
			return saveRows.NodesData;
		}
		/// <summary>
		/// Restores the absolute visible indexes of data rows
		/// Use inly after view lay out completed
		/// </summary>
		protected virtual void RestoreNodesData(Hashtable nodesData) {
			if(nodesData == null) return;
			TreeListOperationRestoreNodesData restoreRows = new TreeListOperationRestoreNodesData(nodesData);
			nodesIterator.DoOperation(restoreRows);
		}
		/// <summary>
		/// Calculates the number of nodes in the tree list. 
		/// </summary>
		int CalcRowCount() {
			TreeListOperationCount op = new TreeListOperationCount(this);
			nodesIterator.DoOperation(op);
			return op.Count;
		}
		int CalcAllNodesCount() {
			TreeListOperationCount op = new TreeListOperationFullCount(this);
			nodesIterator.DoOperation(op);
			return op.Count;
		}
		/// <summary>
		/// Highlights the first node in the tree list.
		/// </summary>
		/// <returns>A TreeListNode object representing the node selected.</returns> 
		public virtual TreeListNode MoveFirst() {
			if(RowCount > 0) { 
				FocusedRowIndex = 0; 
				return FocusedRow.Node;
			}
			return null;
		}
		/// <summary>
		/// Highlights the node physically above the currently focused node.
		/// </summary>
		/// <returns>A TreeListNode object representing the node selected.</returns> 
		public virtual TreeListNode MovePrev() {
			TreeListNode res, node = null;
			if(FocusedRow != null) {
				node = FocusedRow.Node;
				// The row above is focused first. If it is a collapsed branch, it is expanded down
				// to its last descendant. The focused index then moves by the number of rows this
				// added, so focus lands on that descendant.
				res = MovePrevVisible();
				// An unchanged node means focus was already on the first row.
				if(node == res) return node;
				int rcount = RowCount;
				node = ExpandToLast(res.Nodes);
				if(node == null) node = res;
				FocusedRowIndex += RowCount - rcount;
			}
			return node;
		}
		/// <summary>
		/// Highlight the previous visible row in the tree list. 
		/// </summary>
		/// <returns>A TreeListNode object representing the node selected.</returns> 
		public virtual TreeListNode MovePrevVisible() {
			if(RowCount > 0) { 
				FocusedRowIndex--; 
				return FocusedRow.Node;
			}
			return null;
		}
		/// <summary>
		/// Highlights the node physically beneath the currently focused node.
		/// </summary>
		/// <returns>A TreeListNode object representing the node selected.</returns> 
		public virtual TreeListNode MoveNext() {
			TreeListNode node = null;
			if(FocusedRow != null) {
				node = FocusedRow.Node;
				// A collapsed branch is expanded before stepping down, so "next" is its first
				// child. RowCount is reset to -1 so that MoveNextVisible sees the new row total.
				if(node.HasChildren && !node.Expanded) { 
					node.Expanded = true; 
					RowCount = -1;
				}
				node = MoveNextVisible();
			}
			return node;
		}
		/// <summary>
		/// Highlights the next visible node in the tree list. 
		/// </summary>
		/// <returns>A TreeListNode object representing the node selected.</returns> 
		public virtual TreeListNode MoveNextVisible() {
			if(RowCount > 0) { 
				FocusedRowIndex++; 
				return FocusedRow.Node;
			}
			return null;
		}
		/// <summary>
		/// Highlights the last node in the tree list.
		/// </summary>
		/// <returns>A TreeListNode object representing the node selected.</returns> 
		public virtual TreeListNode MoveLast() {
			// Every last branch is expanded so that the final row is the deepest last descendant.
			TreeListNode res = ExpandToLast(Nodes);
			FocusedRowIndex = RowCount - 1;
			return res;
		}
		/// <summary>
		/// Highlights the last visible node in the tree list.
		/// </summary>
		/// <returns>A TreeListNode object representing the node selected.</returns> 
		public virtual TreeListNode MoveLastVisible() {
			if(RowCount > 0) { 
				FocusedRowIndex = RowCount - 1; 
				return FocusedRow.Node;
			}
			return null;
		}
		/// <summary>
		/// Expands the specified nodes collection and its child nodes.
		/// </summary>
		/// <param name="nodes">A TreeListNodes object to be expanded.</param>
		/// <returns>A TreeListNode object representing the last child node in the last expanded node of a specified TreeListNodes object.</returns> 
		protected internal TreeListNode ExpandToLast(TreeListNodes nodes) {
			TreeListNode res = null;
			// The expansions are batched so the layout is recalculated once, in EndUpdate. The
			// rowCount reset tells later readers that the cached total is stale.
			BeginUpdate();
			try {
				// The owner node is expanded even when the collection is empty, and in that case
				// null is returned.
				if(nodes.ParentNode != null) nodes.ParentNode.Expanded = true;
				if(nodes.Count > 0) {
					res = nodes[nodes.Count - 1];
					TreeListNode temp = res;
					while(temp != null) {
						if(temp.HasChildren) {
							temp.Expanded = true;
							res = temp.Nodes.LastNode;
							temp = res;
						} else temp = null;
					}
				}
				rowCount = -1;
			} finally {
				EndUpdate();
			}
			return res;
		}
		/// <summary>
		/// Expands all tree list nodes.
		/// </summary>
		public virtual void FullExpand() {
			if(this.Nodes.Count == 0) return;
			TreeListOperationCollapseExpand op = new TreeListOperationCollapseExpand(true);
			BeginUpdate();
			// lockScrollUpdate keeps the scroll bars from being rebuilt during the bulk operation.
			// EndUpdate performs a single layout pass afterwards.
			lockScrollUpdate ++;
			try {
				rowCount = -1;
				nodesIterator.DoOperation(op);
				// The field is set directly, without raising focus events, because the focused
				// node itself does not change, only its row.
				focusedRowIndex = GetVisibleIndexByNode(FocusedNode);
			} finally {
				lockScrollUpdate--;
				EndUpdate();
			}
		}
		/// <summary>
		/// Collapses all tree list nodes.
		/// </summary>
		public virtual void FullCollapse() {
			if(this.Nodes.Count == 0) return;
			// After a full collapse, focus moves to the root of the previously focused node. This
			// is its only visible ancestor. Index -1 applies when nothing was focused.
			TreeListNode old = FocusedNode;
			TreeListNode rNode = old == null ? null : old.RootNode;
			TreeListOperationCollapseExpand op = new TreeListOperationCollapseExpand(false);
			BeginUpdate();
			lockScrollUpdate ++;
			try {
				rowCount = -1;
				nodesIterator.DoOperation(op);
				FocusedRowIndex = this.Nodes.IndexOf(rNode);
			} finally {
				lockScrollUpdate--;
				EndUpdate();
			}
			// The change event is raised outside the update block so handlers see the final
			// layout.
			if(rNode != old) RaiseFocusedNodeChanged(old, rNode);
		}
		/// <summary>
		/// Expands all child nodes of the specified node.
		/// </summary>
		public virtual void FullExpandNode(TreeListNode node) {
			if(node == null) {
				FullExpand();
				return;
			}
			if(!node.HasChildren) return;
			// The child subtrees are expanded before the node itself, so all rows appear in a
			// single layout pass.
			if(node.Nodes.Count == 0) return;
			TreeListOperationCollapseExpand op = new TreeListOperationCollapseExpand(true);
			BeginUpdate();
			lockScrollUpdate ++;
			try {
				rowCount = -1;
				nodesIterator.DoLocalOperation(op, node.Nodes);
				node.Expanded = true;
				focusedRowIndex = GetVisibleIndexByNode(FocusedNode);
			} finally {
				lockScrollUpdate--;
				EndUpdate();
			}
		}
		/// <summary>
		/// Moves input focus to the tree list node with the specified index relative to the TreeList control.
		/// </summary>
		/// <param name="node">A TreeListNode object that represents the tree node to receive focus.</param> 
		public virtual int SetFocusedNode(TreeListNode node) {
			// Returns the current row without any work for the already focused node or for a node
			// from another tree list.
			if(node == focusedNode) return FocusedRowIndex;
			if(node != null && (node.TreeList != this)) return FocusedRowIndex;
			int index = MakeNodeVisible(node);
			// An index outside the visible rows, such as -1 for a null node, leaves focus
			// unchanged but is still returned.
			if(index > -1 && index < RowCount) { 
				FocusedRowIndex = index; 
			}
			return index;
		}

		internal void PresetFocusedNode(TreeListNode precomputedNode) {
			focusedNode = precomputedNode; 
		}

		/// <summary>
		/// Scrolls the TreeList content so that the specified node becomes visible.
		/// </summary>
		/// <param name="node">A TreeListNode object that is the tree list node to make visible.</param> 
		public virtual int MakeNodeVisible(TreeListNode node) {
			if(node == null) return -1;
			// Every ancestor must be expanded before the visible index can be computed. Collapsed
			// ancestors would otherwise hide the node.
			BeginUpdate();
			try {
				TreeListNode curNode = node.ParentNode;
				while(curNode != null) {
					curNode.Expanded = true;
					curNode = curNode.ParentNode;
				}
			} finally {
				EndUpdate();
			}
			int index = GetVisibleIndexByNode(node);
			if(index < 0) return index;
			if(index < TopVisibleNodeIndex) 
				TopVisibleNodeIndex = index;
			else {
				// When scrolling down, rowAsFooterCount temporarily accounts for rows used by
				// footers between the top row and the target. It is reset afterwards so that later
				// scrolls do not reuse it.
				rowAsFooterCount = GetRowsAsFootersCount(TopVisibleNodeIndex, index);
				if(TopVisibleNodeIndex + viewInfo.VisibleRowCount <= index) 
					TopVisibleNodeIndex = index - viewInfo.VisibleRowCount + 1;
				rowAsFooterCount = 0;
			}
			// Extra rows reported by the rows layout pull the top index back up by that amount.
			if(ViewInfo.RowsInfo.IncreaseVisibleRows > 0) TopVisibleNodeIndex -= ViewInfo.RowsInfo.IncreaseVisibleRows;
			return index;
		}
		internal void GetVisibleNodesCount(TreeListNode node, ref int count) {
			count++;
			if(node.HasChildren && node.Expanded) {
				foreach(TreeListNode child in node.Nodes)
					GetVisibleNodesCount(child, ref count);
			}
		}
		/// <summary>
		/// Returns the index of the specified node in the tree list.
		/// </summary>
		/// <param name="node">The node whose index should be returned.</param>
		/// <returns>The absolute visible index of the specified node. </returns>
		public int GetVisibleIndexByNode(TreeListNode node) {
			// The index is the number of visible rows above the node. It counts the expanded
			// subtrees of earlier siblings, then adds the parent's row and the parent's own index,
			// recursively. For example, under a parent at row 3, after a sibling with two visible
			// children, the node is at 3 + 1 + 3 = 7.
			if(node == null) return -1;
			int count = 0;
			TreeListNodes nodes = node.owner;
			int nodeIndex = nodes.IndexOf(node);
			for(int i = nodeIndex-1; i >= 0; i--)
				GetVisibleNodesCount(nodes[i], ref count);
			node = nodes.ParentNode;
			if(node == null) return count;
			count++;
			count += GetVisibleIndexByNode(node);
			return count;
		}
		/// <summary>
		/// Returns the tree list node specified by its absolute visible index.
		/// </summary>
		/// <param name="index">The node's absolute visible index.</param>
		public TreeListNode GetNodeByVisibleIndex(int index) {
			int count = 0;
			return LocateNode(Nodes, ref count, index);
		}

		/// <summary>
		/// count is shared across the recursion and ends as the number of rows already passed. An
		/// index that is negative or past the last row returns null.
		/// </summary>
		TreeListNode LocateNode(TreeListNodes nodes, ref int count, int index) {
			TreeListNode res = null;
			if(count > index) return res;
			foreach(TreeListNode node in nodes) {
				if(count == index) {
					res = node;
					break;
				}
				count++;
				if(node.HasChildren && node.Expanded) {
					res = LocateNode(node.Nodes, ref count, index);
					if(res != null) break;
				}
			}
			return res;
		}

		internal int GetNodeVisibleIndexOnExpand(TreeListNode node) {
			// During a batched update, -1 is returned so that rows are not counted against a
			// half-updated tree.
			if(lockUpdate != 0) return -1;
			return GetVisibleIndexByNode(node);
		}
		/// <summary>
		/// Raises the menu item click event of the tree list with the specified arguments.
		/// </summary>
		/// <param name="e">The arguments of the clicked menu item.</param>
		public void InvokeMenuItemClick(TreeListMenuItemClickEventArgs e) {
			RaiseTreeListMenuItemClick(e);
		}
		internal void DoShowTreeListMenu(ContextMenu menu, Point p) {
			TreeListMenuEventArgs e = new TreeListMenuEventArgs(menu, p, true);
			RaiseShowTreeListMenu(e);
			// Handlers may replace the menu, set it to null, or disallow it. Either of the last
			// two suppresses showing it.
			if(e.Menu == null || !e.Allow) return;
			e.Menu.Show(this, p);
		}
		#endregion

		/// <summary>
		/// Processes the preceding key.
		/// </summary>
		/// <param name="m">An output parameter. The message corresponds to Windows messages with the prefix WM_.</param>
		/// <returns> True if the key was processed by the node that raised the event; otherwise, false. </returns>
		protected override bool ProcessKeyPreview(ref Message m) {
			switch(m.Msg) {
				case 0x0100: // WM_KEYDOWN
					// The key code in WParam is combined with the current modifier state so that
					// the handler sees Ctrl, Shift and Alt chords.
					if(handler.ProcessKey(new KeyEventArgs(Control.ModifierKeys | (Keys)(int)m.WParam))) 
						return true;
					break;
			}
			return base.ProcessKeyPreview(ref m);
		}
		/// <summary>
		/// Determines whether the specified key is a regular input key or a special key that requires preprocessing.
		/// </summary>
		/// <param name="key">A Keys object that represents the key to test (Escape, Return, Tab, all the arrow keys, Home, End, Next, Prior, and Delete). </param>
		/// <returns> True if the specified key is a regular input key; otherwise, false. </returns>
		protected override bool IsInputKey(Keys key) {
			bool res = base.IsInputKey(key);
			switch(key) {
				case Keys.Up:
				case Keys.Down:
				case Keys.Left:
				case Keys.Right:
					// Arrow keys are claimed as input keys so that they reach the handler for node
					// navigation instead of moving focus between controls.
					res = true;
					break;
				case Keys.Tab:
					if(!CanUseTab) res = false;
					break;
			}
			return res;
		}
		/// <summary>
		/// Processes a dialog key.
		/// </summary>
		/// <param name="keyData">One of the Keys values that represents the key to process. </param>
		protected override bool ProcessDialogKey(Keys keyData) {
			// The modifier bits are removed only for this comparison. The base call still receives
			// the full key data.
			Keys key = (Keys)((int)keyData & (~ ((int)Keys.Control | (int)Keys.Shift |(int)Keys.Alt) ) );
			if(key == Keys.Down || key == Keys.Up ||key == Keys.Left || key == Keys.Right) return false;
			// Tab is kept for the control only when CanUseTab allows it; otherwise it stays dialog
			// navigation.
			if(key == Keys.Tab && CanUseTab) return false;
			return base.ProcessDialogKey(keyData);
		}

		/// <summary>
		/// Sets the default view options for the treelist.
		/// </summary> 
		public void SetDefaultViewOptions() {
			ViewOptions = ViewOptionsFlags.AutoWidth | ViewOptionsFlags.ShowButtons | ViewOptionsFlags.ShowColumns | 
				ViewOptionsFlags.ShowHorzLines | ViewOptionsFlags.ShowIndicator | ViewOptionsFlags.ShowRoot |
				ViewOptionsFlags.ShowVertLines | ViewOptionsFlags.ShowFocusedFrame;
		}
		/// <summary>
		/// Sets the default behavioral options for the control.
		/// </summary> 
		public void SetDefaultBehaviorOptions() {
			BehaviorOptions = BehaviorOptionsFlags.Editable | BehaviorOptionsFlags.MoveOnEdit | 
				BehaviorOptionsFlags.ExpandNodeOnDrag | BehaviorOptionsFlags.ResizeNodes | 
				BehaviorOptionsFlags.AutoSelectAllInEditor | BehaviorOptionsFlags.AutoNodeHeight |
				BehaviorOptionsFlags.AutoChangeParent | BehaviorOptionsFlags.CloseEditorOnLostFocus |
				BehaviorOptionsFlags.KeepSelectedOnClick | BehaviorOptionsFlags.SmartMouseHover;
		}
		/// <summary>
		/// Sets the default print options for the treelist.
		/// </summary> 
		public void SetDefaultPrintOptions() {
			PrintOptions = PrintOptionsFlags.PrintPageHeader | PrintOptionsFlags.PrintReportFooter | 
				PrintOptionsFlags.PrintTree | PrintOptionsFlags.PrintTreeButtons | 
				PrintOptionsFlags.PrintImages | PrintOptionsFlags.PrintHorzLines | 
				PrintOptionsFlags.PrintVertLines | PrintOptionsFlags.AutoWidth | PrintOptionsFlags.AutoRowHeight;
		}
		#region Update & Layout
		/// <summary>
		/// Prevents time-consuming operations, such as calculating viewInfo bounds, drawing didplay elements etc.  until  EndUpdate is called.
		/// </summary>
		public virtual void BeginUpdate() {
			lockUpdate++;
		}
		/// <summary>
		/// Closes sequential changing of multiple properties of the control and enables time-consuming operations.
		/// </summary>
		public virtual void EndUpdate() {
			// Only the outermost EndUpdate triggers a layout. BeginUpdate and EndUpdate calls must
			// be paired, or layout stays locked.
			if(--lockUpdate == 0) LayoutChanged();
		}
		/// <summary>
		/// Cancels a previous call to the BeginUpdate method of TreeList.
		/// </summary>
		public virtual void CancelUpdate() {
			// Unlike EndUpdate, this never recalculates layout, even when the count drops to zero.
			lockUpdate--;
		}
		
		/// <summary>
		/// Prevents sequential changing of properties which affect tree list sorting from sorting nodes.
		/// </summary>
		public virtual void BeginSort() {
			BeginUpdate();
			lockSort ++;
		}
		/// <summary>
		/// Closes sequential changing of properties which affect tree list sorting and performs node sorting.
		/// </summary>
		public virtual void EndSort() {
			// The update lock is released before the sort lock. DoSort's own BeginUpdate/EndUpdate
			// pair then causes its own layout pass after sorting.
			EndUpdate();
			if(--lockSort == 0) DoSort(Nodes);
		}
		/// <summary>
		/// Re-calculates layout of the tree list after data and options have been changed.
		/// </summary>
		public virtual void LayoutChanged() {
			// The editor is hidden even while updates are locked, because the cell bounds it
			// relies on may change.
			HideEditor();
			if(lockUpdate != 0 || IsIniting) return;
			RefreshVisibleColumnsList();
			viewInfo.CalcViewInfo();
			UpdateScrollBars();
			navigationHelper.UpdateButtons();
			base.Invalidate();
		}


		private void UpdateScrollBars() {
			if(lockUpdate != 0 || lockScrollUpdate != 0) return;
			// The lock prevents reentry from the LayoutChanged call below.
			lockScrollUpdate ++;
			try {
				bool oldHScroll = scrollInfo.HScrollVisible;
				bool oldVScroll = scrollInfo.VScrollVisible;
				// Each bar is calculated twice because showing one bar shrinks the client area,
				// which can make the other bar needed.
				UpdateHScrollBar();
				UpdateVScrollBar();
				UpdateHScrollBar();
				UpdateVScrollBar();
				// A change in bar visibility changes the client size. Footers and column widths
				// are refit and the layout is recalculated before the scroll rectangle is fixed.
				if(oldHScroll != scrollInfo.HScrollVisible || oldVScroll != scrollInfo.VScrollVisible) { 
					viewInfo.SummaryFooterInfo.NeedsRecalcRects = true;
					FitColumns();
					LayoutChanged();
					scrollInfo.ClientRect = Rectangle.Empty;
				}
				scrollInfo.ClientRect = viewInfo.CalcScrollRect(viewInfo.ViewRects.Window);
				viewInfo.CalcBeyondScrollSquare();
			} finally {
				lockScrollUpdate--;
			}
		}

		private void UpdateHScrollBar() {
			scrollInfo.HScrollVisible = IsNeededHScrollBar;
			if(scrollInfo.HScrollVisible) {
				scrollInfo.HScrollRange = viewInfo.ViewRects.ColumnTotalWidth;
				scrollInfo.HScroll.SmallChange = 1;
				scrollInfo.HScroll.LargeChange = viewInfo.ViewRects.Client.Width > 0 ? 
					viewInfo.ViewRects.Client.Width : 0;
				scrollInfo.HScrollPos = LeftCoord;
				scrollInfo.CheckHScroll();
			}
			else LeftCoord = 0;
		}

		private void UpdateVScrollBar() {
			scrollInfo.VScrollVisible = IsNeededVScrollBar;
			if(scrollInfo.VScrollVisible) {
				// The range includes hidden footer lines of the last row, so the view can scroll
				// far enough to show them.
				scrollInfo.VScrollRange = Math.Max(0, RowCount - 1 + LowestRowFooterLines);
				scrollInfo.VScrollPos = TopVisibleNodeIndex;
				int cnt = viewInfo.VisibleRowCount;
				// LargeChange is kept at least 1 even when no full row fits.
				if(cnt < 1) cnt = 1;
				scrollInfo.VScroll.LargeChange = cnt;
			}
		}

		int LowestRowFooterLines { 
			get {
				if(!IsSetOption(ViewOptionsFlags.ShowRowFooterSummary)) return 0;
				RowsInfo rows = viewInfo.RowsInfo;
				int count = rows.Rows.Count;
				// This applies only when the last data row is on screen. Its footer lines that do
				// not fit are converted to row units. For example, 2 lines at a footer height of
				// 36 and a row height of 18 give 4.
				if(count > 0 && ((RowInfo)rows.Rows[count - 1]).AbsoluteIndex == RowCount - 1) {
					int cnt = rows.GetUnvisibleRowFooterLinesCount((RowInfo)rows.Rows[count - 1], viewInfo.ViewRects.Rows.Bottom);
					return cnt * Convert.ToInt32((float)viewInfo.RC.groupFooterHeight / (float)viewInfo.RowHeight); 
				}
				return 0;
			}
		}
		private void InternalSetTopVisibleNodeIndex(int newTopVisibleNodeIndex) {
			// The top index is clamped so that the last page stays filled. It never goes below 0.
			if(newTopVisibleNodeIndex + viewInfo.VisibleRowCount >= RowCount + LowestRowFooterLines)
				newTopVisibleNodeIndex = RowCount + LowestRowFooterLines - viewInfo.VisibleRowCount;
			if(newTopVisibleNodeIndex < 0) newTopVisibleNodeIndex = 0;
			if(newTopVisibleNodeIndex == TopVisibleNodeIndex) return;
			// rowAsFooterCount is added after the equality check, so it shifts only an index that
			// actually changes.
			topVisibleNodeIndex = newTopVisibleNodeIndex + rowAsFooterCount; 
			DoTopVisibleNodeIndexChanged();
		}

		private void DoTopVisibleNodeIndexChanged() {
			CloseEditor();
			if(IsIniting) return;
			viewInfo.CalcViewInfo();
			UpdateScrollBars();
			base.Invalidate(viewInfo.ViewRects.Rows);
			base.Invalidate(viewInfo.ViewRects.EmptyRows);
			RaiseTopVisibleNodeIndexChanged();
		}

		private void InternalSetFocusedRowIndex(int newFocusedRowIndex) {
			TreeListNode node = GetNodeByVisibleIndex(newFocusedRowIndex);
			// The change is dropped when focus may not move to the target node.
			if(!InternalCanFocusNode(FocusedNode, node)) return;
			CloseEditor();
			int prevFocusedRowIndex = focusedRowIndex;
			focusedRowIndex = newFocusedRowIndex;
			int topIndex = TopVisibleNodeIndex;
			int selCount = Selection.Count;
			// The single selection follows focus unless multiselect is on and something is already
			// selected.
			focusedNode = node;
			if(!IsSetOption(BehaviorOptionsFlags.MultiSelect) || Selection.Count == 0) 
				Selection.InternalSet(FocusedNode);
			rowAsFooterCount = GetRowsAsFootersCount(prevFocusedRowIndex, newFocusedRowIndex);
			if(TopVisibleNodeIndex + viewInfo.VisibleRowCount <= FocusedRowIndex) 
				TopVisibleNodeIndex = FocusedRowIndex - viewInfo.VisibleRowCount + 1;
			if(FocusedRowIndex < TopVisibleNodeIndex) TopVisibleNodeIndex = FocusedRowIndex;
			rowAsFooterCount = 0;
			// When the view did not scroll, only the old and new focused rows are redrawn. If the
			// old row is off screen, just the new one is activated.
			if(topIndex == TopVisibleNodeIndex) {
				int delta = prevFocusedRowIndex - TopVisibleNodeIndex;
				if(delta < viewInfo.RowsInfo.Rows.Count && delta > -1) {
					RowInfo oldRowInfo = (RowInfo)viewInfo.RowsInfo.Rows[delta];
					RowInfo newRowInfo = (RowInfo)viewInfo.RowsInfo.Rows[newFocusedRowIndex - TopVisibleNodeIndex];
					viewInfo.ChangeFocusedRow(newRowInfo, oldRowInfo);
					base.Invalidate(oldRowInfo.Bounds);
					base.Invalidate(newRowInfo.Bounds);
				}
				else {
					Rectangle r = viewInfo.SetFocusedRowActive(newFocusedRowIndex, HasFocus);
					base.Invalidate(r);
				}
				if(selCount > 1) RefreshRowsInfo();
			}
			if(lockUpdate == 0) {
				// The data position and the events are deferred while updates are locked.
				// FocusedNode is assumed to be non-null here.
				Data.Position = FocusedNode.Id;
				navigationHelper.UpdateButtons(); 
				RaiseAfterFocusNode(FocusedNode);
				RaiseFocusedNodeChanged(prevFocusedRowIndex, newFocusedRowIndex);
			}
		}

		private bool DoSort(TreeListNodes nodes) {
			// Returns false without sorting while the sort is locked or when no column is sorted.
			if(lockSort != 0) return false;
			if(SortedColumns.Count == 0) return false;
			BeginUpdate();
			try {
				SortNodes(nodes);
				focusedRowIndex = GetVisibleIndexByNode(focusedNode);
			} finally {
				EndUpdate();
			}
			return true;
		}

		private void SortNodes(TreeListNodes nodes) {
			// Child collections are sorted first, then the current level. Every expanded or
			// collapsed subtree is reordered.
			foreach(TreeListNode node in nodes) {
				if(node.HasChildren) SortNodes(node.Nodes);
			}
			nodes.SortNodes(nodesComparer);
		}
		/// <summary>
		/// Recalculates the list of visible tree list nodes.
		/// </summary> 
		protected internal void RefreshRowsInfo() {
			if(lockUpdate != 0) return;
			viewInfo.RowsInfo.Rows.Clear();
			viewInfo.BriefCalcRowsInfo();
			base.Invalidate(viewInfo.ViewRects.Rows);
		}
		/// <summary>
		/// Recalculates the list of visible columns.
		/// </summary> 
		protected internal void RefreshColumnsInfo() {
			if(lockUpdate != 0) return;
			viewInfo.ColumnsInfo.Columns.Clear();
			viewInfo.CalcColumnsInfo();
			base.Invalidate(viewInfo.ViewRects.ColumnPanel);
		}

		/// <summary>
		/// Sets focus to the TreeList control. 
		/// </summary>
		internal void InternalSetFocus() {
			ContainerHelper.BeginLockFocus();
			try {
				Focus();
			} finally {
				ContainerHelper.EndLockFocus();
			}
		}

		private void InternalSetFocusedCellIndex(int newFocusedCellIndex) {
			CloseEditor();
			int prevIndex = focusedCellIndex;
			// The requested index is moved to the nearest column that can take focus before it is
			// stored.
			newFocusedCellIndex = GetNearestCanFocusedColumnIndex(newFocusedCellIndex);
			focusedCellIndex = newFocusedCellIndex;
			if(prevIndex != newFocusedCellIndex) {
				ColumnInfo ci = viewInfo.ColumnsInfo[VisibleColumns[newFocusedCellIndex]];
				if(ci != null) {
					// When the column had to be scrolled into view, all rows are rebuilt.
					// Otherwise only the cells of the focused row are updated.
					bool moved = MakeColumnVisible(ci);
					if(moved) RefreshRowsInfo();
					else {
						viewInfo.ChangeFocusedCell(FocusedRow, newFocusedCellIndex, prevIndex);
						InvalidateFocusedRowCells();
					}
				}
				RaiseFocusedColumnChanged(newFocusedCellIndex, prevIndex);
			}
		}
		#endregion
	}
	#endregion
}
