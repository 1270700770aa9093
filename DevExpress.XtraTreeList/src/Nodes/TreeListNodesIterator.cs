using DevExpress.XtraTreeList.Nodes.Operations;

namespace DevExpress.XtraTreeList.Nodes {
	/// <summary>
	/// Walks nodes parent first, in list order, and runs an operation on each. The operation
	/// decides whether a node's children are visited and when the walk stops.
	/// </summary>
	public class TreeListNodesIterator {
		TreeList treeList;
		bool recursive;
		public TreeListNodesIterator(TreeList treeList, bool recursive) {
			this.treeList = treeList;
			this.recursive = recursive;
		}
		public void DoOperation(TreeListOperation operation) {
			DoLocalOperation(operation, treeList.Nodes);
		}
		public void DoLocalOperation(TreeListOperation operation, TreeListNodes nodes) {
			Iterate(operation, nodes);
		}
		/// <summary>
		/// A copy of the list is walked, so operations may add or remove nodes on the way.
		/// Returns false once the operation asks to stop.
		/// </summary>
		bool Iterate(TreeListOperation operation, TreeListNodes nodes) {
			TreeListNode[] list = new TreeListNode[nodes.Count];
			for(int i = 0; i < list.Length; i++) list[i] = nodes[i];
			foreach(TreeListNode node in list) {
				if(!operation.CanContinueIteration(node)) return false;
				operation.Execute(node);
				if(recursive && node.Nodes.Count > 0 && operation.NeedsVisitChildren(node))
					if(!Iterate(operation, node.Nodes)) return false;
			}
			return true;
		}
	}
}
