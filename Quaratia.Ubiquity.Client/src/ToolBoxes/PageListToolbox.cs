/*
 * Hosts a PageListWindow tree of the document's pages and turns eight named button commands into
 * calls on that window: add child or sibling, move up, down, indent or outdent, and delete. The
 * commands appear in a "Page Tree" context menu with Add and Move submenus plus Delete, shown on a
 * right click in the tree. Once a client is bound, a document change reloads the tree and selects
 * the root page. Selecting a page clears the editors and makes that page the outer object. Each
 * tree edit is committed and recorded with the client as an undo point.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Text;
using System.Windows.Forms;

using Quaratia.Win32Wrapper;

using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.Component.Commands;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Edit;

using Menu = Quaratia.Ubiquity.Component.Menu;
using MenuItem = Quaratia.Ubiquity.Component.MenuItem;
using ContextMenu = Quaratia.Ubiquity.Component.ContextMenu;

namespace Quaratia.Ubiquity.Client.ToolBoxes
{
	/// <summary>
	/// This is a ToolBox to display the list of pages
	/// </summary>
	public class PageListToolbox : Quaratia.Ubiquity.Component.ToolBoxBase
	{
		/// <summary>
		/// The three move arrays are read together by index, so they must keep the same length and
		/// order: for example index 2 pairs "&amp;Indent" with the command "ItemIndent" and icon 5
		/// in PageTreeMenuImageList.
		/// </summary>
		private static string[] _MOVE_MENU_ITEM_NAMES = new string[] {"&Up", "&Down", "&Indent", "&Outdent"};
		private static string[] _MOVE_MENU_ITEM_COMMAND_NAMES = new string[] {"ItemUp", "ItemDown", "ItemIndent", "ItemOutdent"};
		private static int[] _MOVE_MENU_ITEM_ICON_INDICES = new int[] {3, 4, 5, 6};

		/// <summary>
		/// Parallel in the same way as the move arrays, using icons 0 to 2; Delete is not in these
		/// arrays and gets icon 7 in InitializeContextMenus.
		/// </summary>
		private static string[] _ADD_MENU_ITEM_NAMES = new string[] {"&Child", "Sibling &Before", "Sibling &After"};
		private static string[] _ADD_MENU_ITEM_COMMAND_NAMES = new string[] {"AddChild", "AddSiblingBefore", "AddSiblingAfter"};
		private static int[] _ADD_MENU_ITEM_ICON_INDICES = new int[] {0, 1, 2};

		/// <summary>
		/// The only page tree view; every command handler below delegates to it.
		/// </summary>
		private PageListWindow _PageListWindow;

		public PageListToolbox()
		{
			this.ImageIndex = 1;

			_PageListWindow = new PageListWindow();
			_PageListWindow.Dock = DockStyle.Fill;
			_PageListWindow.PageSelect+=new PageSelectEventHandler(PageListWindow_PageSelect);
			_PageListWindow.ItemRightMouseDown+=new MouseEventHandler(PageListWindow_ItemRightMouseDown);
			_PageListWindow.TreeEdit+=new DocumentEditEventHandler(PageListWindow_TreeEdit);

			Controls.AddRange(new Control[] { _PageListWindow});

			// Commands must be registered first, because the menus look them up by name in
			// Resources.
			InitializeCommands();
			InitializeContextMenus();
		}

		private void InitializeCommands()
		{
			// Create the commands
			string[] moveCommandNames = new string[] {"ItemUp", "ItemDown", "ItemIndent", "ItemOutdent"};

			// Handlers are matched to moveCommandNames by position, so reordering one array binds
			// a name to a different action. These names must also match
			// _MOVE_MENU_ITEM_COMMAND_NAMES, or the Move menu will not find them.
			EventHandler[] moveCommandHandlers = new EventHandler[]{
																			 new EventHandler(Item_Up),
																			 new EventHandler(Item_Down),
																			 new EventHandler(Item_Indent),
																			 new EventHandler(Item_Outdent) };
			CommandInfo[] moveCommandInfos = new CommandInfo[]{
																	   new ButtonCommandInfo(),
																	   new ButtonCommandInfo(),
																	   new ButtonCommandInfo(),
																	   new ButtonCommandInfo()
																   };

			// Subscribing to each ButtonCommandInfo's ValueChanged is the only way a command
			// reaches its handler in this class.
			for (int i = 0; i < moveCommandHandlers.Length; i ++)
				moveCommandInfos[i].ValueChanged+=moveCommandHandlers[i];
			
			Resources.AddCommands(Command.CreateCommands(moveCommandNames, moveCommandInfos));

			// "DeleteItem" is not in the Add menu arrays; it is attached to its own menu item by
			// name.
			string[] commandNames = new string[] {"AddChild", "AddSiblingBefore", "AddSiblingAfter", "DeleteItem"};

			EventHandler[] commandHandlers = new EventHandler[]{ 
																   new EventHandler(Item_AddChild),
																   new EventHandler(Item_AddSiblingBefore),
																   new EventHandler(Item_AddSiblingAfter),
																   new EventHandler(Item_Delete)
															   };
			CommandInfo[] commandInfo = new CommandInfo[]{
															 new ButtonCommandInfo(),
															 new ButtonCommandInfo(),
															 new ButtonCommandInfo(),
															 new ButtonCommandInfo()
														 };

			for (int i = 0; i < commandHandlers.Length; i ++)
				commandInfo[i].ValueChanged+=commandHandlers[i];	  
			
			Resources.AddCommands(Command.CreateCommands(commandNames, commandInfo));		
		}

		private void InitializeContextMenus()
		{
			// Create the menus
			Menu moveMenu = Menu.CreateMenu("&Move", _MOVE_MENU_ITEM_NAMES, Resources.Commands, _MOVE_MENU_ITEM_COMMAND_NAMES, ImageListContainer.PageTreeMenuImageList, _MOVE_MENU_ITEM_ICON_INDICES);
			Resources.AddMenu(moveMenu);
			moveMenu.ShowInMainMenu = false;

			Menu insertMenu = Menu.CreateMenu("&Add", _ADD_MENU_ITEM_NAMES, Resources.Commands, _ADD_MENU_ITEM_COMMAND_NAMES, ImageListContainer.PageTreeMenuImageList, _ADD_MENU_ITEM_ICON_INDICES);
			Resources.AddMenu(insertMenu);
			insertMenu.ShowInMainMenu = false;

			MenuItem deleteMenuItem = new MenuItem("&Delete", Resources.GetCommandFromName("DeleteItem"), ImageListContainer.PageTreeMenuImageList, 7);

			MenuItem[] menuItems = new MenuItem[] {insertMenu, moveMenu, deleteMenuItem};

			// "Page Tree" is the key that PageListWindow_ItemRightMouseDown passes to
			// ShowContextMenu, so both strings must stay identical.
			ContextMenu ctxMenu = new ContextMenu("Page Tree", menuItems);
			Resources.AddContextMenu(ctxMenu);
		}

		private void Item_Delete(object sender, EventArgs e)
		{
			_PageListWindow.DeleteNode();
		}

		private void Item_AddChild(object sender, EventArgs e)
		{
			_PageListWindow.AddChild();
		}

		private void Item_AddSiblingBefore(object sender, EventArgs e)
		{
			_PageListWindow.AddSiblingBefore();
		}

		private void Item_AddSiblingAfter(object sender, EventArgs e)
		{
			_PageListWindow.AddSiblingAfter();
		}

		private void Item_Up(object sender, EventArgs e)
		{
			_PageListWindow.MoveItemUp();
		}

		private void Item_Down(object sender, EventArgs e)
		{
			_PageListWindow.MoveItemDown();
		}

		private void Item_Indent(object sender, EventArgs e)
		{
			_PageListWindow.MoveItemIndent();
		}

		private void Item_Outdent(object sender, EventArgs e)
		{
			_PageListWindow.MoveItemOutdent();
		}

		private void PageListWindow_PageSelect(object sender, Common.PageSelectEventArgs e)
		{
			// Called whenever a new page is selected
			this.Client.ClearEditors();
			// The current editors are cleared before the new page becomes the outer object.
			this.Client.SetOuterObject(e.SelectedPage);
		}

		/// <summary>
		/// The mouse position is relative to the inner list, so it is offset by the list's position
		/// inside the window before PointToScreen. For example, a click at (10, 5) with the list at
		/// (0, 24) becomes (10, 29) in toolbox coordinates.
		/// </summary>
		private void PageListWindow_ItemRightMouseDown(object sender, MouseEventArgs e)
		{
			// Show the context menu
			Client.ShowContextMenu(this, "Page Tree", this.PointToScreen(new Point(e.X + _PageListWindow.PageListLeft, e.Y + _PageListWindow.PageListTop)));
		}

		private void PageListWindow_TreeEdit(object sender, DocumentEditEventArgs e)
		{
			// The edit is committed first, so it is applied before it is handed to the client as
			// an undo point.
			TreeEdit edit = (TreeEdit)e.Edit;
			edit.Commit();
			Client.SetUndoPoint(this, edit);
		}

		// Overridden method
		override protected void OnClientBound(EventArgs e)
		{
			// These handlers are attached each time a client is bound.
			this.Client.DocumentChanged+=new EventHandler(Client_DocumentChanged);
			this.Client.OuterObjectChanged+=new EventHandler(Client_OuterObjectChanged);

			// Set the design document
			_PageListWindow.DesignDocument = this.Client.Document;

			base.OnClientBound(e);
		}

		public override string Caption
		{
			get {return "Sitemap";}
		}

		public void Client_DocumentChanged(object sender, EventArgs e)
		{
			// Set the document
			_PageListWindow.DesignDocument = this.Client.Document;

			// After the new document loads, the root page is selected by its UniqueIdentifier
			// string.
			_PageListWindow.SelectPageByID(Client.Document.Sitemap.RootPage.UniqueIdentifier.ToString());

			// We don't even want to focus this control
			Client.Form.ActiveControl = null;
		}

		public void Client_OuterObjectChanged(object sender, EventArgs e)
		{
			// The tree is disabled while the workspace is a dialog, so the page cannot change
			// then.
			_PageListWindow.Enabled = !Client.WorkspaceIsDialog;
		}
	}
}
