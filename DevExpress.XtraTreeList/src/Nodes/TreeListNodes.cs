using System;
using System.Collections;

namespace DevExpress.XtraTreeList.Nodes {
	/// <summary>
	/// The child nodes of one parent node, or the root nodes when the parent is null. The
	/// underscore methods change the list only; @add and @remove also tell the tree list.
	/// </summary>
	public class TreeListNodes : IEnumerable {
		ArrayList nodes;
		TreeList treeList;
		TreeListNode parentNode;
		public TreeListNodes(TreeList treeList, TreeListNode parentNode) {
			this.treeList = treeList;
			this.parentNode = parentNode;
			this.nodes = new ArrayList();
		}
		public TreeList TreeList { get { return treeList; } }
		public TreeListNode ParentNode { get { return parentNode; } }
		public int Count { get { return nodes.Count; } }
		public TreeListNode this[int index] { get { return (TreeListNode)nodes[index]; } }
		public TreeListNode LastNode { get { return Count == 0 ? null : this[Count - 1]; } }
		public int IndexOf(TreeListNode node) { return nodes.IndexOf(node); }
		public IEnumerator GetEnumerator() { return nodes.GetEnumerator(); }
		internal TreeListNode @add(int nodeID) {
			TreeListNode node = treeList.CreateNode(nodeID, this);
			_add(node);
			treeList.NodeCollectionChanged(this, node, NodeChangeTypeEnum.Add);
			return node;
		}
		internal void @remove(TreeListNode node) {
			nodes.Remove(node);
			treeList.NodeCollectionChanged(this, node, NodeChangeTypeEnum.Remove);
		}
		internal void _add(TreeListNode node) { nodes.Add(node); }
		internal void _insert(int index, TreeListNode node) { nodes.Insert(index, node); }
		/// <summary>
		/// Removes every node of this list; the tree list then drops them from the selection and
		/// the focus.
		/// </summary>
		public void Clear() {
			nodes.Clear();
			treeList.OnClearNodes(this);
		}
		internal void SortNodes(IComparer comparer) {
			// ArrayList.Sort is not stable; the comparer falls back to the old positions, so the
			// order is taken from a copy that still holds them.
			TreeListNode[] sorted = (TreeListNode[])nodes.ToArray(typeof(TreeListNode));
			Array.Sort(sorted, comparer);
			nodes.Clear();
			nodes.AddRange(sorted);
		}
	}
}
