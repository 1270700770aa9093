/*
 * Hosts the editor's components in one window and passes changes between them. Components, tool
 * boxes and workspaces are registered by adding them to three collections, and each insert handler
 * makes this form the item's client, places the item's controls and rebuilds the main menu from
 * every registered item's resources. Toolbar items follow their commands through maps from command
 * to items, and the menus are refilled each time they open. The outer object picks the visible
 * workspace, and a dialog mode remembers which object Done returns to. Edits go onto undo and redo
 * stacks, and each state change raises an event with this form as sender.
 */
using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

using Quaratia.Ubiquity.Collections;
using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.Component.Commands;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Edit;

using MenuItem = Quaratia.Ubiquity.Component.MenuItem;
using ContextMenu = Quaratia.Ubiquity.Component.ContextMenu;
using Menu = Quaratia.Ubiquity.Component.Menu;
using ToolBar = Quaratia.Ubiquity.Component.ToolBar;

namespace Quaratia.Ubiquity.Client
{
	/// <summary>
	/// The main window, host of the components: the merged menus and toolbars at the top, the
	/// tool boxes docked at the sides, the workspace editing the outer object in the middle and
	/// the status bar below.
	/// </summary>
	public class MainForm : Form, IClient
	{
		/// <summary>
		/// The first tool boxes registered are docked on the left, the others on the right.
		/// </summary>
		private const int _LEFT_TOOLBOX_COUNT = 4;
		/// <summary>
		/// Width in pixels that ResetDocks gives both tab groups, both at construction and when the
		/// tool boxes are reset.
		/// </summary>
		private const int _TOOLBOX_WIDTH = 220;

		/// <summary>
		/// Every event below is raised through Raise with empty arguments, so raising an event that
		/// has no handlers does nothing.
		/// </summary>
		public event EventHandler OuterObjectChanged;
		public event EventHandler BeforeOuterObjectChanged;
		public event EventHandler InnerObjectChanged;
		public event EventHandler DocumentChanged;
		public event EventHandler WorkspaceFocused;
		public event EventHandler ClearEditorsRequested;
		public event EventHandler BeforeDialogShown;
		public event EventHandler AfterDialogShown;
		public event EventHandler ReferenceRefreshRequested;
		public event EventHandler TextEditCapabilitiesChanged;
		public event EventHandler AllowUndoChanged;
		public event EventHandler AllowRedoChanged;
		public event EventHandler AllowCutCopyChanged;
		public event EventHandler AllowPasteChanged;
		public event EventHandler AllowSelectAllChanged;
		public event EventHandler AllowDeleteChanged;
		public event System.ComponentModel.CancelEventHandler ClientClosing;

		private DesignDocument _Document;
		/// <summary>
		/// The object the active workspace edits. It is set by SetOuterObject and
		/// SetOuterObjectDialog and set to null by SetDocument.
		/// </summary>
		private PersistableObject _OuterObject;
		/// <summary>
		/// Set back to null by both outer-object setters after OuterObjectChanged, so an inner
		/// object never outlives the outer object it was picked in.
		/// </summary>
		private PersistableObject _InnerObject;
		/// <summary>
		/// Empty until the document is loaded from a file or saved to one; while it is empty,
		/// UpdateTitle shows the document's name instead.
		/// </summary>
		private string _CurrentFilePath = "";
		private bool _WorkspaceIsDialog;
		/// <summary>
		/// The object that the header's close button returns to, kept only while _WorkspaceIsDialog
		/// is true.
		/// </summary>
		private PersistableObject _DialogReturnObject;
		private TextEditController _TextEditController = new TextEditController();
		private TextEditCapabilities _TextEditCapabilities = TextEditCapabilities.None;
		private ComponentCollection _Components = new ComponentCollection();
		private ComponentCollection _ToolBoxes = new ComponentCollection();
		private ComponentCollection _Workspaces = new ComponentCollection();
		private WorkspaceBase _ActiveWorkspace;
		/// <summary>
		/// Holds committed DocumentEdits; the newest is on top and is the one Undo pops first.
		/// </summary>
		private Stack _UndoStack = new Stack();
		private Stack _RedoStack = new Stack();
		/// <summary>
		/// Maps each tool box to its TabPage; the page's Tag holds the TabControl chosen for it at
		/// registration.
		/// </summary>
		private Hashtable _ToolBoxPages = new Hashtable();

		private MenuStrip _MenuStrip = new MenuStrip();
		private Panel _ToolBarPanel = new Panel();
		private StatusStrip _StatusStrip = new StatusStrip();
		private TabControl _LeftTabs = new TabControl();
		private TabControl _RightTabs = new TabControl();
		private Splitter _LeftSplitter = new Splitter();
		private Splitter _RightSplitter = new Splitter();
		private Panel _WorkspacePanel = new Panel();
		private WorkspaceHeader _Header = new WorkspaceHeader();

		public MainForm()
		{
			// The first label has a fixed width of 300 and the second takes what is left.
			// SetStatusBarCaption addresses them as index 0 and 1.
			_StatusStrip.Items.Add(new ToolStripStatusLabel());
			_StatusStrip.Items[0].AutoSize = false;
			_StatusStrip.Items[0].Width = 300;
			_StatusStrip.Items[0].TextAlign = ContentAlignment.MiddleLeft;
			_StatusStrip.Items.Add(new ToolStripStatusLabel());

			_LeftTabs.Dock = DockStyle.Left;
			_RightTabs.Dock = DockStyle.Right;
			_LeftTabs.ImageList = ImageListContainer.ToolboxImageList;
			_RightTabs.ImageList = ImageListContainer.ToolboxImageList;
			// Every tool box's tab shows, in rows; Mono leaves the tab that overflows a row in that
			// row, so each row is fitted to the width.
			_LeftTabs.Multiline = _RightTabs.Multiline = true;
			// FillToRight widens the tabs of each row so that the row fills the control's width.
			_LeftTabs.SizeMode = _RightTabs.SizeMode = TabSizeMode.FillToRight;
			_LeftTabs.Padding = _RightTabs.Padding = new Point(2, 3);
			_LeftSplitter.Dock = DockStyle.Left;
			_RightSplitter.Dock = DockStyle.Right;
			_ToolBarPanel.Dock = DockStyle.Top;
			// Grows with the toolbar row panels that AddToolBar puts in it.
			_ToolBarPanel.AutoSize = true;

			_Header.Dock = DockStyle.Top;
			_Header.Height = 28;
			// The close button is shown only in dialog mode, and clicking it ends the dialog.
			_Header.CloseButtonClicked += new EventHandler(Header_CloseButtonClicked);
			_WorkspacePanel.Dock = DockStyle.Fill;
			_WorkspacePanel.Controls.Add(_Header);

			// Docking goes from the last control added to the first, so the workspace, added
			// first, takes the room left over.
			Controls.AddRange(new Control[] { _WorkspacePanel, _RightSplitter, _RightTabs, _LeftSplitter, _LeftTabs, _ToolBarPanel, _MenuStrip, _StatusStrip });
			MainMenuStrip = _MenuStrip;
			// The form gets key events before the focused control does.
			KeyPreview = true;
			ResetDocks();

			// These handlers are attached in the constructor, so every Add made after construction
			// goes through them.
			_Components.Inserted += new CollectionChangedEventHandler(Components_Inserted);
			_ToolBoxes.Inserted += new CollectionChangedEventHandler(ToolBoxes_Inserted);
			_Workspaces.Inserted += new CollectionChangedEventHandler(Workspaces_Inserted);

			// Settings of the last run
			Rectangle bounds = UbiquityRegistry.Position;
			StartPosition = FormStartPosition.Manual;
			Bounds = bounds;
			if (UbiquityRegistry.Maximized)
				WindowState = FormWindowState.Maximized;
		}

		#region Properties

		public PersistableObject OuterObject
		{
			get { return _OuterObject; }
		}

		public PersistableObject InnerObject
		{
			get { return _InnerObject; }
		}

		public DesignDocument Document
		{
			get { return _Document; }
		}

		public Form Form
		{
			get { return this; }
		}

		public string CurrentFilePath
		{
			get { return _CurrentFilePath; }
		}

		public bool WorkspaceIsDialog
		{
			get { return _WorkspaceIsDialog; }
		}

		public TextEditController TextEditController
		{
			get { return _TextEditController; }
		}

		public TextEditCapabilities TextEditCapabilities
		{
			get { return _TextEditCapabilities; }
			// Raises TextEditCapabilitiesChanged on every set, even when the value does not
			// change.
			set
			{
				_TextEditCapabilities = value;
				Raise(TextEditCapabilitiesChanged);
			}
		}

		public bool AllowCutCopy
		{
			// With no active workspace, this and the next three properties are false.
			get { return _ActiveWorkspace != null && _ActiveWorkspace.AllowCutCopy; }
		}

		public bool AllowPaste
		{
			get { return _ActiveWorkspace != null && _ActiveWorkspace.AllowPaste; }
		}

		public bool AllowSelectAll
		{
			get { return _ActiveWorkspace != null && _ActiveWorkspace.AllowSelectAll; }
		}

		public bool AllowDelete
		{
			get { return _ActiveWorkspace != null && _ActiveWorkspace.AllowDelete; }
		}

		public bool AllowUndo
		{
			// Follows the stack size, so it changes only through SetUndoPoint, Undo, Redo and
			// ClearUndo, each of which raises the matching event.
			get { return _UndoStack.Count > 0; }
		}

		public bool AllowRedo
		{
			get { return _RedoStack.Count > 0; }
		}

		public ComponentCollection Components
		{
			get { return _Components; }
		}

		public ComponentCollection ToolBoxes
		{
			get { return _ToolBoxes; }
		}

		public ComponentCollection Workspaces
		{
			get { return _Workspaces; }
		}

		public WorkspaceBase ActiveWorkspace
		{
			get { return _ActiveWorkspace; }
		}

		#endregion

		/// <summary>
		/// The handler is passed as a value, so the null check and the call use the same delegate.
		/// </summary>
		private void Raise(EventHandler handler)
		{
			if (handler != null)
				handler(this, EventArgs.Empty);
		}

		#region Components

		/// <summary>
		/// Client is set before the resources are read, and the main menu is rebuilt from all
		/// registered items each time one is added.
		/// </summary>
		private void Components_Inserted(object sender, CollectionChangedEventArgs e)
		{
			IComponent component = (IComponent)e.Value;
			component.Client = this;
			foreach (ToolBar toolBar in component.Resources.ToolBars)
				AddToolBar(toolBar);
			BuildMainMenu();
		}

		private void ToolBoxes_Inserted(object sender, CollectionChangedEventArgs e)
		{
			ToolBoxBase toolBox = (ToolBoxBase)e.Value;
			toolBox.Client = this;
			toolBox.Dock = DockStyle.Fill;
			TabPage page = new TabPage(toolBox.Caption);
			page.ImageIndex = toolBox.ImageIndex;
			page.Controls.Add(toolBox);
			// e.Index is the position in the tool box collection. For example, indices 0 to 3 go
			// to the left group and index 4 onward goes to the right.
			page.Tag = e.Index < _LEFT_TOOLBOX_COUNT ? _LeftTabs : _RightTabs;
			_ToolBoxPages[toolBox] = page;
			toolBox.BoxVisibleChanged += new EventHandler(ToolBox_BoxVisibleChanged);
			ShowToolBoxPages();
			BuildMainMenu();
		}

		/// <summary>
		/// The workspace starts hidden, and SelectWorkspace then decides which workspace shows.
		/// </summary>
		private void Workspaces_Inserted(object sender, CollectionChangedEventArgs e)
		{
			WorkspaceBase workspace = (WorkspaceBase)e.Value;
			workspace.Dock = DockStyle.Fill;
			workspace.Visible = false;
			workspace.CaptionChanged += new EventHandler(Workspace_CaptionChanged);
			workspace.AllowChanged += new EventHandler(Workspace_AllowChanged);
			workspace.Enter += new EventHandler(Workspace_Enter);
			_WorkspacePanel.Controls.Add(workspace);
			// Moving the workspace to the front of the z-order makes it docked last, so it fills
			// the room below the top-docked header instead of lying under it.
			workspace.BringToFront();
			workspace.Client = this;
			BuildMainMenu();
			SelectWorkspace();
		}

		/// <summary>
		/// Every component, tool box and workspace, in the order they were registered.
		/// </summary>
		private ArrayList AllComponents
		{
			get
			{
				ArrayList all = new ArrayList(_Components);
				all.AddRange(_ToolBoxes);
				all.AddRange(_Workspaces);
				return all;
			}
		}

		#endregion

		#region Menus and toolbars

		/// <summary>
		/// Rebuilds the main menu from the components' menus shown in it, ordered by merge order.
		/// </summary>
		private void BuildMainMenu()
		{
			ArrayList menus = new ArrayList();
			foreach (IComponent component in AllComponents)
				foreach (Menu menu in component.Resources.Menus)
					if (menu.ShowInMainMenu)
					{
						// Insertion after every menu of a lower or equal order keeps the
						// registration order among equals.
						int index = 0;
						// Example: with menus of orders [10, 20, 20], a new order-20 menu stops at
						// index 3 and is appended, while a new order-15 menu stops at index 1.
						while (index < menus.Count && ((Menu)menus[index]).MergeOrder <= menu.MergeOrder)
							index++;
						menus.Insert(index, menu);
					}
			// Every top-level item is discarded and created again, so the menu strip never keeps
			// items from an earlier build.
			_MenuStrip.Items.Clear();
			foreach (Menu menu in menus)
				_MenuStrip.Items.Add(CreateMenuItem(menu));
		}

		/// <summary>
		/// The control showing a menu item. A submenu fills itself anew each time it opens, so it
		/// shows the items added since and the commands' current state.
		/// </summary>
		private ToolStripItem CreateMenuItem(MenuItem item)
		{
			if (item.IsSeparator)
				return new ToolStripSeparator();
			ToolStripMenuItem menuItem = new ToolStripMenuItem(item.Text);
			// The Tag is how click and drop-down handlers find the MenuItem, and through it the
			// command, again.
			menuItem.Tag = item;
			// An image is set only when the index falls inside the list, so an index of -1 means
			// no image.
			if (item.ImageList != null && item.ImageIndex >= 0 && item.ImageIndex < item.ImageList.Images.Count)
				menuItem.Image = item.ImageList.Images[item.ImageIndex];
			// The submenu is filled now so its arrow and size are right, and it is filled again on
			// each opening.
			if (item.MenuItems.Length > 0)
			{
				FillMenuItems(menuItem.DropDownItems, item);
				menuItem.DropDownOpening += new EventHandler(MenuItem_DropDownOpening);
			}
			else if (item.Command == null)
				menuItem.Enabled = false;
			else
			{
				Command command = item.Command;
				// The enabled and checked states are read only when the item is created. The
				// parent's refill on opening is what brings them up to date.
				menuItem.Enabled = command.Enabled;
				if (command.Info is CheckCommandInfo)
					menuItem.Checked = (bool)command.Info.Value;
				ButtonCommandInfo button = command.Info as ButtonCommandInfo;
				if (button != null && button.Shortcut != null)
					menuItem.ShortcutKeyDisplayString = new KeysConverter().ConvertToString(button.Shortcut.Keys);
				menuItem.Click += new EventHandler(MenuItem_Click);
			}
			return menuItem;
		}

		private void FillMenuItems(ToolStripItemCollection items, MenuItem item)
		{
			items.Clear();
			foreach (MenuItem child in item.MenuItems)
				items.Add(CreateMenuItem(child));
		}

		private void MenuItem_DropDownOpening(object sender, EventArgs e)
		{
			ToolStripMenuItem menuItem = (ToolStripMenuItem)sender;
			FillMenuItems(menuItem.DropDownItems, (MenuItem)menuItem.Tag);
		}

		private void MenuItem_Click(object sender, EventArgs e)
		{
			// Used by both menu items and toolbar buttons, whose Tag holds the MenuItem.
			Execute(((MenuItem)((ToolStripItem)sender).Tag).Command);
		}

		/// <summary>
		/// Carries out a command as a click does: a check command flips, a button command fires.
		/// </summary>
		private static void Execute(Command command)
		{
			// A disabled command does nothing.
			if (!command.Enabled)
				return;
			// Example: a check command whose value is true is executed with false, while a button
			// command is executed with its own current value.
			if (command.Info is CheckCommandInfo)
				command.Info.Execute(!(bool)command.Info.Value);
			else
				command.Info.Execute(command.Info.Value);
		}

		// Maps each toolbar row number to the panel holding that row
		private SortedList _ToolBarRows = new SortedList();

		private void AddToolBar(ToolBar toolBar)
		{
			ToolStrip strip = new ToolStrip();
			strip.Name = toolBar.Text;
			strip.Text = toolBar.Text;
			strip.Tag = toolBar;
			strip.Dock = DockStyle.None;
			strip.GripStyle = ToolStripGripStyle.Hidden;
			foreach (MenuItem item in toolBar.MenuItems)
				strip.Items.Add(CreateToolBarItem(item));
			strip.Visible = toolBar.Visible;
			toolBar.VisibleChanged += new EventHandler(ToolBar_VisibleChanged);
			_ToolStrips[toolBar] = strip;

			// One row a row number, top to bottom; in a row the toolbars go by column.
			FlowLayoutPanel row = (FlowLayoutPanel)_ToolBarRows[toolBar.DockRow];
			if (row == null)
			{
				row = new FlowLayoutPanel();
				row.Dock = DockStyle.Top;
				row.AutoSize = true;
				row.WrapContents = false;
				_ToolBarRows[toolBar.DockRow] = row;
				_ToolBarPanel.Controls.Add(row);
				// A top-docked control further back is placed higher.
				foreach (FlowLayoutPanel each in _ToolBarRows.Values)
					each.BringToFront();
			}
			row.Controls.Add(strip);
			// Counts the strips already in the row whose column is at most the new strip's column.
			// For example, with columns 0 and 3 present, a new column 1 gets index 1 and lands
			// between them, and an equal column goes after the existing strip.
			int index = 0;
			foreach (ToolStrip other in row.Controls)
				if (((ToolBar)other.Tag).DockCol <= toolBar.DockCol && other != strip)
					index++;
			row.Controls.SetChildIndex(strip, index);
		}

		// Maps each toolbar to the strip showing it
		private Hashtable _ToolStrips = new Hashtable();

		private void ToolBar_VisibleChanged(object sender, EventArgs e)
		{
			ToolBar toolBar = (ToolBar)sender;
			((ToolStrip)_ToolStrips[toolBar]).Visible = toolBar.Visible;
		}

		/// <summary>
		/// The control showing a toolbar item, kept in step with its command: a button, a list or
		/// a colour palette.
		/// </summary>
		private ToolStripItem CreateToolBarItem(MenuItem item)
		{
			// An item with no command is also shown as a separator.
			if (item.IsSeparator || item.Command == null)
				return new ToolStripSeparator();
			Command command = item.Command;
			ToolStripItem toolItem;
			if (command.Info is ListCommandInfo)
				toolItem = new CommandComboBox(command);
			else if (command.Info is ColorSelectCommandInfo)
				toolItem = new CommandColorButton(command, item.Text);
			else
			{
				ToolStripButton button = new ToolStripButton(item.Text);
				button.Click += new EventHandler(MenuItem_Click);
				// The button's checked state follows the command's value through
				// CommandInfo_ValueSet.
				command.Info.ValueSet += new EventHandler(CommandInfo_ValueSet);
				toolItem = button;
				UpdateToolBarButton(button, command);
			}
			toolItem.Tag = item;
			toolItem.ToolTipText = item.Text;
			if (item.ImageList != null && item.ImageIndex >= 0 && item.ImageIndex < item.ImageList.Images.Count)
				toolItem.Image = item.ImageList.Images[item.ImageIndex];
			toolItem.Enabled = command.Enabled;
			// Each item subscribes, and the handler updates every item listed for the command.
			command.EnabledChanged += new EventHandler(Command_EnabledChanged);
			_CommandItems[command] = AddToList(_CommandItems[command], toolItem);
			return toolItem;
		}

		// Maps each command to the toolbar items showing it
		private Hashtable _CommandItems = new Hashtable();

		/// <summary>
		/// The Hashtable returns null for a key it does not hold, so the first item creates the
		/// list and later items extend the same list, which is stored back.
		/// </summary>
		private static ArrayList AddToList(object list, object value)
		{
			ArrayList items = list == null ? new ArrayList() : (ArrayList)list;
			items.Add(value);
			return items;
		}

		private void Command_EnabledChanged(object sender, EventArgs e)
		{
			Command command = (Command)sender;
			foreach (ToolStripItem toolItem in (ArrayList)_CommandItems[command])
				toolItem.Enabled = command.Enabled;
		}

		/// <summary>
		/// The sender is the command's Info rather than the command, so every entry is scanned for
		/// commands that use that Info. Only buttons are updated here.
		/// </summary>
		private void CommandInfo_ValueSet(object sender, EventArgs e)
		{
			foreach (DictionaryEntry entry in _CommandItems)
				if (((Command)entry.Key).Info == sender)
					foreach (ToolStripItem toolItem in (ArrayList)entry.Value)
						if (toolItem is ToolStripButton)
							UpdateToolBarButton((ToolStripButton)toolItem, (Command)entry.Key);
		}

		private static void UpdateToolBarButton(ToolStripButton button, Command command)
		{
			if (command.Info is CheckCommandInfo)
				button.Checked = (bool)command.Info.Value;
		}

		/// <summary>
		/// Shortcut keys of the commands work wherever the focus is in the window.
		/// </summary>
		protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
		{
			foreach (IComponent component in AllComponents)
				foreach (Command command in component.Resources.Commands)
				{
					ButtonCommandInfo info = command.Info as ButtonCommandInfo;
					if (info != null && info.Shortcut != null && info.Shortcut.Keys == keyData && command.Enabled)
					{
						Execute(command);
						return true;
					}
				}
			return base.ProcessCmdKey(ref msg, keyData);
		}

		/// <summary>
		/// The menu is found by its Text, and the first match wins. When no context menu has that
		/// name, nothing is shown. A new strip is built on each call, so the items reflect the
		/// commands' current state.
		/// </summary>
		public void ShowContextMenu(Control owner, string name, PointF screenPoint)
		{
			foreach (IComponent component in AllComponents)
				foreach (ContextMenu menu in component.Resources.ContextMenus)
					if (menu.Text == name)
					{
						ContextMenuStrip strip = new ContextMenuStrip();
						FillMenuItems(strip.Items, menu);
						strip.Show(Point.Round(screenPoint));
						return;
					}
		}

		#endregion

		#region Tool boxes

		private void ToolBox_BoxVisibleChanged(object sender, EventArgs e)
		{
			ShowToolBoxPages();
		}

		/// <summary>
		/// Places the pages of the visible tool boxes in their tab groups, in registration order; a
		/// group without pages is hidden.
		/// </summary>
		private void ShowToolBoxPages()
		{
			foreach (TabControl tabs in new TabControl[] { _LeftTabs, _RightTabs })
			{
				TabPage selected = tabs.SelectedTab;
				ArrayList pages = new ArrayList();
				foreach (ToolBoxBase toolBox in _ToolBoxes)
				{
					TabPage page = (TabPage)_ToolBoxPages[toolBox];
					if (page.Tag == tabs && toolBox.BoxVisible)
						pages.Add(page);
				}
				bool same = pages.Count == tabs.TabPages.Count;
				for (int i = 0; same && i < pages.Count; i++)
					same = pages[i] == tabs.TabPages[i];
				if (!same)
				{
					tabs.TabPages.Clear();
					foreach (TabPage page in pages)
						tabs.TabPages.Add(page);
					if (selected != null && pages.Contains(selected))
						tabs.SelectedTab = selected;
				}
				// The group's splitter is hidden together with the group.
				tabs.Visible = pages.Count > 0;
				(tabs == _LeftTabs ? _LeftSplitter : _RightSplitter).Visible = pages.Count > 0;
			}
		}

		/// <summary>
		/// The box is made visible before its page is selected in the group recorded in the page's
		/// Tag.
		/// </summary>
		public void BringToFront(IToolBox toolBox)
		{
			toolBox.BoxVisible = true;
			TabPage page = (TabPage)_ToolBoxPages[toolBox];
			((TabControl)page.Tag).SelectedTab = page;
		}

		/// <summary>
		/// Shows every tool box and toolbar again, at the docks' first widths.
		/// </summary>
		public void ResetToolboxes()
		{
			foreach (IToolBox toolBox in _ToolBoxes)
				toolBox.BoxVisible = true;
			foreach (IComponent component in AllComponents)
				foreach (ToolBar toolBar in component.Resources.ToolBars)
					toolBar.Visible = true;
			ResetDocks();
		}

		private void ResetDocks()
		{
			_LeftTabs.Width = _TOOLBOX_WIDTH;
			_RightTabs.Width = _TOOLBOX_WIDTH;
		}

		#endregion

		#region Workspaces

		/// <summary>
		/// Shows the workspace that edits the outer object's type, and hides the others.
		/// </summary>
		private void SelectWorkspace()
		{
			WorkspaceBase active = null;
			foreach (WorkspaceBase workspace in _Workspaces)
				if (active == null && workspace.CanEditObject(_OuterObject))
					active = workspace;
			foreach (WorkspaceBase workspace in _Workspaces)
				workspace.Visible = workspace == active;
			_ActiveWorkspace = active;
			_Header.ShowCloseButton = _WorkspaceIsDialog;
			UpdateCaption();
			RaiseAllowChanged();
		}

		private void UpdateCaption()
		{
			_Header.Caption = _ActiveWorkspace == null ? "" : _ActiveWorkspace.Caption;
		}

		/// <summary>
		/// Only the active workspace's caption and Allow changes reach the header and the
		/// listeners.
		/// </summary>
		private void Workspace_CaptionChanged(object sender, EventArgs e)
		{
			if (sender == _ActiveWorkspace)
				UpdateCaption();
		}

		private void Workspace_AllowChanged(object sender, EventArgs e)
		{
			if (sender == _ActiveWorkspace)
				RaiseAllowChanged();
		}

		private void RaiseAllowChanged()
		{
			Raise(AllowCutCopyChanged);
			Raise(AllowPasteChanged);
			Raise(AllowSelectAllChanged);
			Raise(AllowDeleteChanged);
		}

		private void Workspace_Enter(object sender, EventArgs e)
		{
			Raise(WorkspaceFocused);
		}

		/// <summary>
		/// BeforeOuterObjectChanged is raised while the old object is still set. The workspace is
		/// chosen before OuterObjectChanged is raised, and InnerObjectChanged follows last. Dialog
		/// mode ends here.
		/// </summary>
		public void SetOuterObject(PersistableObject outerObject)
		{
			Raise(BeforeOuterObjectChanged);
			_OuterObject = outerObject;
			_WorkspaceIsDialog = false;
			_DialogReturnObject = null;
			SelectWorkspace();
			Raise(OuterObjectChanged);
			SetInnerObject(null);
		}

		/// <summary>
		/// Edits an object (a reference or template) in its workspace as in a dialog: the page tree
		/// is locked until Done returns to the object edited before.
		/// </summary>
		public void SetOuterObjectDialog(PersistableObject outerObject)
		{
			// In a nested dialog, the first return object is kept. For example, while editing page
			// P, opening reference R returns to P, and opening template T from R still returns to
			// P.
			PersistableObject returnObject = _WorkspaceIsDialog ? _DialogReturnObject : _OuterObject;
			Raise(BeforeOuterObjectChanged);
			_OuterObject = outerObject;
			_WorkspaceIsDialog = true;
			_DialogReturnObject = returnObject;
			SelectWorkspace();
			Raise(OuterObjectChanged);
			SetInnerObject(null);
		}

		/// <summary>
		/// Editors are cleared before the switch, and SetOuterObject ends dialog mode.
		/// </summary>
		private void Header_CloseButtonClicked(object sender, EventArgs e)
		{
			ClearEditors();
			SetOuterObject(_DialogReturnObject);
		}

		public void SetInnerObject(PersistableObject innerObject)
		{
			_InnerObject = innerObject;
			Raise(InnerObjectChanged);
		}

		public void ClearEditors()
		{
			Raise(ClearEditorsRequested);
		}

		public void RequestReferenceRefresh()
		{
			Raise(ReferenceRefreshRequested);
		}

		/// <summary>
		/// The dialog is modal with this form as owner, and the two events are raised before and
		/// after it.
		/// </summary>
		public DialogResult ShowDialog(CommonDialog dialog)
		{
			Raise(BeforeDialogShown);
			DialogResult result = dialog.ShowDialog(this);
			Raise(AfterDialogShown);
			return result;
		}

		/// <summary>
		/// Index 0 is the fixed-width label and index 1 the other one. Any other index throws from
		/// the item collection.
		/// </summary>
		public void SetStatusBarCaption(int index, string caption)
		{
			_StatusStrip.Items[index].Text = caption;
		}

		public void Cut()
		{
			if (_ActiveWorkspace != null)
				_ActiveWorkspace.Cut();
		}

		public void Copy()
		{
			if (_ActiveWorkspace != null)
				_ActiveWorkspace.Copy();
		}

		public void Paste()
		{
			if (_ActiveWorkspace != null)
				_ActiveWorkspace.Paste();
		}

		public void SelectAll()
		{
			if (_ActiveWorkspace != null)
				_ActiveWorkspace.SelectAll();
		}

		public void Delete()
		{
			if (_ActiveWorkspace != null)
				_ActiveWorkspace.Delete();
		}

		#endregion

		#region Undo

		/// <summary>
		/// Records an edit already committed; a new edit drops what could be redone.
		/// </summary>
		public void SetUndoPoint(IComponent component, DocumentEdit edit)
		{
			_UndoStack.Push(edit);
			_RedoStack.Clear();
			Raise(AllowUndoChanged);
			Raise(AllowRedoChanged);
		}

		/// <summary>
		/// With an empty stack, nothing happens and no event is raised. Otherwise the edit moves to
		/// the redo stack after it is rolled back.
		/// </summary>
		public void Undo()
		{
			if (_UndoStack.Count == 0)
				return;
			DocumentEdit edit = (DocumentEdit)_UndoStack.Pop();
			edit.RollBack();
			_RedoStack.Push(edit);
			Raise(AllowUndoChanged);
			Raise(AllowRedoChanged);
		}

		public void Redo()
		{
			if (_RedoStack.Count == 0)
				return;
			// Commits the edit again and moves it back onto the undo stack.
			DocumentEdit edit = (DocumentEdit)_RedoStack.Pop();
			edit.Commit();
			_UndoStack.Push(edit);
			Raise(AllowUndoChanged);
			Raise(AllowRedoChanged);
		}

		private void ClearUndo()
		{
			_UndoStack.Clear();
			_RedoStack.Clear();
			Raise(AllowUndoChanged);
			Raise(AllowRedoChanged);
		}

		#endregion

		#region Documents

		public void LoadDefaultDocument()
		{
			SetDocument(new DesignDocument(), "");
		}

		public void LoadDocument(string path)
		{
			SetDocument(DocumentSaving.Load(path), path);
		}

		public void SaveDocument(string path)
		{
			DocumentSaving.Save(_Document, path);
			_CurrentFilePath = path;
			UpdateTitle();
		}

		/// <summary>
		/// Undo history is cleared because its edits belong to the previous document. Outer and
		/// inner objects are set to null directly, without their change events or a new workspace
		/// choice, and only DocumentChanged is raised.
		/// </summary>
		private void SetDocument(DesignDocument document, string path)
		{
			_Document = document;
			_CurrentFilePath = path;
			_OuterObject = null;
			_InnerObject = null;
			_WorkspaceIsDialog = false;
			ClearUndo();
			UpdateTitle();
			Raise(DocumentChanged);
		}

		private void UpdateTitle()
		{
			// Shows the file name without its folder, for example "designs\shop.xml" gives
			// "shop.xml".
			Text = _CurrentFilePath.Length > 0 ? Path.GetFileName(_CurrentFilePath) : _Document.Name;
		}

		#endregion

		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			// DocumentChanged is raised again once the window opens, after every component has
			// been registered.
			Raise(DocumentChanged);
		}

		#region Closing

		public void CloseClient()
		{
			Close();
		}

		protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
		{
			// ClientClosing handlers can set Cancel, and a cancelled close skips saving the
			// settings.
			if (ClientClosing != null)
				ClientClosing(this, e);
			base.OnClosing(e);
			if (e.Cancel)
				return;
			// Settings for the next run
			UbiquityRegistry.Maximized = WindowState == FormWindowState.Maximized;
			// Bounds are stored only in the normal state, so closing while maximized keeps the
			// last normal bounds for the next run.
			if (WindowState == FormWindowState.Normal)
				UbiquityRegistry.Position = Bounds;
		}

		#endregion
	}
}
