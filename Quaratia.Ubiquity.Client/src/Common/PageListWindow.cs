/*
 * Shows a design document's sitemap as an editable tree of page names and turns toolbar clicks,
 * context actions, drag-and-drop and label edits into tree edits. No handler here changes the tree
 * directly: each builds a TreeEdit, subscribes to its Committed and RolledBack events, and raises
 * TreeEdit so a listener can apply it. The view changes only when the edit reports back through
 * those events. _NodeTable maps each sitemap Node to its TreeNode so those callbacks can find the
 * node to move, rename or remove. _CurrentNode names the node the next action works on and must be
 * set first, either by a mouse press or by a toolbar button copying the selection.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Text.RegularExpressions;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Edit;

namespace Quaratia.Ubiquity.Client.Common
{
	public class PageListWindow : System.Windows.Forms.UserControl
	{
		#region Member Variables

		private DesignDocument _Document;
		private System.Windows.Forms.Panel ToolBarPanel;
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.ToolTip ToolbarToolTip;
		private System.Windows.Forms.Panel panel2;
		private System.Windows.Forms.TreeView pageListTreeView;
		private System.Windows.Forms.Button UpButton;
		private System.Windows.Forms.Button DownButton;
		private System.Windows.Forms.Button IndentButton;
		private System.Windows.Forms.Button OutdentButton;
		private System.Windows.Forms.Button AddChildButton;
		private System.Windows.Forms.Button AddSiblingBeforeButton;
		private System.Windows.Forms.Button AddSiblingAfterButton;
		private System.Windows.Forms.Button DeleteButton;

		/// <summary>
		/// Maps each sitemap Node to the TreeNode showing it and is filled by GetTreeNode; removed
		/// entries are set to null rather than taken out of the table.
		/// </summary>
		private Hashtable _NodeTable = new Hashtable();
		/// <summary>
		/// When false, the toolbar is hidden and the drag, drop and mouse-press handlers return at
		/// once.
		/// </summary>
		private bool _Editable = true;
		/// <summary>
		/// Node being dragged; null outside a drag, which makes DragOver refuse drops that did not
		/// start in this tree.
		/// </summary>
		private TreeNode _DragNode = null;
		/// <summary>
		/// Last node painted with _HighlightColor during a drag, kept so its colour can go back to
		/// _BackColor when the pointer moves on or leaves.
		/// </summary>
		private TreeNode _OldOverNode = null;
		private Color _BackColor = Color.FromKnownColor(KnownColor.Window);
		private Color _HighlightColor = Color.FromKnownColor(KnownColor.HotTrack);
		/// <summary>
		/// Target of the add, move and delete actions; set by any mouse press or by a toolbar click
		/// from the selection, and may be null.
		/// </summary>
		private TreeNode _CurrentNode;

		#endregion

		#region Contructors / Dispose

		public PageListWindow()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			// Set the correct imagelists and images for the controls
			pageListTreeView.ImageList = ImageListContainer.PageTreeImageList;
			// Each button's image index picks its icon from the shared toolbar image list, so
			// indices 0 to 7 must follow that list's order.
			pageListTreeView.ImageIndex = 0;

			AddChildButton.ImageList = ImageListContainer.PageTreeToolbarImageList;
			AddChildButton.ImageIndex = 0;

			AddSiblingBeforeButton.ImageList = ImageListContainer.PageTreeToolbarImageList;
			AddSiblingBeforeButton.ImageIndex = 1;

			AddSiblingAfterButton.ImageList = ImageListContainer.PageTreeToolbarImageList;
			AddSiblingAfterButton.ImageIndex = 2;

			UpButton.ImageList = ImageListContainer.PageTreeToolbarImageList;
			UpButton.ImageIndex = 3;

			DownButton.ImageList = ImageListContainer.PageTreeToolbarImageList;
			DownButton.ImageIndex = 4;

			IndentButton.ImageList = ImageListContainer.PageTreeToolbarImageList;
			IndentButton.ImageIndex = 5;

			OutdentButton.ImageList = ImageListContainer.PageTreeToolbarImageList;
			OutdentButton.ImageIndex = 6;

			DeleteButton.ImageList = ImageListContainer.PageTreeToolbarImageList;
			DeleteButton.ImageIndex = 7;

			// set the tool tips
			ToolbarToolTip.SetToolTip(this.AddChildButton, "Add Child");
			ToolbarToolTip.SetToolTip(this.AddSiblingBeforeButton, "Add Sibling Before");
			ToolbarToolTip.SetToolTip(this.AddSiblingAfterButton, "Add Sibling After");
			ToolbarToolTip.SetToolTip(this.UpButton, "Move Up");
			ToolbarToolTip.SetToolTip(this.DownButton, "Move Down");
			ToolbarToolTip.SetToolTip(this.IndentButton, "Indent");
			ToolbarToolTip.SetToolTip(this.OutdentButton, "Outdent");
			ToolbarToolTip.SetToolTip(this.DeleteButton, "Remove");
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			base.Dispose( disposing );
		}

		#endregion

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.pageListTreeView = new System.Windows.Forms.TreeView();
			this.ToolBarPanel = new System.Windows.Forms.Panel();
			this.DeleteButton = new System.Windows.Forms.Button();
			this.OutdentButton = new System.Windows.Forms.Button();
			this.IndentButton = new System.Windows.Forms.Button();
			this.DownButton = new System.Windows.Forms.Button();
			this.UpButton = new System.Windows.Forms.Button();
			this.AddSiblingAfterButton = new System.Windows.Forms.Button();
			this.AddSiblingBeforeButton = new System.Windows.Forms.Button();
			this.AddChildButton = new System.Windows.Forms.Button();
			this.panel1 = new System.Windows.Forms.Panel();
			this.ToolbarToolTip = new System.Windows.Forms.ToolTip(this.components);
			this.panel2 = new System.Windows.Forms.Panel();
			this.ToolBarPanel.SuspendLayout();
			this.panel2.SuspendLayout();
			this.SuspendLayout();
			// 
			// pageListTreeView
			// 
			this.pageListTreeView.AllowDrop = true;
			this.pageListTreeView.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.pageListTreeView.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pageListTreeView.ForeColor = System.Drawing.SystemColors.WindowText;
			this.pageListTreeView.FullRowSelect = true;
			this.pageListTreeView.HideSelection = false;
			this.pageListTreeView.HotTracking = true;
			this.pageListTreeView.ImageIndex = -1;
			this.pageListTreeView.LabelEdit = true;
			this.pageListTreeView.Location = new System.Drawing.Point(0, 8);
			this.pageListTreeView.Name = "pageListTreeView";
			this.pageListTreeView.SelectedImageIndex = -1;
			this.pageListTreeView.Size = new System.Drawing.Size(206, 246);
			this.pageListTreeView.TabIndex = 4;
			this.pageListTreeView.MouseDown += new System.Windows.Forms.MouseEventHandler(this.pageListTreeView_MouseDown);
			this.pageListTreeView.DragOver += new System.Windows.Forms.DragEventHandler(this.pageListTreeView_DragOver);
			this.pageListTreeView.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.pageListTreeView_AfterSelect);
			this.pageListTreeView.AfterLabelEdit += new System.Windows.Forms.NodeLabelEditEventHandler(this.pageListTreeView_AfterLabelEdit);
			this.pageListTreeView.DragEnter += new System.Windows.Forms.DragEventHandler(this.pageListTreeView_DragEnter);
			this.pageListTreeView.ItemDrag += new System.Windows.Forms.ItemDragEventHandler(this.pageListTreeView_ItemDrag);
			this.pageListTreeView.DragLeave += new System.EventHandler(this.pageListTreeView_DragLeave);
			this.pageListTreeView.DragDrop += new System.Windows.Forms.DragEventHandler(this.pageListTreeView_DragDrop);
			// 
			// ToolBarPanel
			// 
			this.ToolBarPanel.Controls.AddRange(new System.Windows.Forms.Control[] {
																					   this.DeleteButton,
																					   this.OutdentButton,
																					   this.IndentButton,
																					   this.DownButton,
																					   this.UpButton,
																					   this.AddSiblingAfterButton,
																					   this.AddSiblingBeforeButton,
																					   this.AddChildButton});
			this.ToolBarPanel.Dock = System.Windows.Forms.DockStyle.Top;
			this.ToolBarPanel.Name = "ToolBarPanel";
			this.ToolBarPanel.Size = new System.Drawing.Size(208, 24);
			this.ToolBarPanel.TabIndex = 5;
			// 
			// DeleteButton
			// 
			this.DeleteButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.DeleteButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.DeleteButton.ForeColor = System.Drawing.SystemColors.Control;
			this.DeleteButton.Location = new System.Drawing.Point(168, 0);
			this.DeleteButton.Name = "DeleteButton";
			this.DeleteButton.Size = new System.Drawing.Size(24, 24);
			this.DeleteButton.TabIndex = 7;
			this.DeleteButton.Click += new System.EventHandler(this.DeleteButton_Click);
			// 
			// OutdentButton
			// 
			this.OutdentButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.OutdentButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.OutdentButton.ForeColor = System.Drawing.SystemColors.Control;
			this.OutdentButton.Location = new System.Drawing.Point(144, 0);
			this.OutdentButton.Name = "OutdentButton";
			this.OutdentButton.Size = new System.Drawing.Size(24, 24);
			this.OutdentButton.TabIndex = 3;
			this.OutdentButton.Click += new System.EventHandler(this.OutdentButton_Click);
			// 
			// IndentButton
			// 
			this.IndentButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.IndentButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.IndentButton.ForeColor = System.Drawing.SystemColors.Control;
			this.IndentButton.Location = new System.Drawing.Point(120, 0);
			this.IndentButton.Name = "IndentButton";
			this.IndentButton.Size = new System.Drawing.Size(24, 24);
			this.IndentButton.TabIndex = 2;
			this.IndentButton.Click += new System.EventHandler(this.IndentButton_Click);
			// 
			// DownButton
			// 
			this.DownButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.DownButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.DownButton.ForeColor = System.Drawing.SystemColors.Control;
			this.DownButton.Location = new System.Drawing.Point(96, 0);
			this.DownButton.Name = "DownButton";
			this.DownButton.Size = new System.Drawing.Size(24, 24);
			this.DownButton.TabIndex = 1;
			this.DownButton.Click += new System.EventHandler(this.DownButton_Click);
			// 
			// UpButton
			// 
			this.UpButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.UpButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.UpButton.ForeColor = System.Drawing.SystemColors.Control;
			this.UpButton.Location = new System.Drawing.Point(72, 0);
			this.UpButton.Name = "UpButton";
			this.UpButton.Size = new System.Drawing.Size(24, 24);
			this.UpButton.TabIndex = 0;
			this.UpButton.Click += new System.EventHandler(this.UpButton_Click);
			// 
			// AddSiblingAfterButton
			// 
			this.AddSiblingAfterButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.AddSiblingAfterButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.AddSiblingAfterButton.ForeColor = System.Drawing.SystemColors.Control;
			this.AddSiblingAfterButton.Location = new System.Drawing.Point(48, 0);
			this.AddSiblingAfterButton.Name = "AddSiblingAfterButton";
			this.AddSiblingAfterButton.Size = new System.Drawing.Size(24, 24);
			this.AddSiblingAfterButton.TabIndex = 6;
			this.AddSiblingAfterButton.Click += new System.EventHandler(this.AddSiblingAfterButton_Click);
			// 
			// AddSiblingBeforeButton
			// 
			this.AddSiblingBeforeButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.AddSiblingBeforeButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.AddSiblingBeforeButton.ForeColor = System.Drawing.SystemColors.Control;
			this.AddSiblingBeforeButton.Location = new System.Drawing.Point(24, 0);
			this.AddSiblingBeforeButton.Name = "AddSiblingBeforeButton";
			this.AddSiblingBeforeButton.Size = new System.Drawing.Size(24, 24);
			this.AddSiblingBeforeButton.TabIndex = 5;
			this.AddSiblingBeforeButton.Click += new System.EventHandler(this.AddSiblingBeforeButton_Click);
			// 
			// AddChildButton
			// 
			this.AddChildButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.AddChildButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.AddChildButton.ForeColor = System.Drawing.SystemColors.Control;
			this.AddChildButton.Name = "AddChildButton";
			this.AddChildButton.Size = new System.Drawing.Size(24, 24);
			this.AddChildButton.TabIndex = 4;
			this.AddChildButton.Click += new System.EventHandler(this.AddChildButton_Click);
			// 
			// panel1
			// 
			this.panel1.BackColor = System.Drawing.SystemColors.Window;
			this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.panel1.ForeColor = System.Drawing.SystemColors.ControlText;
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(206, 8);
			this.panel1.TabIndex = 6;
			// 
			// panel2
			// 
			this.panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.panel2.Controls.AddRange(new System.Windows.Forms.Control[] {
																				 this.pageListTreeView,
																				 this.panel1});
			this.panel2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel2.ForeColor = System.Drawing.SystemColors.ControlText;
			this.panel2.Location = new System.Drawing.Point(0, 24);
			this.panel2.Name = "panel2";
			this.panel2.Size = new System.Drawing.Size(208, 256);
			this.panel2.TabIndex = 7;
			// 
			// PageListWindow
			// 
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.panel2,
																		  this.ToolBarPanel});
			this.Name = "PageListWindow";
			this.Size = new System.Drawing.Size(208, 280);
			this.ToolBarPanel.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion
		
		#region Events

		public event PageSelectEventHandler PageSelect;

		public event System.Windows.Forms.MouseEventHandler ItemRightMouseDown;

		public event DocumentEditEventHandler TreeEdit;

		/// <summary>
		/// With no listener the edit is never applied, so the tree stays as it is.
		/// </summary>
		public void OnTreeEdit( DocumentEditEventArgs e )
		{
			if (TreeEdit != null)
				TreeEdit(this, e);
		}

		#endregion
		
		#region Properties

		public int PageListLeft
		{
			get
			{
				return pageListTreeView.Left + panel2.Left;
			}
		}

		public int PageListTop
		{
			get
			{
				return pageListTreeView.Top + panel2.Top;
			}
		}

		public DesignDocument DesignDocument
		{
			get { return _Document; }

			// Assigning null keeps the current tree contents; only a non-null document triggers a
			// rebuild.
			set
			{
				_Document = value;
				if(_Document != null)
					PopulateTree();
			}
		}

		/// <summary>
		/// Write-only; the same flag hides the toolbar and gates drag, drop and mouse handling.
		/// </summary>
		public bool Editable
		{
			set 
			{ 
				ToolBarPanel.Visible = value;
				_Editable = value;
			}
		}

		#endregion

		/// <summary>
		/// Rebuilds the whole tree from the document, which drops the current selection.
		/// </summary>
		public void Update()
		{
			this.PopulateTree();
		}

		public void PopulateTree()
		{
			Sitemap sitemap = _Document != null ? _Document.Sitemap : null;
			// BeginUpdate and EndUpdate suppress redraws while every node is replaced. The sitemap
			// root itself is never shown: its children become the top-level nodes, and a root
			// without children leaves the tree empty.
			pageListTreeView.BeginUpdate();
			this.pageListTreeView.Nodes.Clear();
			if (_Document != null && sitemap != null && !sitemap.Tree.IsLeafNode)
			{
				Node[] children = sitemap.Tree.Children;
				foreach (Node child in children)
				{
					TreeNode node = GetTreeNode(child);
					AddChildren(node, child);
					pageListTreeView.Nodes.Add(node);
				}
			}
			this.pageListTreeView.ExpandAll();
			this.pageListTreeView.EndUpdate();
		}

		/// <summary>
		/// Searches depth-first through the top-level nodes in order and selects the first node
		/// whose text equals name exactly, case included; if none matches, the selection is left
		/// unchanged.
		/// </summary>
		public void SelectPage(string name)
		{
			TreeNode found = null;
			
			foreach (TreeNode node in this.pageListTreeView.Nodes)
			{
				if(FindAndSelectNode(node, name, out found))
					break;
			}

			if (found != null)
			{
				this.pageListTreeView.SelectedNode = found;
				pageListTreeView.Invalidate();
			}
		}

		/// <summary>
		/// Same search as SelectPage, but it compares each node's page unique identifier, as a
		/// string, with id.
		/// </summary>
		public void SelectPageByID(string id)
		{
			TreeNode found = null;
			
			foreach (TreeNode node in this.pageListTreeView.Nodes)
			{
				if(FindAndSelectNodeByID(node, id, out found))
					break;
			}

			if (found != null)
			{
				this.pageListTreeView.SelectedNode = found;
				pageListTreeView.Invalidate();
			}
		}

		/// <summary>
		/// Pre-order recursion: tests this node, then each child subtree in turn, stopping at the
		/// first hit; foundNode is null whenever false is returned. Needs _Document set, since each
		/// page is looked up through its sitemap.
		/// </summary>
		public bool FindAndSelectNodeByID( TreeNode toNode, string id, out TreeNode foundNode )
		{
			Node n = (Node)toNode.Tag;
			string idCompare = _Document.Sitemap.GetPage(n).UniqueIdentifier.ToString();
			if (idCompare.Equals(id))
			{
				foundNode = toNode;
				return true;
			}
			else
			{
				foreach (TreeNode child in toNode.Nodes)
				{
					if (FindAndSelectNodeByID(child, id, out foundNode))
						return true;
				}
				foundNode = null;
				return false;
			}
		}
		public bool FindAndSelectNode( TreeNode toNode, string name, out TreeNode foundNode )
		{
			if (toNode.Text.Equals(name))
			{
				foundNode = toNode;
				return true;
			} 
			else 
			{
				foreach (TreeNode child in toNode.Nodes)
				{
					if (FindAndSelectNode(child, name, out foundNode))
						return true;
				}
				foundNode = null;
				return false;
			}
		}

		/// <summary>
		/// Mirrors every descendant of from under toNode, registering each one in _NodeTable
		/// through GetTreeNode.
		/// </summary>
		private void AddChildren(TreeNode toNode, Node from)
		{
			if (!from.IsLeafNode)
			{
				Node[] children = from.Children;
				foreach (Node child in children)
				{
					TreeNode node = GetTreeNode(child);
					toNode.Nodes.Add(node);
					AddChildren(node, child);
				}
			}
		}

		#region Page Selection

		/// <summary>
		/// The Tag set in GetTreeNode carries the sitemap Node used to find the selected page.
		/// </summary>
		private void pageListTreeView_AfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
		{
			TreeNode node = e.Node;
			Node n = (Node)node.Tag;
			if (PageSelect != null)
				PageSelect(this, new PageSelectEventArgs(_Document.Sitemap.GetPage(n)));
		}

		#endregion

		#region Drag and Drop

		/// <summary>
		/// Only left-button drags start a move; the node text is the drag payload, but the drop
		/// handler works from _DragNode instead.
		/// </summary>
		private void pageListTreeView_ItemDrag(object sender, System.Windows.Forms.ItemDragEventArgs e)
		{
			if(!_Editable)
				return;

			if (e.Button == MouseButtons.Left)
			{
				_DragNode = (TreeNode) e.Item;		
				this.DoDragDrop(_DragNode.Text, DragDropEffects.Move);
			}
		}

		private void pageListTreeView_DragDrop(object sender, System.Windows.Forms.DragEventArgs e)
		{
			if(!_Editable)
				return;

			// Drag coordinates arrive in screen space, so they are converted to tree client space
			// before hit-testing.
			TreeNode OverNode = this.pageListTreeView.GetNodeAt(this.pageListTreeView.PointToClient(new Point(e.X, e.Y)));
			if (OverNode != null)
			{
				// Index 0 makes the dropped page the first child of the node under the pointer.
				MoveNode(_DragNode, OverNode, 0);
				OverNode.BackColor = _BackColor;
			}
			// Clearing the drag state makes later DragOver calls refuse drops until a new drag
			// starts.
			_DragNode = null;
			_OldOverNode = null;
		}

		private void pageListTreeView_DragEnter(object sender, System.Windows.Forms.DragEventArgs e)
		{
			if(!_Editable)
				return;

			e.Effect = DragDropEffects.Move;
		}

		private void pageListTreeView_DragOver(object sender, System.Windows.Forms.DragEventArgs e)
		{
			if(!_Editable)
				return;

			if (_DragNode == null)
				e.Effect = DragDropEffects.None;
			else
			{
				TreeNode OverNode = this.pageListTreeView.GetNodeAt(this.pageListTreeView.PointToClient(new Point(e.X, e.Y)));
				if (OverNode == null)
				{
					if (_OldOverNode != null)
						_OldOverNode.BackColor = _BackColor;
				}
				else
				{
					// Dropping onto the dragged node itself or any of its descendants is refused,
					// since that would make a node its own ancestor.
					if (IsChildOf(OverNode, _DragNode))
						e.Effect = DragDropEffects.None;
					else
					{
						e.Effect = DragDropEffects.Move;
						OverNode.BackColor = _HighlightColor;
					}
					// The old highlight is cleared only when the pointer has moved to a different
					// node, so hovering keeps the current node lit.
					if ((_OldOverNode != null) && (OverNode != _OldOverNode))
						_OldOverNode.BackColor = _BackColor;
				}
				_OldOverNode = OverNode;
			}
		}

		/// <summary>
		/// True when child is parent or lies anywhere below it, walking the Parent chain up to the
		/// top level. For A &gt; B &gt; C, IsChildOf(C, A) is true and IsChildOf(A, C) is false.
		/// </summary>
		private bool IsChildOf( TreeNode child, TreeNode parent )
		{
            if (child.Equals(parent))
				return true;
			else 
			{
				for (TreeNode c = child.Parent; c != null; c = c.Parent)
					if (c.Equals(parent))
						return true;
			}
			return false;
		}

		private void pageListTreeView_DragLeave(object sender, System.EventArgs e)
		{
			if(!_Editable)
				return;

			if (_OldOverNode != null)
				_OldOverNode.BackColor = _BackColor;
		}

		#endregion

		private void pageListTreeView_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			if(!_Editable)
				return;

			// The mouse-event point is already in tree client coordinates. Any button press sets
			// _CurrentNode, to null on empty space, but only a right press on a node raises
			// ItemRightMouseDown.
			_CurrentNode = this.pageListTreeView.GetNodeAt(new Point(e.X, e.Y));
			if (e.Button == MouseButtons.Right && _CurrentNode != null && ItemRightMouseDown != null)
				ItemRightMouseDown(sender, e);
		}

		/// <summary>
		/// Appends the new page after all existing children of _CurrentNode.
		/// </summary>
		public void AddChild()
		{
			if (_CurrentNode != null)
				AddNode(_CurrentNode, _CurrentNode.Nodes.Count);
		}

		/// <summary>
		/// Inserting at the current index puts the new page in its place and pushes it one down;
		/// top-level nodes have no Parent, so nothing happens for them.
		/// </summary>
		public void AddSiblingBefore()
		{
			if (_CurrentNode != null)
			{
				TreeNode parent = _CurrentNode.Parent;
				if (parent != null)
					AddNode(parent, _CurrentNode.Index);
			} 
		}

		/// <summary>
		/// Like AddSiblingBefore, but one index further, so the new page follows the current one;
		/// also does nothing at the top level.
		/// </summary>
		public void AddSiblingAfter()
		{
			if (_CurrentNode != null)
			{
				TreeNode parent = _CurrentNode.Parent;
				if (parent != null)
					AddNode(parent, _CurrentNode.Index + 1);
			} 
		}

		/// <summary>
		/// Siblings A, B, C with C current: previous B is at 1, and Edit_Committed removes C then
		/// inserts at 1, giving A, C, B. A top-level node passes a null parent, which MoveNode maps
		/// to the sitemap root.
		/// </summary>
		public void MoveItemUp()
		{
			if (_CurrentNode != null)
			{
				TreeNode previous = _CurrentNode.PrevNode;
				if (previous != null)
					MoveNode(_CurrentNode, _CurrentNode.Parent, previous.Index);
			}
		}

		/// <summary>
		/// Siblings A, B, C with A current: next B is at 1; once A is removed B sits at 0, so
		/// inserting at 1 gives B, A, C. Nothing happens for the last sibling.
		/// </summary>
		public void MoveItemDown()
		{
			if (_CurrentNode != null)
			{
				TreeNode next = _CurrentNode.NextNode;
				if (next != null)
					MoveNode(_CurrentNode, _CurrentNode.Parent, next.Index);
			}
		}

		/// <summary>
		/// Makes the node the last child of its previous sibling, so a first child cannot be
		/// indented.
		/// </summary>
		public void MoveItemIndent()
		{
			if (_CurrentNode != null)
			{
				TreeNode previous = _CurrentNode.PrevNode;
				if (previous != null)
					MoveNode(_CurrentNode, previous, previous.Nodes.Count);
			}
		}

		/// <summary>
		/// Places the node right after its parent among the grandparent's children. A grandparent
		/// TreeNode is required, so children of top-level nodes cannot be outdented to the top
		/// level.
		/// </summary>
		public void MoveItemOutdent()
		{
			if (_CurrentNode != null)
			{
				TreeNode parent = _CurrentNode.Parent;
				if (parent != null)
				{
					TreeNode grand = parent.Parent;
					if (grand != null)
						MoveNode(_CurrentNode, grand, parent.Index + 1);
				}
			}
		}

		/// <summary>
		/// Each toolbar button first takes the selection as _CurrentNode, so toolbar actions work
		/// on the selected node while context actions use the node under the last mouse press.
		/// </summary>
		private void DeleteButton_Click(object sender, System.EventArgs e)
		{
			this._CurrentNode = this.pageListTreeView.SelectedNode;
			DeleteNode();
		}

		private void AddChildButton_Click(object sender, System.EventArgs e)
		{
			this._CurrentNode = this.pageListTreeView.SelectedNode;
			AddChild();
		}

		private void AddSiblingBeforeButton_Click(object sender, System.EventArgs e)
		{
			this._CurrentNode = this.pageListTreeView.SelectedNode;
			AddSiblingBefore();
		}

		private void AddSiblingAfterButton_Click(object sender, System.EventArgs e)
		{
			this._CurrentNode = this.pageListTreeView.SelectedNode;
			AddSiblingAfter();
		}

		private void UpButton_Click(object sender, System.EventArgs e)
		{
			this._CurrentNode = this.pageListTreeView.SelectedNode;
			MoveItemUp();
		}

		private void DownButton_Click(object sender, System.EventArgs e)
		{
			this._CurrentNode = this.pageListTreeView.SelectedNode;
			MoveItemDown();
		}

		private void IndentButton_Click(object sender, System.EventArgs e)
		{
			this._CurrentNode = this.pageListTreeView.SelectedNode;
			MoveItemIndent();
		}

		private void OutdentButton_Click(object sender, System.EventArgs e)
		{
			this._CurrentNode = this.pageListTreeView.SelectedNode;
			MoveItemOutdent();
		}

		/// <summary>
		/// The moved Node comes from _CurrentNode's Tag; node is only expanded and reselected
		/// afterwards. A null parent stands for the hidden sitemap root.
		/// </summary>
		private void MoveNode( TreeNode node, TreeNode parent, int index )
		{
			// Create an edit for the move
			TreeEdit edit = GetTreeEdit(TreeEditType.MoveNode, (Node)_CurrentNode.Tag);
			edit.TargetNode = parent != null ? (Node)parent.Tag : _Document.Sitemap.Tree;
			edit.InsertIndex = index;
				
			// Commit it
			this.OnTreeEdit(new DocumentEditEventArgs(edit));
			node.ExpandAll();
			pageListTreeView.SelectedNode = node;
		}

		public void DeleteNode()
		{
			// The first top-level page of the sitemap can never be deleted; for any other node a
			// delete edit is submitted.
			if (_CurrentNode != null && !((Node)_CurrentNode.Tag).Equals(_Document.Sitemap.Tree.Children[0]))
			{
				// Create an edit for the deletion
				TreeEdit edit = GetTreeEdit(TreeEditType.DeleteNode, (Node)_CurrentNode.Tag);

				// Commit it
				this.OnTreeEdit(new DocumentEditEventArgs(edit));
			}
		}

		/// <summary>
		/// The edit names only the parent Node; the new Node becomes known later, as edit.NewNode
		/// in the Committed callback.
		/// </summary>
		private void AddNode( TreeNode parent, int index )
		{
			// Create an edit for the insert
			TreeEdit edit = GetTreeEdit(TreeEditType.AddNode, (Node)parent.Tag);
			edit.InsertIndex = index;
				
			// Commit it
			this.OnTreeEdit(new DocumentEditEventArgs(edit));
			parent.ExpandAll();
		}

		private void pageListTreeView_AfterLabelEdit(object sender, System.Windows.Forms.NodeLabelEditEventArgs e)
		{
			// A null label means the edit was cancelled, and an empty label is refused by setting
			// CancelEdit. In both cases the old text stays.
			if (e.Label != null && e.Label.Length > 0)
			{
				// A duplicate name is refused before the format check; either refusal sets
				// CancelEdit so the old text stays. On success the typed label remains and the
				// committed rename sets the same text again.
				if (!_Document.Sitemap.PageExists(e.Label))
				{
					if (!IsValidPageName(e.Label))
					{
						MessageBox.Show("Page names can only contain spaces, underscores and alpha-numeric characters.");
						e.CancelEdit = true;
					}
					else
					{
						// Create an edit for the rename
						TreeEdit edit = GetTreeEdit(TreeEditType.RenameNode, (Node)e.Node.Tag);
						edit.NewName = e.Label;
				

						// Commit it
						this.OnTreeEdit(new DocumentEditEventArgs(edit));
					}
				}
				else
				{
					MessageBox.Show("A page named " + e.Label + " already exists.");
					e.CancelEdit = true;
				}
			}
			else if (e.Label != null)
				e.CancelEdit = true;
		}

		/// <summary>
		/// Match starts at position 0, since the pattern may match empty text, and greedily takes
		/// the run of allowed characters there; the name passes only if that run spans it. "My
		/// Page_2" gives 9 of 9 and passes; "a-b" stops after "a", 1 of 3, and fails.
		/// </summary>
		private bool IsValidPageName( string newName )
		{
			// Check to make sure it follows the standard naming convention

			// Create the rule
			Regex testPageNameRE = new Regex(@"[ a-zA-Z_0-9]*", RegexOptions.IgnoreCase|RegexOptions.Compiled|RegexOptions.Singleline);
			Match m = testPageNameRE.Match(newName);

			return m.Length == newName.Length;
		}

		#region TreeNode Object Mapping

		/// <summary>
		/// Labels the node with its page name, tags it with the Node for reverse lookup, and
		/// replaces any earlier table entry for the same Node.
		/// </summary>
		private TreeNode GetTreeNode(Node n)
		{
			TreeNode node = new TreeNode(_Document.Sitemap.GetPage(n).Name);
			node.Tag = n;
			_NodeTable[n] = node;
			return node;
		}

		private void RemoveTreeNode(Node n)
		{
			_NodeTable[n] = null;
		}

		/// <summary>
		/// The sitemap root is not shown; its children are the tree's top-level nodes.
		/// </summary>
		private TreeNodeCollection GetChildNodes(Node n)
		{
			if (n.Equals(_Document.Sitemap.Tree))
				return pageListTreeView.Nodes;
			return ((TreeNode)_NodeTable[n]).Nodes;
		}

		#endregion

		#region Edit Object Mapping

		private TreeEdit GetTreeEdit(TreeEditType t, Node editNode)
		{
			TreeEdit edit = new TreeEdit(t, editNode);
			edit.Committed += new EventHandler(Edit_Committed);
			edit.RolledBack += new EventHandler(Edit_RolledBack);
			return edit;
		}

		/// <summary>
		/// Updates the tree only after the edit is applied, so the view never runs ahead of the
		/// document. Each case looks nodes up through _NodeTable, so every Node named by the edit,
		/// other than the sitemap root, must already have a TreeNode there.
		/// </summary>
		private void Edit_Committed(object sender, EventArgs e)
		{
			TreeEdit edit = (TreeEdit) sender;
			switch (edit.Type)	
			{
				// Removing the TreeNode takes its whole subtree with it, but only the deleted
				// Node's own table entry is cleared.
				case TreeEditType.DeleteNode:
					((TreeNode)_NodeTable[edit.EditNode]).Remove();
					RemoveTreeNode(edit.EditNode);
					break;
				// The name must be set before GetTreeNode reads it for the label. The new node
				// goes into the parent's TreeNode, looked up through EditNode.
				case TreeEditType.AddNode:
					// Get the new PageInfo
					Page p = _Document.Sitemap.GetPage(edit.NewNode);

					// If they didn't set the name, the UI will set the name for them
					if (p.Name == null || p.Name.Length == 0)
						p.Name = _Document.Sitemap.GetUniquePageName();


					// Build a new TreeNode for the new node
					TreeNode aNode = GetTreeNode(edit.NewNode);
					
					// Add the node
					((TreeNode)_NodeTable[edit.EditNode]).Nodes.Insert(edit.InsertIndex, aNode);
					break;
				// Removing before inserting means InsertIndex counts positions with the moved node
				// already taken out, as traced in MoveItemDown. The same TreeNode is reinserted,
				// so its subtree moves with it.
				case TreeEditType.MoveNode:
					((TreeNode)_NodeTable[edit.EditNode]).Remove();
					GetChildNodes(edit.TargetNode).Insert(edit.InsertIndex, (TreeNode)_NodeTable[edit.EditNode]);
					break;
				case TreeEditType.RenameNode:
					((TreeNode)_NodeTable[edit.EditNode]).Text = edit.NewName;
					break;
			}
		}

		private void Edit_RolledBack(object sender, EventArgs e)
		{
			TreeEdit edit = (TreeEdit) sender;
			switch (edit.Type)	
			{
				// The removed TreeNode was not kept, so the subtree is rebuilt from the document
				// and put back at its recorded parent and index.
				case TreeEditType.DeleteNode:
					TreeNode aNode = GetTreeNode(edit.EditNode);
					AddChildren(aNode, edit.EditNode);
					GetChildNodes(edit.OldParentNode).Insert(edit.OldIndexInParent, aNode);
					aNode.ExpandAll();
					break;
				case TreeEditType.AddNode:
					((TreeNode)_NodeTable[edit.NewNode]).Remove();
					RemoveTreeNode(edit.NewNode);
					break;
				// Returns the same TreeNode to its recorded parent and position.
				case TreeEditType.MoveNode:
					((TreeNode)_NodeTable[edit.EditNode]).Remove();
					GetChildNodes(edit.OldParentNode).Insert(edit.OldIndexInParent, (TreeNode)_NodeTable[edit.EditNode]);
					break;
				case TreeEditType.RenameNode:
					((TreeNode)_NodeTable[edit.EditNode]).Text = edit.OldName;
					break;
			}
		}

		#endregion

	}
}
