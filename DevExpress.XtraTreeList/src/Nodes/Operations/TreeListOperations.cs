/*
 * Operations handed to TreeListNodesIterator, which for each node calls CanContinueIteration, then
 * Execute, then, when walking recursively and the node has children, NeedsVisitChildren to decide
 * whether to descend. Each operation keeps its own state across the walk, such as counters, a
 * found node, a map of copied lists, saved node data or a running summary, and it is read back
 * through a property after the walk. Nothing resets that state, so one object serves one walk. The
 * search operations end the walk through CanContinueIteration once they hold a match, and the
 * cloning operation needs parents visited before their children.
 */
using System;
using System.Collections;
using DevExpress.XtraTreeList.Columns;

namespace DevExpress.XtraTreeList.Nodes.Operations {
	/// <summary>
	/// Work done on each node by TreeListNodesIterator.
	/// </summary>
	public abstract class TreeListOperation {
		/// <summary>
		/// Called once per visited node, and only after CanContinueIteration has returned true for
		/// it.
		/// </summary>
		public abstract void Execute(TreeListNode node);
		/// <summary>
		/// True by default, so every child list is entered; the iterator asks only when walking
		/// recursively and the node has at least one child.
		/// </summary>
		public virtual bool NeedsVisitChildren(TreeListNode node) { return true; }
		/// <summary>
		/// Checked before Execute for each node; returning false ends the whole walk, not just the
		/// current branch.
		/// </summary>
		public virtual bool CanContinueIteration(TreeListNode node) { return true; }
	}
	/// <summary>
	/// Counts the rows shown: a node's children count only while it is expanded.
	/// </summary>
	public class TreeListOperationGroupNodesCount : TreeListOperation {
		public int Count;
		public override void Execute(TreeListNode node) { Count++; }
		/// <summary>
		/// Children of a collapsed node are skipped, so with A expanded with two children and B
		/// collapsed with one child, the count is 3.
		/// </summary>
		public override bool NeedsVisitChildren(TreeListNode node) { return node.Expanded; }
	}
	/// <summary>
	/// Counts the same rows as TreeListOperationGroupNodesCount, but exposes the total through a
	/// read-only property.
	/// </summary>
	public class TreeListOperationCount : TreeListOperation {
		protected TreeList treeList;
		int count;
		public TreeListOperationCount(TreeList treeList) { this.treeList = treeList; }
		public int Count { get { return count; } }
		public override void Execute(TreeListNode node) { count++; }
		public override bool NeedsVisitChildren(TreeListNode node) { return node.Expanded; }
	}
	/// <summary>
	/// Counts every node, collapsed branches included.
	/// </summary>
	public class TreeListOperationFullCount : TreeListOperationCount {
		public TreeListOperationFullCount(TreeList treeList) : base(treeList) {}
		/// <summary>
		/// Overrides the expanded-only rule so every branch is entered; the A and B example counts
		/// 5 here.
		/// </summary>
		public override bool NeedsVisitChildren(TreeListNode node) { return true; }
	}
	/// <summary>
	/// Sets the given expanded state on every visited node that has children; because the default
	/// NeedsVisitChildren is true, collapsed branches are walked too.
	/// </summary>
	public class TreeListOperationCollapseExpand : TreeListOperation {
		bool expand;
		public TreeListOperationCollapseExpand(bool expand) { this.expand = expand; }
		public override void Execute(TreeListNode node) {
			if(node.HasChildren) node.Expanded = expand;
		}
	}
	/// <summary>
	/// Node stays null when no visited node has the given id.
	/// </summary>
	public class TreeListOperationFindNodeByID : TreeListOperation {
		int nodeID;
		TreeListNode node;
		public TreeListOperationFindNodeByID(int nodeID) { this.nodeID = nodeID; }
		public TreeListNode Node { get { return node; } }
		public override void Execute(TreeListNode node) {
			if(node.Id == nodeID) this.node = node;
		}
		/// <summary>
		/// Once a node is found, the check before the next node stops the walk, so the first match
		/// in parent-first order is kept.
		/// </summary>
		public override bool CanContinueIteration(TreeListNode node) { return this.node == null; }
	}
	/// <summary>
	/// Finds the first node whose field holds a value equal to the one sought.
	/// </summary>
	public class TreeListOperationFindNodeByFieldVal : TreeListOperation {
		object value;
		string fieldName;
		TreeListNode node;
		public TreeListOperationFindNodeByFieldVal(object value, string fieldName) {
			this.value = value;
			this.fieldName = fieldName;
		}
		public TreeListNode Node { get { return node; } }
		public override void Execute(TreeListNode node) {
			// The sought value's Equals receives the node's field value, so the comparison follows
			// the sought value's type: an int 5 does not equal a decimal 5.
			if(value.Equals(node[fieldName])) this.node = node;
		}
		/// <summary>
		/// Stops the walk at the node after the first match, as the id search does.
		/// </summary>
		public override bool CanContinueIteration(TreeListNode node) { return this.node == null; }
	}
	/// <summary>
	/// Run over the children of a node being deleted: they leave the selection with it.
	/// </summary>
	public class TreeListOperationDeleteNodes : TreeListOperation {
		public TreeListOperationDeleteNodes(TreeListNode node, bool modifySource) {}
		public override void Execute(TreeListNode node) {
			// InternalRemove changes the list without redrawing or raising SelectionChanged, so
			// removing a whole subtree raises no event per node.
			if(node.TreeList.Selection.Contains(node)) node.TreeList.Selection.InternalRemove(node);
		}
	}
	/// <summary>
	/// The same removal as TreeListOperationDeleteNodes, but against a selection passed in rather
	/// than the one reached through each node's tree list.
	/// </summary>
	public class TreeListOperationDeleteNodeFromSelection : TreeListOperation {
		TreeListMultiSelection selection;
		public TreeListOperationDeleteNodeFromSelection(TreeListMultiSelection selection) { this.selection = selection; }
		public override void Execute(TreeListNode node) {
			if(selection.Contains(node)) selection.InternalRemove(node);
		}
	}
	/// <summary>
	/// Copies a subtree: each visited node is cloned into the copy of its parent's list.
	/// </summary>
	public class TreeListOperationCloneChildren : TreeListOperation {
		/// <summary>
		/// Maps each source node list to the list its copies go into; it is seeded with the top
		/// pair, then extended with each cloned node's child list.
		/// </summary>
		Hashtable destinations;
		public TreeListOperationCloneChildren(TreeListNodes destination, TreeListNodes source) {
			destinations = new Hashtable();
			destinations[source] = destination;
		}
		public override void Execute(TreeListNode node) {
			// The parent's list is already mapped because the iterator visits a node before its
			// children; the walk must therefore start at the source list given to the constructor.
			TreeListNodes dest = (TreeListNodes)destinations[node.owner];
			TreeListNode clone = (TreeListNode)node.Clone();
			dest._add(clone);
			// Sets the clone's owner, the same field read above to find a node's list, because the
			// silent _add does not set it.
			clone.owner = dest;
			// Children of this node, visited next, look up node.Nodes and so land in the clone's
			// own child list: copying root R with child C puts C's clone under R's clone.
			destinations[node.Nodes] = clone.Nodes;
		}
	}
	/// <summary>
	/// Records each node's expanded state and data by node id.
	/// </summary>
	public class TreeListOperationSaveNodesData : TreeListOperation {
		/// <summary>
		/// Keyed by node id, so a later node with the same id overwrites the earlier entry.
		/// </summary>
		Hashtable nodesData = new Hashtable();
		public Hashtable NodesData { get { return nodesData; } }
		public override void Execute(TreeListNode node) {
			nodesData[node.Id] = new NodeData(node.Expanded, node.Data);
		}
	}
	/// <summary>
	/// Reads a table made by TreeListOperationSaveNodesData; nodes whose id has no entry keep their
	/// current state.
	/// </summary>
	public class TreeListOperationRestoreNodesData : TreeListOperation {
		Hashtable nodesData;
		public TreeListOperationRestoreNodesData(Hashtable nodesData) { this.nodesData = nodesData; }
		public override void Execute(TreeListNode node) {
			NodeData data = nodesData[node.Id] as NodeData;
			if(data == null) return;
			node.Expanded = data.expanded;
			node.Data = data.data;
		}
	}
	/// <summary>
	/// Shifts by step the ids above indexFrom, after a list item was inserted or removed there.
	/// </summary>
	public class TreeListOperationSynchronizeNodesID : TreeListOperation {
		protected int indexFrom, step;
		public TreeListOperationSynchronizeNodesID(int indexFrom, int step) {
			this.indexFrom = indexFrom;
			this.step = step;
		}
		public override void Execute(TreeListNode node) {
			// With indexFrom 4 and step 1, ids 5 and 6 become 6 and 7 while id 4 stays; a negative
			// step shifts them down after a removal.
			if(InRange(node.Id)) node.SetId(node.Id + step);
		}
		protected virtual bool InRange(int id) { return id > indexFrom; }
	}
	public class TreeListOperationBoundSynchronizeNodesID : TreeListOperationSynchronizeNodesID {
		int indexTo;
		public TreeListOperationBoundSynchronizeNodesID(int indexFrom, int step, int indexTo) : base(indexFrom, step) {
			this.indexTo = indexTo;
		}
		/// <summary>
		/// Bounded above as well: with indexFrom 2, indexTo 5 and step -1, ids 3 to 5 become 2 to 4
		/// and id 6 is left alone.
		/// </summary>
		protected override bool InRange(int id) { return id > indexFrom && id <= indexTo; }
	}
	/// <summary>
	/// The width that shows the caption and every cell text of a column, with the tree indent
	/// of the first column.
	/// </summary>
	public class TreeListOperationColumnBestWidth : TreeListOperation {
		TreeList treeList;
		TreeListColumn column;
		int bestWidth;
		public TreeListOperationColumnBestWidth(TreeList treeList, TreeListColumn column) {
			this.treeList = treeList;
			this.column = column;
			// Starts from the caption width, so a column with no nodes is still as wide as its
			// header text.
			bestWidth = treeList.ViewInfo.CalcColumnCaptionWidth(column);
		}
		/// <summary>
		/// Never below the column's minimum width, even when the caption and all cells are
		/// narrower.
		/// </summary>
		public int BestWidth { get { return Math.Max(bestWidth, column.MinWidth); } }
		public override void Execute(TreeListNode node) {
			int w = treeList.ViewInfo.CalcCellTextWidth(node, column);
			// Only the column shown first carries the tree indent, so its cells need the indent
			// added to their text width.
			if(column.VisibleIndex == 0) w += treeList.GetColumnIndent(column);
			// Keeps the running maximum: a caption of 40 and cells of 30 and 55 with MinWidth 20
			// give 55.
			if(w > bestWidth) bestWidth = w;
		}
	}
	/// <summary>
	/// Base of the column summaries; item selects the summary kind and recursively decides whether
	/// children below the visited nodes are included.
	/// </summary>
	public abstract class TreeListOperationCalcSummary : TreeListOperation {
		protected TreeListColumn column;
		protected SummaryItemType item;
		bool recursively;
		protected TreeListOperationCalcSummary(TreeListColumn column, SummaryItemType item, bool recursively) {
			this.column = column;
			this.item = item;
			this.recursively = recursively;
		}
		public abstract object Result { get; }
		/// <summary>
		/// With recursively false, only the list the walk started on is summarised.
		/// </summary>
		public override bool NeedsVisitChildren(TreeListNode node) { return recursively; }
		/// <summary>
		/// Null and DBNull cells are skipped by every summary and are not counted.
		/// </summary>
		protected static bool IsValue(object val) { return val != null && !(val is DBNull); }
	}
	/// <summary>
	/// Adds each cell value converted to decimal; Result is a boxed 0 when nothing was added.
	/// </summary>
	public class TreeListOperationCalcSummarySum : TreeListOperationCalcSummary {
		protected decimal sum;
		public TreeListOperationCalcSummarySum(TreeListColumn column, SummaryItemType item, bool recursively) : base(column, item, recursively) {}
		public override object Result { get { return sum; } }
		public override void Execute(TreeListNode node) {
			object val = node[column];
			if(!IsValue(val)) return;
			// Cells whose conversion raises FormatException or InvalidCastException are left out
			// of both the sum and the count.
			try {
				sum += Convert.ToDecimal(val);
				Counted();
			}
			catch(FormatException) {}
			catch(InvalidCastException) {}
		}
		/// <summary>
		/// Hook run after each successful addition; the average uses it to count values.
		/// </summary>
		protected virtual void Counted() {}
	}
	public class TreeListOperationCalcSummaryAverage : TreeListOperationCalcSummarySum {
		int count;
		public TreeListOperationCalcSummaryAverage(TreeListColumn column, SummaryItemType item, bool recursively) : base(column, item, recursively) {}
		/// <summary>
		/// Null when no value was summed; values 2, "x" and 7 give 9 / 2 = 4.5, because "x" fails
		/// conversion and is not counted.
		/// </summary>
		public override object Result { get { return count == 0 ? null : (object)(sum / count); } }
		protected override void Counted() { count++; }
	}
	/// <summary>
	/// Keeps the smallest value for SummaryItemType.Min and the largest for any other item type,
	/// comparing the raw cell values.
	/// </summary>
	public class TreeListOperationCalcSummaryMinMax : TreeListOperationCalcSummary {
		object result;
		public TreeListOperationCalcSummaryMinMax(TreeListColumn column, SummaryItemType item, bool recursively) : base(column, item, recursively) {}
		public override object Result { get { return result; } }
		public override void Execute(TreeListNode node) {
			object val = node[column];
			if(!IsValue(val)) return;
			// The first real value becomes the result without a comparison.
			if(result == null) {
				result = val;
				return;
			}
			int cmp = NodesComparer.InternalCompare(val, result);
			// The strict comparison keeps the earlier of equal values: for Max over 3, 8, 8, 5 the
			// first 8 stays.
			if(item == SummaryItemType.Min ? cmp < 0 : cmp > 0) result = val;
		}
	}
}
