/*
 * Event-argument classes that carry a node, a column or menu context to handlers and hand the
 * handlers' answers back through settable properties. Each constructor fills in a starting value,
 * such as the column's editor, the default preview text, a row height or an image index. Whatever
 * the handlers leave in the settable properties is what a reader of the object gets back, so a
 * handler that changes nothing leaves the starting value in effect. Read-only members describe the
 * context and settable ones hold the answers. GetSelectImageEventArgs adds a focused flag to the
 * state-image data.
 */
using System;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Menu;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList {
	/// <summary>
	/// RepositoryItem starts as the column's editor; a handler may set another one for this
	/// cell, or null.
	/// </summary>
	public class GetCustomNodeCellEditEventArgs : CellEventArgs {
		RepositoryItem repositoryItem;
		public GetCustomNodeCellEditEventArgs(TreeListColumn column, TreeListNode node, RepositoryItem repositoryItem) : base(column, node) {
			this.repositoryItem = repositoryItem;
		}
		public RepositoryItem RepositoryItem {
			get { return repositoryItem; }
			set { repositoryItem = value; }
		}
	}
	public class GetCustomSummaryValueEventArgs : EventArgs {
		TreeListNodes nodes;
		TreeListColumn column;
		/// <summary>
		/// Stays null until a handler sets it, because the constructor does not fill it.
		/// </summary>
		object customValue;
		public GetCustomSummaryValueEventArgs(TreeListNodes nodes, TreeListColumn column, bool isSummaryFooter) {
			this.nodes = nodes;
			this.column = column;
		}
		public TreeListNodes Nodes { get { return nodes; } }
		public TreeListColumn Column { get { return column; } }
		public object CustomValue {
			get { return customValue; }
			set { customValue = value; }
		}
	}
	public class GetPreviewTextEventArgs : NodeEventArgs {
		string previewText;
		public GetPreviewTextEventArgs(TreeListNode node, string previewText) : base(node) {
			this.previewText = previewText;
		}
		/// <summary>
		/// Only the setter turns null into an empty string, so a handler can clear the text with
		/// null. A null passed to the constructor is returned as given until the setter runs.
		/// </summary>
		public string PreviewText {
			get { return previewText; }
			set { previewText = value == null ? string.Empty : value; }
		}
	}
	/// <summary>
	/// Valid starts true; a handler clears it and may give the ErrorText shown to the user.
	/// </summary>
	public class ValidateNodeEventArgs : NodeEventArgs {
		bool valid;
		string errorText;
		public ValidateNodeEventArgs(TreeListNode node) : base(node) {
			valid = true;
			// Starts empty rather than null, so the text can be read without a null check when no
			// handler sets it.
			errorText = string.Empty;
		}
		public bool Valid {
			get { return valid; }
			set { valid = value; }
		}
		public string ErrorText {
			get { return errorText; }
			set { errorText = value; }
		}
	}
	/// <summary>
	/// A handler may change what the clicked menu item applies, or set Handled to do the work
	/// itself.
	/// </summary>
	public class TreeListMenuItemClickEventArgs : EventArgs {
		TreeListColumn column;
		bool isFooter, handled;
		SummaryItemType summaryType;
		string summaryFormat;
		MenuItem menuItem;
		public TreeListMenuItemClickEventArgs(TreeListColumn column, bool isFooter, SummaryItemType summaryType, string summaryFormat, TreeListMenuType menuType, MenuItem menuItem) {
			this.column = column;
			this.isFooter = isFooter;
			this.summaryType = summaryType;
			this.summaryFormat = summaryFormat;
			this.menuItem = menuItem;
		}
		public TreeListColumn Column { get { return column; } set { column = value; } }
		public bool IsFooter { get { return isFooter; } set { isFooter = value; } }
		public SummaryItemType SummaryType { get { return summaryType; } set { summaryType = value; } }
		public string SummaryFormat { get { return summaryFormat; } set { summaryFormat = value; } }
		/// <summary>
		/// MenuItem is the only member without a setter: the clicked item is context, while the
		/// other members are answers a handler may change.
		/// </summary>
		public MenuItem MenuItem { get { return menuItem; } }
		public bool Handled { get { return handled; } set { handled = value; } }
	}
	public class CalcNodeHeightEventArgs : NodeEventArgs {
		int nodeHeight;
		public CalcNodeHeightEventArgs(TreeListNode node, int nodeHeight) : base(node) {
			this.nodeHeight = nodeHeight;
		}
		/// <summary>
		/// Starts at the height given to the constructor. There is no range check, so whatever a
		/// handler stores, including zero or a negative value, is returned as stored.
		/// </summary>
		public int NodeHeight {
			get { return nodeHeight; }
			set { nodeHeight = value; }
		}
	}
	public class GetStateImageEventArgs : NodeEventArgs {
		int nodeImageIndex;
		public GetStateImageEventArgs(TreeListNode node, int nodeImageIndex) : base(node) {
			this.nodeImageIndex = nodeImageIndex;
		}
		/// <summary>
		/// Passed through unchecked; nothing here compares it with the size of any image list.
		/// </summary>
		public int NodeImageIndex {
			get { return nodeImageIndex; }
			set { nodeImageIndex = value; }
		}
	}
	public class GetSelectImageEventArgs : GetStateImageEventArgs {
		bool focusedNode;
		public GetSelectImageEventArgs(TreeListNode node, int nodeImageIndex, bool focusedNode) : base(node, nodeImageIndex) {
			this.focusedNode = focusedNode;
		}
		/// <summary>
		/// Read-only, so a handler can tell whether the node is the focused one and choose a
		/// different select image for it.
		/// </summary>
		public bool FocusedNode { get { return focusedNode; } }
	}
}
namespace DevExpress.XtraTreeList.Blending {
	/// <summary>
	/// Event data of CheckSerialize; no member is read by the tree list.
	/// </summary>
	public class CheckSerializeEventArgs : System.EventArgs {
	}
}
