/*
 * Provides the toolbox tab that edits the targets of the link belonging to the selected diagram
 * object. It registers five named button commands and two context menus built from them.
 * Right-clicks on the editor's list view show one of those menus at the click point, and each
 * command forwards to a LinkEditor method. When the client's inner object changes, the editor is
 * given that object's editing link and is enabled only if the link is not null.
 */
using System;
using System.Windows.Forms;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.Component.Commands;
using Quaratia.Ubiquity.DocumentModel;
using MenuItem = Quaratia.Ubiquity.Component.MenuItem;
using ContextMenu = Quaratia.Ubiquity.Component.ContextMenu;


namespace Quaratia.Ubiquity.Client.ToolBoxes
{
	public class LinkEditToolbox: ToolBoxBase
	{		
		/// <summary>
		/// Created with the field, so it exists before the constructor runs and before any command
		/// handler can reach it.
		/// </summary>
		LinkEditor _LinkEditor = new LinkEditor();
		
		public LinkEditToolbox() : base()
		{
			ImageIndex = (short) WidgetGalleryTabs.Links;
			_LinkEditor.Dock = DockStyle.Fill;			
			
			_LinkEditor.ListViewRightMouseDown += new MouseEventHandler(LinkEditor_ListViewRightMouseDown);
			_LinkEditor.ListViewItemRightMouseDown += new MouseEventHandler(LinkEditor_ListViewItemRightMouseDown);
			Controls.Add(_LinkEditor);

			// The commands must be registered before the menus, because InitializeContextMenus
			// looks them up by name.
			this.InitializeCommands();
			this.InitializeContextMenus();
		}

		private void InitializeCommands()
		{
		    // The names, handlers and command infos are matched by index, so adding a command
		    // means adding an entry at the same position in all three arrays.
		    string[] commandNames = {"AddTarget", "TargetUp", "TargetDown", "DeleteTarget", "EditTarget"};
			
			EventHandler[] valueChangedHanders = {
			                                         new EventHandler(this.Target_Add),
			                                         new EventHandler(this.Target_Up),
			                                         new EventHandler(this.Target_Down),
			                                         new EventHandler(this.Target_Delete),
			                                         new EventHandler(this.Target_Edit)
			                                     };

			CommandInfo[] commandInfos = {
			                                 new ButtonCommandInfo(), 
			                                 new ButtonCommandInfo(), 
			                                 new ButtonCommandInfo(), 
			                                 new ButtonCommandInfo(),
			                                 new ButtonCommandInfo()
			                             };
			
			// The loop is bounded by the handler count, so commandInfos must be at least as long
			// as valueChangedHanders.
			for(int i = 0;i < valueChangedHanders.Length;i++)
				commandInfos[i].ValueChanged += valueChangedHanders[i];
			
			Resources.AddCommands( Command.CreateCommands( commandNames, commandInfos ) );
		}

		private void InitializeContextMenus()
		{
			
			// LinkMenu
			MenuItem menuItemTargetAdd = new MenuItem("&Add", 
				this.Resources.GetCommandFromName("AddTarget"), ImageListContainer.LinkEditorMenuImageList, (int) LinkEditorMenuImages.Add);

            MenuItem[] linkMenuItems = { menuItemTargetAdd };
			
			// The menu names "Link Menu" and "Target Menu" are the keys the right-click handlers
			// pass to Client.ShowContextMenu, so they must stay identical.
			ContextMenu linkMenu = new ContextMenu("Link Menu", linkMenuItems );

			this.Resources.AddContextMenu(linkMenu);

			// TargetMenu
			MenuItem menuItemTargetUp = new MenuItem("Move &Up", 
				this.Resources.GetCommandFromName("TargetUp"), ImageListContainer.LinkEditorMenuImageList, (int) LinkEditorMenuImages.MoveUp);
			MenuItem menuItemTargetDown = new MenuItem("Move &Down", 
				this.Resources.GetCommandFromName("TargetDown"), ImageListContainer.LinkEditorMenuImageList, (int) LinkEditorMenuImages.MoveDown);
			MenuItem menuItemTargetDelete = new MenuItem("Dele&te", 
				this.Resources.GetCommandFromName("DeleteTarget"), ImageListContainer.LinkEditorMenuImageList, (int) LinkEditorMenuImages.Delete);
			MenuItem menuItemTargetEdit = new MenuItem("&Edit", 
				this.Resources.GetCommandFromName("EditTarget"), ImageListContainer.LinkEditorMenuImageList, (int) LinkEditorMenuImages.Edit);
            MenuItem[] targetMenuItems = { menuItemTargetUp, menuItemTargetDown, menuItemTargetDelete, menuItemTargetEdit };
			
			ContextMenu targetMenu = new ContextMenu("Target Menu", targetMenuItems );

			this.Resources.AddContextMenu(targetMenu);
		}

		protected override void OnClientBound(EventArgs e)
		{
			Client.InnerObjectChanged += new EventHandler(Client_InnerObjectChanged);	
			base.OnClientBound (e);
		}

		public override string Caption
		{
			get { return "Links"; }
		}

		/// <summary>
		/// IsInstanceOfType is false for null, so a null inner object takes the else branch. A
		/// DiagramObject whose GetEditingLink returns null also ends with a disabled editor.
		/// </summary>
		private void Client_InnerObjectChanged(object sender, EventArgs e)
		{
			if (typeof (DiagramObject).IsInstanceOfType(Client.InnerObject))
			{
				Link link = ((DiagramObject) Client.InnerObject).GetEditingLink();
				this._LinkEditor.CurrentLink = link;
			}
			else
				this._LinkEditor.CurrentLink = null;

			if (this._LinkEditor.CurrentLink == null)
				this._LinkEditor.Enabled = false;
			else
				this._LinkEditor.Enabled = true;
		}

		/// <summary>
		/// The mouse position is relative to the list view, so the list view's left and top offsets
		/// are added to get toolbox coordinates before PointToScreen. For example, a click at
		/// (10,5) with the list at left 4, top 30 gives (14,35).
		/// </summary>
		private void LinkEditor_ListViewRightMouseDown( object sender, MouseEventArgs e ) 
		{
			Client.ShowContextMenu( this, "Link Menu",
				PointToScreen(new System.Drawing.Point(e.X + this._LinkEditor.TargetListViewLeft, e.Y + this._LinkEditor.TargetListViewTop)) );
		}

		/// <summary>
		/// Same coordinate conversion as above; a right-click on an item opens the target menu
		/// instead of the link menu.
		/// </summary>
		private void LinkEditor_ListViewItemRightMouseDown( object sender, MouseEventArgs e )
		{
			Client.ShowContextMenu( this, "Target Menu",
				PointToScreen(new System.Drawing.Point(e.X + this._LinkEditor.TargetListViewLeft, e.Y + this._LinkEditor.TargetListViewTop)) );
		}

		private void Target_Add( object sender, EventArgs e ) 
		{
			this._LinkEditor.AddTarget();
		}

		private void Target_Up( object sender, EventArgs e ) 
		{
			this._LinkEditor.MoveTargetUp();
		}

		private void Target_Down( object sender, EventArgs e ) 
		{
			this._LinkEditor.MoveTargetDown();
		}

		private void Target_Delete( object sender, EventArgs e ) 
		{
			this._LinkEditor.RemoveTarget();
		}

		private void Target_Edit( object sender, EventArgs e ) 
		{
			this._LinkEditor.EditTarget();
		}
	}
}
