using System.Collections;

namespace DevExpress.XtraTreeList.Nodes {
	/// <summary>
	/// The selected nodes. The public changes redraw the rows and raise SelectionChanged; the
	/// Internal ones are for the tree list's own bookkeeping and stay silent.
	/// </summary>
	public class TreeListMultiSelection {
		ArrayList nodes = new ArrayList();
		TreeList treeList;
		public TreeListMultiSelection(TreeList treeList) {
			this.treeList = treeList;
		}
		public int Count { get { return nodes.Count; } }
		public bool Contains(TreeListNode node) { return nodes.Contains(node); }
		public void Add(TreeListNode node) {
			if(node == null || Contains(node)) return;
			nodes.Add(node);
			Changed();
		}
		public void Remove(TreeListNode node) {
			if(!Contains(node)) return;
			nodes.Remove(node);
			Changed();
		}
		public void Clear() {
			if(Count == 0) return;
			nodes.Clear();
			Changed();
		}
		/// <summary>
		/// Makes the node the only selected one; null clears the selection.
		/// </summary>
		public void Set(TreeListNode node) {
			InternalSet(node);
			Changed();
		}
		internal void InternalSet(TreeListNode node) {
			nodes.Clear();
			if(node != null) nodes.Add(node);
		}
		internal void InternalClear() { nodes.Clear(); }
		internal void InternalRemove(TreeListNode node) { nodes.Remove(node); }
		void Changed() {
			treeList.RefreshRowsInfo();
			treeList.RaiseSelectionChanged();
		}
	}
}
