/*
 * Shows the document's reference library in a LibraryExplorer and offers four named commands: add,
 * edit, delete and rename. They are reached through toolbar buttons and two context menus:
 * "Reference Library" on a background click and "Reference Library Element" on an item click. The
 * element being acted on is kept in _CurrentRLE. An item click or the Edit and Delete toolbar
 * buttons set it, and the edit, delete and rename handlers act on it. Adding and renaming ask for
 * a name with NameChangeDialog and reject an empty or already used name. The explorer reloads the
 * library after each change, on a document change and on a refresh request.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.Component.Commands;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.Libraries;

using Quaratia.Ubiquity.Client.Common;

using MenuItem = Quaratia.Ubiquity.Component.MenuItem;
using ContextMenu = Quaratia.Ubiquity.Component.ContextMenu;

namespace Quaratia.Ubiquity.Client.ToolBoxes
{
	/// <summary>
	/// This class displays the ToolBox
	/// </summary>
	public class ReferenceToolbox : Quaratia.Ubiquity.Component.ToolBoxBase
	{
		private LibraryExplorer _LibraryExplorer;
		/// <summary>
		/// Null until an element is chosen; edit, delete and rename return without doing anything
		/// while it is null.
		/// </summary>
		ReferenceLibraryElement _CurrentRLE = null;
		/// <summary>
		/// False while the workspace is a dialog; it blocks both context menus.
		/// </summary>
		bool _ShowContext = true;

		public ReferenceToolbox() : base()
		{
			this.ImageIndex = 3;

			// 
			// _LibraryExplorer
			// 
			_LibraryExplorer = new LibraryExplorer();
			_LibraryExplorer.Dock = DockStyle.Fill;
			_LibraryExplorer.ShowToolbarPanel = true;
			_LibraryExplorer.CurrentLibraryType = LibraryType.Reference;
			_LibraryExplorer.AddButtonClicked+=new EventHandler(LibraryExplorer_AddButtonClicked);
			_LibraryExplorer.EditButtonClicked+=new EventHandler(LibraryExplorer_EditButtonClicked);
			_LibraryExplorer.DeleteButtonClicked+=new EventHandler(LibraryExplorer_DeleteButtonClicked);
			_LibraryExplorer.LibraryBackgroundClickEvent+=new LibraryBackgroundClickEventHandler(LibraryExplorer_LibraryBackgroundClickEvent);
			_LibraryExplorer.LibraryItemClickEvent+=new LibraryItemClickEventHandler(LibraryExplorer_LibraryItemClickEvent);

			this.Controls.Add(_LibraryExplorer);

			InitializeCommands();
			InitializeContextMenus();
		}

		private void InitializeCommands()
		{
			// These names are how InitializeContextMenus finds the commands. Handlers are matched
			// to them by position in commandHandlers.
			string[] commandNames = new string[]{"AddRefLibElement", "EditRefLibElement", "DeleteRefLibElement", "RenameRefLibElement"};
			EventHandler[] commandHandlers = new EventHandler[]{
																   new EventHandler(AddRefLibElement),
																   new EventHandler(EditRefLibElement),
																   new EventHandler(DeleteRefLibElement),
																   new EventHandler(RenameRefLibElement)
															   };

			CommandInfo[] commandInfo = new CommandInfo[]{
															 new ButtonCommandInfo(),
															 new ButtonCommandInfo(),
															 new ButtonCommandInfo(),
															 new ButtonCommandInfo()};
			for (int i = 0; i < commandHandlers.Length; i ++)
				commandInfo[i].ValueChanged+=commandHandlers[i];

			Resources.AddCommands(Command.CreateCommands(commandNames, commandInfo));
		}

		private void InitializeContextMenus()
		{
			MenuItem editMenuItem = new MenuItem("Edit", Resources.GetCommandFromName("EditRefLibElement"), ImageListContainer.LinkEditorMenuImageList, (int) LinkEditorMenuImages.Edit);
			MenuItem deleteMenuItem = new MenuItem("Delete", Resources.GetCommandFromName("DeleteRefLibElement"), ImageListContainer.LinkEditorMenuImageList, (int) LinkEditorMenuImages.Delete);
			MenuItem renameImageMenuItem = new MenuItem("Rename", Resources.GetCommandFromName("RenameRefLibElement"), ImageListContainer.LinkEditorMenuImageList, -1);
			MenuItem[] inMenuItems = new MenuItem[] {editMenuItem, deleteMenuItem, renameImageMenuItem};
			// The menu names "Reference Library Element" and "Reference Library" are the keys the
			// click handlers pass to ShowContextMenu, so they must match exactly.
			ContextMenu referenceCtxMenu = new ContextMenu("Reference Library Element", inMenuItems);
			Resources.AddContextMenu(referenceCtxMenu);

			MenuItem addMenuItem = new MenuItem("&Add", Resources.GetCommandFromName("AddRefLibElement"), ImageListContainer.LinkEditorMenuImageList, (int) LinkEditorMenuImages.Add);
			MenuItem[] outMenuItems = new MenuItem[] {addMenuItem};
			ContextMenu referenceCtxMenu2 = new ContextMenu("Reference Library", outMenuItems);
			Resources.AddContextMenu(referenceCtxMenu2);

		}

		public override string Caption
		{
			get {return "References";}
		}

		// Overridden method
		protected override void OnClientBound(EventArgs e)
		{
			// The handlers are attached each time a client is bound, and the library is then
			// loaded from the bound document.
			this.Client.DocumentChanged+=new EventHandler(Client_DocumentChanged);
			this.Client.OuterObjectChanged += new EventHandler(Client_OuterObjectChanged);
			this.Client.BeforeOuterObjectChanged+=new EventHandler(Client_BeforeOuterObjectChanged);
			this.Client.ReferenceRefreshRequested+=new EventHandler(Client_ReferenceRefreshRequested);

			// Bind the data
			_LibraryExplorer.LoadLibrary(Client.Document.ReferenceLibrary);

			base.OnClientBound (e);
		}

		public void Client_DocumentChanged(object sender, EventArgs e)
		{
			_LibraryExplorer.LoadLibrary(Client.Document.ReferenceLibrary);
		}


		/// <summary>
		/// Checks the client's outer object at the moment this event fires and brings this toolbox
		/// to the front when that object is a Reference.
		/// </summary>
		public void Client_BeforeOuterObjectChanged(object sender, EventArgs e)
		{
			// Switch to this view, if we are changing to a Reference
			if (Client.OuterObject is Reference)
				Client.BringToFront(this);
		}

		public void Client_OuterObjectChanged(object sender, EventArgs e)
		{
			// The explorer is disabled while a Reference is the outer object, for example while
			// one is being edited through SetOuterObjectDialog. The toolbar and context menus are
			// disabled in a dialog workspace.
			_LibraryExplorer.Enabled = !(Client.OuterObject is Reference);

			_LibraryExplorer.EnableToolbarPanel = !Client.WorkspaceIsDialog;
			_ShowContext = !Client.WorkspaceIsDialog;
		}

		public void LibraryExplorer_AddButtonClicked(object sender, EventArgs e)
		{
			// This is the code that automatically adds the reference
			ReferenceLibraryElement newRef = GetNewReferenceElement();
			// Null means the dialog was cancelled or the name was rejected, so there is nothing to
			// reload or edit.
			if(newRef == null)
				return;

			// The library is reloaded so the new element is listed before its reference opens for
			// editing.
			_LibraryExplorer.LoadLibrary(Client.Document.ReferenceLibrary);

			// Edit the object in outer - this will be the object we just added
			Client.SetOuterObjectDialog(newRef.ContainedReference);
		}

		public void LibraryExplorer_EditButtonClicked(object sender, EventArgs e)
		{
			// The selection is cast to ReferenceLibraryElement. A null selection leaves
			// _CurrentRLE null, and EditRefLibElement then returns without acting.
			_CurrentRLE = (ReferenceLibraryElement) _LibraryExplorer.SelectedLibraryElement;
			EditRefLibElement(sender, e);
		}

		public void LibraryExplorer_DeleteButtonClicked(object sender, EventArgs e)
		{
			_CurrentRLE = (ReferenceLibraryElement) _LibraryExplorer.SelectedLibraryElement;
			DeleteRefLibElement(sender, e);
		}


		private ReferenceLibraryElement GetNewReferenceElement()
		{
			Common.NameChangeDialog n = new Quaratia.Ubiquity.Client.Common.NameChangeDialog();
			// The dialog starts with an empty name for a new element.
			n.NameValue = "";

			if(n.ShowDialog() == DialogResult.OK)
			{
				// The name is rejected when it is empty or an element with it already exists. For
				// example, entering a name already in the library shows the message and returns
				// null, so nothing is added.
				if(n.NameValue.Length > 0 && !Client.Document.ReferenceLibrary.HasLibraryElement(n.NameValue))
				{
					Reference newRef = new Reference(Client.Document);
					ReferenceLibraryElement newRle = new ReferenceLibraryElement(Client.Document);

					// The Reference and its library element are given the same name.
					newRef.Name = n.NameValue;

					newRle.ContainedReference = newRef;
					Client.Document.ReferenceLibrary.AddElement(newRle);

					newRle.Name = n.NameValue;

					return newRle;
				}
				else
				{
					MessageBox.Show("The name you entered was invalid or is already in use.\nPlease try again.");
					
					return null;
				}
			}
			else
				return null;
		}

		private void LibraryExplorer_LibraryBackgroundClickEvent(object sender, LibraryClickEventArgs e)
		{
			if (!_ShowContext)
				return;

			// Display the context menu
			this.Client.ShowContextMenu(this, "Reference Library", e.Location);
		}

		private void LibraryExplorer_LibraryItemClickEvent(object sender, LibraryItemClickEventArgs e)
		{
			if (!_ShowContext)
				return;

			// The clicked element is stored so that whichever menu command is chosen acts on it.
			_CurrentRLE = (ReferenceLibraryElement) e.LibraryElement;
			this.Client.ShowContextMenu(this, "Reference Library Element", e.Location);
		}

		/// <summary>
		/// Initiates adding to the reference library
		/// </summary>
		private void AddRefLibElement(object sender, EventArgs e)
		{
			// The sender is replaced by this toolbox; the add path does not use _CurrentRLE.
			this.LibraryExplorer_AddButtonClicked(this, e);
		}

		/// <summary>
		/// Initiates editing the currently selected reference library element
		/// </summary>
		private void EditRefLibElement(object sender, EventArgs e)
		{
			if (_CurrentRLE == null)
				return;

			Client.SetOuterObjectDialog(_CurrentRLE.ContainedReference);
		}

		/// <summary>
		/// Initiates deleting the currently selected reference library element
		/// </summary>
		private void DeleteRefLibElement(object sender, EventArgs e)
		{
			if ( _CurrentRLE == null)
				return;

			DialogResult dr = System.Windows.Forms.MessageBox.Show("Are you sure you want to delete " + _CurrentRLE.Name + "?\nIt cannot be undone.", "", MessageBoxButtons.YesNo);
			// Only a No answer stops here; Yes continues to the usage check.
			if(dr == DialogResult.No)
				return;

			// A null result means no page or template uses the reference. Otherwise the returned
			// name is shown in the message and nothing is removed.
			string usedBy = Client.Document.ReferenceInUse(_CurrentRLE)	;
			if (usedBy == null)
			{
				Client.Document.ReferenceLibrary.RemoveElement(_CurrentRLE);
				_LibraryExplorer.LoadLibrary(Client.Document.ReferenceLibrary);
			}
			else
				MessageBox.Show("This reference is being used on the page or template " + usedBy + ". \r\nPlease remove all instances of the reference before deleting it.");
		}

		/// <summary>
		/// Initiates renaming the reference library element
		/// </summary>
		private void RenameRefLibElement(object sender, EventArgs e)
		{
			if (_CurrentRLE == null)
				return;

			NameChangeDialog nc = new Quaratia.Ubiquity.Client.Common.NameChangeDialog();
			nc.NameValue = _CurrentRLE.Name;
			// The dialog is prefilled with the current name; cancelling leaves the element
			// unchanged.
			if(nc.ShowDialog() == DialogResult.OK)
			{
				// This is the same empty and duplicate check used when adding a name.
				if(nc.NameValue.Length > 0 && !Client.Document.ReferenceLibrary.HasLibraryElement(nc.NameValue))
				{
					// The element and its contained Reference are renamed together, keeping their
					// names the same as when they were created.
					_CurrentRLE.Name=nc.NameValue;
					_CurrentRLE.ContainedReference.Name=nc.NameValue;
					_LibraryExplorer.LoadLibrary(Client.Document.ReferenceLibrary);
					}
				else
					MessageBox.Show("The name you entered was invalid or is already in use.\nPlease try again.");
			}
		}

		/// <summary>
		/// Reloads the explorer from the document's current reference library.
		/// </summary>
		private void Client_ReferenceRefreshRequested(object sender, EventArgs e)
		{
			_LibraryExplorer.LoadLibrary(Client.Document.ReferenceLibrary);
		}
	}
}
