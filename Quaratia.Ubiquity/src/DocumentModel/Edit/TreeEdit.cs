using System;

namespace Quaratia.Ubiquity.DocumentModel.Edit
{
	/// <summary>
	/// One change to the sitemap tree, chosen by Type. EditNode is the node the change starts
	/// from: the parent for AddNode, and the node itself for DeleteNode, MoveNode and RenameNode.
	/// Commit records where the node was and its old name, and RollBack puts them back.
	/// </summary>
	public class TreeEdit : DocumentEdit
	{
		private TreeEditType _Type;
		private Node _EditNode;
		private Node _NewNode;
		private Node _TargetNode;
		private int _InsertIndex;
		private string _NewName;
		private Node _OldParentNode;
		private int _OldIndexInParent;
		private string _OldName;

		public TreeEdit(TreeEditType type, Node editNode)
		{
			_Type = type;
			_EditNode = editNode;
		}

		public TreeEditType Type
		{
			get { return _Type; }
		}

		public Node EditNode
		{
			get { return _EditNode; }
		}

		/// <summary>
		/// The node an AddNode edit created; a redo puts the same node back.
		/// </summary>
		public Node NewNode
		{
			get { return _NewNode; }
		}

		public Node TargetNode
		{
			get { return _TargetNode; }
			set { _TargetNode = value; }
		}

		public int InsertIndex
		{
			get { return _InsertIndex; }
			set { _InsertIndex = value; }
		}

		public string NewName
		{
			get { return _NewName; }
			set { _NewName = value; }
		}

		public Node OldParentNode
		{
			get { return _OldParentNode; }
		}

		public int OldIndexInParent
		{
			get { return _OldIndexInParent; }
		}

		public string OldName
		{
			get { return _OldName; }
		}

		private Sitemap Sitemap
		{
			get { return ((DesignDocument) _EditNode.ContainingDocument).Sitemap; }
		}

		public override void Commit()
		{
			switch (_Type)
			{
				case TreeEditType.AddNode:
					// The sitemap gives a new node its page when it is added to the tree.
					if (_NewNode == null)
						_NewNode = _EditNode.InsertChild(_InsertIndex);
					else
						_EditNode.InsertChild(_NewNode, _InsertIndex);
					break;
				case TreeEditType.DeleteNode:
					_OldParentNode = _EditNode.ParentNode;
					_OldIndexInParent = _EditNode.IndexInParent;
					_EditNode.PruneNode();
					break;
				case TreeEditType.MoveNode:
					_OldParentNode = _EditNode.ParentNode;
					_OldIndexInParent = _EditNode.IndexInParent;
					_EditNode.MoveNode(_TargetNode, _InsertIndex);
					break;
				case TreeEditType.RenameNode:
					Page page = Sitemap.GetPage(_EditNode);
					_OldName = page.Name;
					page.Name = _NewName;
					break;
			}

			base.Commit();
		}

		public override void RollBack()
		{
			switch (_Type)
			{
				case TreeEditType.AddNode:
					_NewNode.PruneNode();
					break;
				case TreeEditType.DeleteNode:
					_OldParentNode.InsertChild(_EditNode, _OldIndexInParent);
					break;
				case TreeEditType.MoveNode:
					_EditNode.MoveNode(_OldParentNode, _OldIndexInParent);
					break;
				case TreeEditType.RenameNode:
					Sitemap.GetPage(_EditNode).Name = _OldName;
					break;
			}

			base.RollBack();
		}
	}
}
