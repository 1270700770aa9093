using System;
using System.ComponentModel;
namespace DevExpress.XtraTreeList.Nodes {
	/// <summary>
	/// Represents a node in the treelist.
	/// </summary>
	public class TreeListNode : ICloneable {
		/// <summary>
		/// Initializes a new instance of the TreeListNode class with the specified ID and parent collection.
		/// </summary>
		/// <param name="id">The new node’s ID.</param>
		/// <param name="owner">A TreeListNodes object representing the parent node’s child node collection.</param>
		protected internal TreeListNode(int id, TreeListNodes owner) {
			this.id = id;
			this.owner = owner;
			// The owner collection must be non-null, because the child collection is built from
			// the owner's TreeList here.
			this.nodesCore = new TreeListNodes(this.owner.TreeList, this);
			this.hasChildrenCore = false;
			this.expandedCore = false;
			this.dataCore = null;
			this.imageIndexCore = this.selectImageIndexCore = 0;
			// The image indexes start at 0 and the state image index at -1, which matches the
			// DefaultValue attributes on those properties.
			this.stateImageIndexCore = -1;
		}
		/// <summary>
		/// Gets the node’s ID.
		/// </summary>
		public int Id {
			get { return id; }
		}
		/// <summary>
		/// Gets or sets whether the current node has child nodes.
		/// </summary>
		public virtual bool HasChildren {
			get { return hasChildrenCore; }
			set {
				// Assigning the current value is ignored, so Changed fires only on a real change.
				if ( hasChildrenCore == value ) return;
				hasChildrenCore = value;
				Changed(NodeChangeTypeEnum.HasChildren);
			}
		}
		/// <summary>
		/// Gets the nested level of the current node.
		/// </summary>
		public int Level {
			// Counts the ancestors by climbing through each parent's owner collection. A top-level
			// node gives 0, and a child of a top-level node gives 1.
			get {
				int result = 0;
				TreeListNodes _currentNodes = owner;
				while(_currentNodes.ParentNode != null) {
					result++;
					_currentNodes = _currentNodes.ParentNode.owner;
				}
				return result;
			}
		}
		/// <summary>
		/// Gets or sets whether the current node is expanded.
		/// </summary>
		public virtual bool Expanded {
			get { return expandedCore; }
			set {
				// Nodes without children ignore both expanding and collapsing.
				// OnBeforeChangeExpanded can also veto the change.
				if(expandedCore == value || !HasChildren) return;
				bool toExpand = TreeList.OnBeforeChangeExpanded(this, value);
				if(!toExpand) return;
				// The visible index is read while expandedCore still holds its old value, and is
				// then passed to OnAfterChangeExpanded.
				int nodeVisibleIndex = TreeList.GetNodeVisibleIndexOnExpand(this);
				expandedCore = value;
				TreeList.OnAfterChangeExpanded(this, nodeVisibleIndex);
				Changed(NodeChangeTypeEnum.Expanded);
			}
		}
		/// <summary>
		/// Gets or sets the data of the current node.
		/// </summary>
		public virtual object Data {
			get { return dataCore; }
			set { 
				// Assigning null over null, or a value equal by Equals, keeps the stored object
				// and raises no change.
				if ((Data == null && value != null ) || (Data != null && !Data.Equals(value))) {
					dataCore = value;
					Changed(NodeChangeTypeEnum.Data);
				}
			}
		}
		/// <summary>
		/// Gets the associated treelist.
		/// </summary>
		public TreeList TreeList {
			get { return owner.TreeList; }
		}
		/// <summary>
		/// Gets the node’s child collection.
		/// </summary>
		public virtual TreeListNodes Nodes {
			get { return nodesCore;	}
		}
		/// <summary>
		/// Gets the current node’s parent node.
		/// </summary>
		public TreeListNode ParentNode {
			get { return owner.ParentNode; }
		}
		/// <summary>
		/// Gets or sets the index of the image, which is displayed when the node is in its normal state.
		/// </summary>
		[DefaultValue(0)]
		public virtual int ImageIndex {
			get { return imageIndexCore; }
			set {
				if( ImageIndex == value ) return;
				imageIndexCore = value;
				Changed( NodeChangeTypeEnum.ImageIndex );
			}
		}
		/// <summary>
		/// Gets or sets the index of the image, which is displayed when the node is the currently selected one.
		/// </summary>
		[DefaultValue(0)]
		public virtual int SelectImageIndex {
			get { return selectImageIndexCore; }
			set {
				if( SelectImageIndex == value ) return;
				selectImageIndexCore = value;
				Changed( NodeChangeTypeEnum.SelectImageIndex );
			}
		}
		/// <summary>
		/// Gets or sets the index of the image, which displays the node’s state.
		/// </summary>
		[DefaultValue(-1)]
		public virtual int StateImageIndex {
			get { return stateImageIndexCore; }
			set {
				if( StateImageIndex == value ) return;
				stateImageIndexCore = value;
				Changed( NodeChangeTypeEnum.StateImageIndex );
			}
		}
		/// <summary>
		/// Gets the current node’s root node.
		/// <seealso cref="ParentNode"/>
		/// </summary>
		public TreeListNode RootNode {
			get {
				TreeListNode _currentParent = this;
				while(_currentParent.ParentNode != null)
					_currentParent = _currentParent.ParentNode;
				return _currentParent;
			}
		}
		/// <summary>
		/// Determines whether the specified node is a parent node of the current node.
		/// </summary>
		/// <param name="node">The parent node to be checked.</param>
		/// <returns>True if the node is the parent node to the current one; otherwise - false.</returns>
		public bool HasAsParent(TreeListNode node) {
			// A null node counts as an ancestor of every node.
			if(node == null) return true;
			TreeListNode _currentParent = this;
			// Only ancestors are checked, so passing the node itself returns false unless it
			// appears higher up.
			while(_currentParent.ParentNode != null) {
				_currentParent = _currentParent.ParentNode;
				if(_currentParent == node) return true;
			}
			return false;
		}
		/// <summary>
		/// Gets or sets a cell value associated with this node.
		/// </summary>
		/// <param name="columnID">The id of column containing the cell.</param>
		/// <returns>The specified cell’s value.</returns>
		public virtual object this[object columnID] {
			get { return GetValue(columnID); }
			set { SetValue(columnID, value); }
		}
		/// <summary>
		/// Returns the specified cell’s value.
		/// </summary>
		/// <param name="columnID">The cell’s column ID.</param>
		/// <returns>The cell’s value.</returns>
		public virtual object GetValue(object columnID) {
			// Values are looked up by Id. After SetId, reads and writes go to the new id.
			return TreeList.Data.GetValue(Id, columnID);
		}
		/// <summary>
		/// Sets a cell value for this node.
		/// </summary>
		/// <param name="columnID">The cell’s column ID.</param>
		/// <param name="val">A new cell value.</param>
		public virtual void SetValue(object columnID, object val) {
			TreeList.Data.SetValue(Id, columnID, val);
		}
		/// <summary>
		/// Gets the text associated with the cell.
		/// </summary>
		/// <param name="columnID">The column ID whose cell text must be retrieved.</param>
		/// <returns>The text associated with the cell.</returns>
		public virtual string GetDisplayText(object columnID) {
			return TreeList.Data.GetDisplayText(Id, columnID, this);
		}
		/// <summary>
		/// Retrieves a copy of the node.
		/// </summary>
		/// <returns>A copy of the node.</returns>
		public virtual object Clone() {
			// The fields are copied directly, so the copy raises no Changed notification or expand
			// events. Data is copied by reference.
			TreeListNode t = TreeList.CreateNode(Id, owner);
			t.dataCore = Data;
			t.expandedCore = Expanded;
			t.hasChildrenCore = HasChildren;
			t.imageIndexCore = ImageIndex;
			t.selectImageIndexCore = SelectImageIndex;
			t.stateImageIndexCore = StateImageIndex;
			return t;
		}
		/// <summary>
		/// Notifies the node of the changes made to it.
		/// </summary>
		/// <param name="changeType">A changed property type.</param>
		protected virtual void Changed(NodeChangeTypeEnum changeType) {
			// Every property setter routes through here to report the kind of change to the tree
			// list.
			TreeList.InternalNodeChanged(this, changeType);
		}
		internal object NodeItems {
			get { 
				return TreeList.Data.GetValues(Id); 
			}
			set { 
				TreeList.Data.SetValues(Id, value); 
			}
		}
		protected TreeListNodes nodesCore;
		protected bool hasChildrenCore;
		protected bool expandedCore;
		protected object dataCore;
		protected int imageIndexCore;
		protected int selectImageIndexCore;
		protected int stateImageIndexCore;
		internal TreeListNodes owner;
		int id;
		/// <summary>
		/// Changes the id without raising Changed.
		/// </summary>
		internal void SetId(int nodeID) {
			id = nodeID;
		}
	}
}
