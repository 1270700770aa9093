/*
 * Models an ordered tree of persistable nodes inside a PersistableDocument, where each node keeps
 * a list of children, a parent link and a reference to the Tree at its root. Structural edits go
 * through InsertChild, which checks tree membership, places the child, sets its parent and raises
 * ChildAdded on the parent; the creating, copying, sibling and move methods call it directly or
 * through the private constructor. Queries such as Depth, Leaves and NumberLeaves recurse over the
 * child lists, and BuildQuadrant combines them to lay a subtree out on a grid of Position values.
 * Save and Load persist children, parent and tree as object references.
 */
using System;
using System.Collections;
using System.Diagnostics;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class Node : PersistableObject
	{
	
	#region protected Constructors

		/// <summary>
		/// Passing no parent makes the new node its own tree root, so this only succeeds when the
		/// instance is a Tree; otherwise the cast in the three-argument constructor throws.
		/// </summary>
		protected internal Node(PersistableDocument doc) : this(doc, null)
		{ } 
	
		#endregion protected Constructors 

		private ArrayList _ChildrenArrayList = new ArrayList();
		private Node _ParentNode = null;
		private Tree _Tree;
		private NodeEventHandler _ChildAdded;
		private NodeEventHandler _Removed;

		/// <summary>
		/// Leaves parent, children and tree unset; Load or DeepCopy fills them in afterwards.
		/// </summary>
		public Node(PersistableDocument doc,Guid id) : base(doc,id) { }

		/// <summary>
		/// Defaults the index to the parent's current child count, so the new node is appended as
		/// the last child.
		/// </summary>
		private Node( PersistableDocument doc, Node parentNode) : this(doc, parentNode, parentNode == null ? 0 : parentNode.NumberChildren)
		{}
		
		/// <summary>
		/// With a parent, the node takes the parent's tree before InsertChild runs, because
		/// InsertChild rejects nodes whose Tree differs from the parent's.
		/// </summary>
		private Node( PersistableDocument doc, Node parentNode, int index) : base(doc)
		{
			if (parentNode != null)
			{
				_Tree = parentNode.Tree;
				parentNode.InsertChild(this, index);
			}
			else
			{
				_Tree = (Tree) this;
				parentNode = null;
			}
		}

		/// <summary>
		/// The synchronized accessors on both events lock this instance while handlers are combined
		/// or removed.
		/// </summary>
		public event NodeEventHandler ChildAdded
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add { _ChildAdded += value; }

			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove { _ChildAdded -= value; }
		}

		public event NodeEventHandler Removed
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add { _Removed += value; }

			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove { _Removed -= value; }
		}

		/// <summary>
		/// InsertChild raises this on the parent, with the inserted child in the event data.
		/// </summary>
		public void OnChildAdded(NodeEventArgs e) 
		{
			if (_ChildAdded != null) 
				_ChildAdded(this, e);
		}

		/// <summary>
		/// PruneNode raises this on the detached node itself.
		/// </summary>
		public void OnRemoved(NodeEventArgs e) 
		{
			if (_Removed != null) 
				_Removed(this, e);
		}

		/// <summary>
		/// Throws for a root, so the sibling insert and copy methods cannot be used on a root node.
		/// </summary>
		public Node ParentNode
		{
			get
			{
				if (IsRootNode)
					throw new InvalidOperationException("No parent node exists for this node.");
				return _ParentNode;
			}
		}

		/// <summary>
		/// Throws for a leaf rather than returning an empty array, so check IsLeafNode or
		/// NumberChildren first; the returned array is a new array, so changing it does not change
		/// the child list.
		/// </summary>
		public Node[] Children
		{
			get
			{
				if (IsLeafNode)
					throw new InvalidOperationException("This node has no children.");
				return (Node[]) _ChildrenArrayList.ToArray(typeof(Node));
			}
		}

		public bool IsRootNode
		{
			get
			{
				return  _ParentNode == null;
			}
		}

		public bool IsLeafNode
		{
			get
			{
				return  _ChildrenArrayList.Count == 0;
			}
		}

		public int IndexOf(Node child)
		{
			return  _ChildrenArrayList.IndexOf(child);
		}

		/// <summary>
		/// Linear search in the parent's list; a root reports 0.
		/// </summary>
		public int IndexInParent
		{
			get
			{
				return _ParentNode == null ? 0 : _ParentNode.IndexOf(this);
			}
		}

		/// <summary>
		/// Counts parent links up to the root: the root is 0, its child 1, and so on.
		/// </summary>
		public int Depth
		{
			get
			{
				return _ParentNode == null ? 0 : _ParentNode.Depth + 1;
			}
		}

		/// <summary>
		/// Returns an absolute depth, not one relative to this node: a leaf returns its own Depth,
		/// otherwise the largest value among its children; BuildQuadrant subtracts Depth to get the
		/// subtree height.
		/// </summary>
		public int MaxChildDepth
		{
			get
			{
				if (IsLeafNode) 
					return Depth;

				int maxChildDepth = 0;

				foreach (Node child in _ChildrenArrayList) 
					maxChildDepth = Math.Max(maxChildDepth, child.MaxChildDepth);

				return maxChildDepth;
			}
		}

		/// <summary>
		/// A leaf counts itself, so the result is never below 1.
		/// </summary>
		public int NumberLeaves
		{
			get
			{
				if (IsLeafNode) 
					return 1;

				int numLeaves = 0;

				foreach (Node child in _ChildrenArrayList) 
					numLeaves += child.NumberLeaves;

				return numLeaves;
			}
		}

		public  Tree Tree
		{
			get
			{
				return _Tree;
			}
		}

		/// <summary>
		/// Collects leaves in left-to-right, depth-first order; BuildQuadrant relies on this order
		/// for column placement.
		/// </summary>
		private void AddLeavesToListHelper(ArrayList leavesList) 
		{
			if (IsLeafNode) 
			{
				leavesList.Add(this);
			} 
			else 
			{
				foreach (Node child in _ChildrenArrayList) 
					child.AddLeavesToListHelper(leavesList);
			}
		}

		public Node[] Leaves
		{
			get
			{
				ArrayList leavesList = new ArrayList();
				AddLeavesToListHelper(leavesList);				
				return (Node[]) leavesList.ToArray(typeof(Node));
			}
		}

		public int NumberChildren
		{
			get
			{
				return  _ChildrenArrayList.Count;
			}
		}

		/// <summary>
		/// Returns true when node is this node or any ancestor of it, compared by reference; the
		/// walk stops at the root and checks the root too.
		/// </summary>
		public bool IsAncestorNode(Node node)
		{
			Node parentNode = this;
			while (!parentNode.IsRootNode)
			{
				if (Object.ReferenceEquals(parentNode, node)) return true;
				parentNode = parentNode.ParentNode;
			}
			return Object.ReferenceEquals(parentNode, node);
		}
		public Node AddChild()
		{
			return new Node(ContainingDocument, this);
		}
	
		/// <summary>
		/// Appends a fresh child under this node; DeepCopyNodeHelper then gives it the source
		/// child's identifier and children.
		/// </summary>
		private Node AddChildCopy(Node nodeToCopy)
		{
			return new Node(ContainingDocument, this);
		}
		
		public void AddChild(Node node) 
		{
			// Passes the current count as the index, which appends without a search.
			InsertChild(node, NumberChildren); // Faster than linear search in IndexOf !!!
		}
	
		public Node InsertChild(int index)
		{
			return new Node(ContainingDocument, this, index);
		}

		/// <summary>
		/// ArrayList.Insert accepts an index from 0 to NumberChildren inclusive; any other index
		/// throws ArgumentOutOfRangeException before the parent link is set or the event is raised.
		/// </summary>
		public void InsertChild(Node node, int index) 
		{
			// A node from a different Tree is refused; DeepCopy sets the copy's tree so the copy
			// passes this check.
			if (node.Tree != this.Tree) 
				throw new InvalidOperationException("This child never belonged to the same tree.");
			 _ChildrenArrayList.Insert(index, node);
			node._ParentNode = this;
			OnChildAdded(new NodeEventArgs(node));
		}

		public Node InsertSiblingBefore()
		{
			// Inserting at this node's own index shifts it one place right, so the new node lands
			// immediately before it.
			return ParentNode.InsertChild(IndexInParent);
		}

		public Node InsertSiblingAfter()
		{
			return ParentNode.InsertChild(IndexInParent + 1);
		}
		/// <summary>
		/// Refuses a source that is this node or one of its ancestors, since the source subtree
		/// would then contain the new copy.
		/// </summary>
		public Node CopyAsChild(Node nodeToCopy)
		{
			if (IsAncestorNode(nodeToCopy))
				throw new InvalidOperationException("You cannot insert a copy or move a node to a child of itself");

			Node newNode = new Node(ContainingDocument, this);
		
			DeepCopyNodeHelper(nodeToCopy, newNode);
			return newNode;
		}
	
		public Node CopyAsChild(int index, Node nodeToCopy)
		{
			if (IsAncestorNode(nodeToCopy))
				throw new InvalidOperationException("You cannot insert a copy or move a node to a child of itself");

			Node newNode = new Node( ContainingDocument, this, index);

			DeepCopyNodeHelper(nodeToCopy, newNode);
			return newNode;
		}

		public Node CopyAsSiblingBefore(Node node)
		{
			return ParentNode.CopyAsChild(IndexInParent, node);
		}

		public Node CopyAsSiblingAfter(Node node)
		{
			return ParentNode.CopyAsChild(IndexInParent + 1, node);
		}
		
		/// <summary>
		/// Copies only structure and identifiers: the target takes the source's identifier, and for
		/// each source child a new child is appended under the target and filled recursively, so a
		/// copy shares identifiers with its source.
		/// </summary>
		protected static void DeepCopyNodeHelper(Node sourceNode, Node targetNode) 
		{
			targetNode.SetUniqueIdentifier(sourceNode.UniqueIdentifier);

			if (!sourceNode.IsLeafNode) 
			{
				foreach (Node child in sourceNode._ChildrenArrayList) 
				{
					Node copy = targetNode.AddChildCopy(child);
					DeepCopyNodeHelper(child, copy);
				}
			}
		}
			
		/// <summary>
		/// The copy is detached but belongs to this node's tree, so it can be inserted there.
		/// </summary>
		public virtual Node DeepCopy()
		{
			// Created detached with a fresh Guid, which DeepCopyNodeHelper then replaces with this
			// node's identifier.
			Node newNode = new Node(ContainingDocument, Guid.NewGuid());
			newNode._Tree = _Tree;

			DeepCopyNodeHelper(this, newNode);
			return newNode;
		}

		/// <summary>
		/// Removes this node from its parent's list, then raises Removed on this node; a parent is
		/// required, so a root throws; the parent field is not changed here, and MoveNode's
		/// following InsertChild reassigns it.
		/// </summary>
		public void PruneNode()
		{
			Node parent = this._ParentNode;
			ArrayList childrenArray = parent._ChildrenArrayList;
			if (childrenArray.Count == 1)
				parent._ChildrenArrayList.Clear();
			else
				childrenArray.RemoveAt(IndexInParent);
			OnRemoved(new NodeEventArgs(this));
		}
		/// <summary>
		/// Creates a virtual 2D grid of the positions of all nodes whose depth is within the Depth Range of this node
		/// </summary>
		/// <param name="quadrant">the virtual 2d grid positions of all nodes within the depth range</param>
		/// <param name="nodePositions">The node/location pairs</param>
		public void BuildQuadrant(out Node[,] quadrant, out Hashtable nodePositions)
		{
			nodePositions = new Hashtable();
			
			// The Height of the Quadrant is based on the difference between the depth of the deepest descendant and this node's depth
			short maxDepth = (short)((MaxChildDepth - Depth) + 1);
			// the width of the quadrant is based on the total number of leaf nodes multiplied by 2
			short maxWidth = (short)(NumberLeaves * 2);
			// Example: this node at depth 0 with a leaf A and a child B that has leaves C and D
			// gives MaxChildDepth 2, so 3 rows, and 3 leaves, so 6 columns.
			quadrant = new Node[maxDepth,maxWidth];
			// first thing we do is get all leaf nodes and add their position to the quadrant
			Node[] leaves = Leaves;
			for (short leafIndex = 0; leafIndex < leaves.Length; leafIndex++)
			{
				Node leaf = leaves[leafIndex];
				// we make the horizontal placement of a leaf in the quadrant proportional to its position index times 2.
				// this leaves a space in between two adjacent leaves that might contain a common parent node
				short widthPosition = (short)(2 * leafIndex);
				// Leaves go to even columns, leaving a gap for a shared parent: A lands at row 1
				// column 0, C at row 2 column 2 and D at row 2 column 4.
				short depth = (short)(leaf.Depth - Depth);
				quadrant[depth,widthPosition] = leaf;
				nodePositions.Add(leaf,new Position(depth,widthPosition));
			}
			// iterate our way upward to the root of this tree, adding parent nodes to the quadrant as we go
			for (int i = maxDepth - 1; i > 0; i--)
			{
				// Rows are scanned bottom-up and the scan stops before row 0, so each parent is
				// placed while its children's row is read; row 0 receives this node once its
				// children are placed.
				for (int j = 0; j < maxWidth; j++)
				{
					Node node = quadrant[i,j];
					if (node != null && !node.IsRootNode)
					{
						Node parent = node.ParentNode;
						// The first child found places the parent; later siblings find it already
						// in nodePositions and skip.
						if (!nodePositions.ContainsKey(parent))
						{
							// this as the last thing to do because the parent has to have a position determined by the positions of its children
							Position firstChildPos = (Position)nodePositions[parent._ChildrenArrayList[0]];
							Position lastChildPos = (Position)nodePositions[parent._ChildrenArrayList[parent._ChildrenArrayList.Count-1]];
							short averagePosition = (short)((firstChildPos.ColumnPosition + lastChildPos.ColumnPosition) / 2);
							short depth = (short)(parent.Depth - Depth);
							quadrant[depth,averagePosition] = parent;
							nodePositions.Add(parent, new Position(depth,averagePosition));
						}
					}
				}
			}
		}
		
		/// <summary>
		/// Writes the grid to debug output, one text row per depth, X for a placed node and _ for
		/// an empty cell; for the example above the top row is |_|X|_|_|_|_|.
		/// </summary>
		public void ShowQuadrant()
		{
			Hashtable nodePositions;
			Node[,] quadrant;
			BuildQuadrant(out quadrant,out nodePositions);
			System.Text.StringBuilder sb = new System.Text.StringBuilder();
			for (int i = 0; i < quadrant.GetLength(0); i++)
			{
				for (int j = 0; j < quadrant.GetLength(1); j++)
				{
					sb.AppendFormat("|{0}",(quadrant[i,j] != null ? "X": "_")); 
				}
				sb.Append("|\n");
			}
			Debug.Write(sb.ToString());
		}

		/// <summary>
		/// Children are written as an ordered list of references so their order survives; parent
		/// and tree entries are written only when set, so a root has no parent entry.
		/// </summary>
		public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
		{
			// add ordered child <Node> elements to this node
			Saving.OrderedList orderedList = new Quaratia.Ubiquity.DocumentModel.Saving.OrderedList(ctx.DocumentContext);
			ctx.SaveEntry( "children", orderedList);
			foreach (Node child in _ChildrenArrayList)
				orderedList.SaveEntry( new Saving.ObjectReference(child, ctx.DocumentContext));
			if (_ParentNode != null)
				ctx.SaveEntry("parent-node", new Saving.ObjectReference(_ParentNode, ctx.DocumentContext));
			if (_Tree != null)
				ctx.SaveEntry("tree", new Saving.ObjectReference(_Tree, ctx.DocumentContext));
		}

		/// <summary>
		/// Appends the referenced children to the existing list; with no parent entry the loaded
		/// node stays a root.
		/// </summary>
		public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			Saving.OrderedList orderedList = (Saving.OrderedList) ctx.GetEntry("children");
			Saving.Saveable[] children = orderedList.Entries;
			
			foreach(Quaratia.Ubiquity.DocumentModel.Saving.ObjectReference child in children)
			{
				_ChildrenArrayList.Add((Node) child.ReferredObject);
			}

			Saving.Saveable parentNode = ctx.GetEntry("parent-node");
			if (parentNode != null)
				_ParentNode = (Node) ((Saving.ObjectReference) parentNode).ReferredObject;

			Saving.Saveable tree = ctx.GetEntry("tree");
			if (tree != null)
				_Tree = (Tree) ((Saving.ObjectReference) tree).ReferredObject;

		}

		public override string TypeName
		{
			get
			{ 
				return "Quaratia:" + "Node";
			}
		}
	#region collapsed

		/// <summary>
		/// Walks parent links to the root and casts it to Tree; if the root is not a Tree the
		/// InvalidCastException is asserted and rethrown.
		/// </summary>
		public Tree ParentTree
		{
			get
			{
				try
				{
					Node parentNode = this;					
					while (!parentNode.IsRootNode)
					{
						parentNode = parentNode.ParentNode;
					}
					return ((Tree) parentNode);
				}
				catch(Exception e)
				{
					System.Diagnostics.Debug.Assert(false, e.Message, e.StackTrace);
					throw e;
				}
			}
		}

		/// <summary>
		/// Pre-order walk: this node first, then each child's subtree in list order.
		/// </summary>
		private void DepthFirstNodeCopyHelper(ArrayList list) 
		{
			list.Add(this);			
			if (!IsLeafNode) 
			{
				foreach (Node child in _ChildrenArrayList) 
					child.DepthFirstNodeCopyHelper(list);
			}
		}

		public Node[] DepthFirstNodeList
		{
			get
			{
				ArrayList list = new ArrayList();
				DepthFirstNodeCopyHelper(list);
				return (Node[])list.ToArray(typeof(Node));
			}
		}

		/// <summary>
		/// Pre-order list of descendants without this node; unlike DepthFirstNodeList it throws on
		/// a leaf because it reads Children.
		/// </summary>
		public Node[] All
		{
			get
			{
				ArrayList list =new ArrayList();
				foreach (Node node in Children)
				{
					list.Add(node);
					if (!node.IsLeafNode)
						list.AddRange(node.All);
				}
				return (Node[])list.ToArray(typeof(Node));
			}
		}

		/// <summary>
		/// Same traversal as All, returned as an ArrayList.
		/// </summary>
		public ArrayList AllArrayList
		{
			get
			{
				ArrayList list =new ArrayList();
				foreach (Node node in Children)
				{
					list.Add(node);
					if (!node.IsLeafNode)
						list.AddRange(node.AllArrayList);
				}
				return list;
			}
		}

		/// <summary>
		/// Refuses a target parent that is this node or one of its descendants. The index counts
		/// positions after this node is removed: moving the first of three siblings to index 2
		/// within the same parent makes it the last.
		/// </summary>
		public void MoveNode(Node parent,int index)
		{
			if (parent.IsAncestorNode(this))
				throw new InvalidOperationException("You cannot insert a copy or move a node to a child of itself");
			PruneNode();
			parent.InsertChild(this,index);
		}

	#endregion
	
	}
}
