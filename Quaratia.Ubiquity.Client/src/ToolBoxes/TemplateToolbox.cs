/*
 * Shows the document's template library in a LibraryExplorer and lets the user add, edit, delete
 * and rename templates, or apply one template to every page. The explorer's toolbar buttons and
 * the right-click context menus lead to the same handlers. The context menus fire named commands
 * whose ValueChanged handlers act on _CurrentTLE, the element last clicked or selected. Once a
 * client is bound, the toolbox reloads the explorer whenever the document changes. The explorer is
 * enabled only while the outer object is a Page.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.Component.Commands;
using Quaratia.Ubiquity.Libraries;
using MenuItem = Quaratia.Ubiquity.Component.MenuItem;
using ContextMenu = Quaratia.Ubiquity.Component.ContextMenu;

namespace Quaratia.Ubiquity.Client.ToolBoxes
{
	public class TemplateToolbox : ToolBoxBase
	{
		
		private LibraryExplorer _LibraryExplorer;
		/// <summary>
		/// Element that the edit, delete, rename and apply commands act on. It is set by an item
		/// click or by the Edit/Delete toolbar buttons, and it is kept between clicks.
		/// </summary>
		private TemplateLibraryElement _CurrentTLE;
		/// <summary>
		/// Goes false while the workspace is a dialog, which stops both context menus from showing.
		/// </summary>
		private bool _ShowContext = true;

		public TemplateToolbox()
		{
			base.ImageIndex = 4;

			_LibraryExplorer = new LibraryExplorer();
			_LibraryExplorer.Dock = DockStyle.Fill;
			_LibraryExplorer.CurrentLibraryType = LibraryType.Template;
			_LibraryExplorer.AddButtonClicked += new EventHandler(LibraryExplorer_AddButtonClicked);
			_LibraryExplorer.EditButtonClicked += new EventHandler(LibraryExplorer_EditButtonClicked);
			_LibraryExplorer.DeleteButtonClicked += new EventHandler(LibraryExplorer_DeleteButtonClicked);
			_LibraryExplorer.LibraryBackgroundClickEvent += new LibraryBackgroundClickEventHandler(LibraryExplorer_LibraryBackgroundClickEvent);
			_LibraryExplorer.LibraryItemClickEvent += new LibraryItemClickEventHandler(LibraryExplorer_LibraryItemClickEvent);
			base.Controls.Add(_LibraryExplorer);
			// Commands must be registered first, because InitializeContextMenus looks each one up
			// by name through Resources.GetCommandFromName.
			InitializeCommands();
			InitializeContextMenus();
		}

		private void InitializeCommands()
		{
			// The names, eventHandlers and cmdInfo arrays are matched by index, so entry i of each
			// describes one command. A new command must be added at the same position in all three
			// arrays.
			string[] names =
				{"AddTempLibElement", "EditTempLibElement",
					"DeleteTempLibElement", "RenameTempLibElement",
					"ApplyToAllPages"};

			EventHandler[] eventHandlers =
				{new EventHandler(AddTempLibElement), new EventHandler(EditTempLibElement),
				 new EventHandler(DeleteTempLibElement), new EventHandler(RenameTempLibElement),new EventHandler(ApplyToAllPages)};

			CommandInfo[] cmdInfo =
				{new ButtonCommandInfo(), new ButtonCommandInfo(),
				 new ButtonCommandInfo(), new ButtonCommandInfo(), new ButtonCommandInfo()};
		
			for (int i = 0; i < eventHandlers.Length; ++i)
				cmdInfo[i].ValueChanged += eventHandlers[i];

			// Handlers are attached to each info's ValueChanged before the commands are created,
			// so a menu click runs the matching method below.
			Resources.AddCommands(Command.CreateCommands(names, cmdInfo));
		}

		private void InitializeContextMenus()
		{
			MenuItem EditTempLibElementMenu = new MenuItem("Edit", Resources.GetCommandFromName("EditTempLibElement"),
													  ImageListContainer.LinkEditorMenuImageList,
													  (int) LinkEditorMenuImages.Edit);
			MenuItem DeleteTempLibElementMenu = new MenuItem("Delete", Resources.GetCommandFromName("DeleteTempLibElement"),
														ImageListContainer.LinkEditorMenuImageList,
														(int) LinkEditorMenuImages.Delete);
			MenuItem RenameTempLibElementMenu = new MenuItem("Rename", Resources.GetCommandFromName("RenameTempLibElement"),
														  ImageListContainer.LinkEditorMenuImageList,
														  -1);
			MenuItem ApplyToAllPagesMenu = new MenuItem("Apply to All Pages", Resources.GetCommandFromName("ApplyToAllPages"),
															ImageListContainer.LinkEditorMenuImageList,
															-1);

			MenuItem[] menuItems =
				{EditTempLibElementMenu,
				 DeleteTempLibElementMenu,
					RenameTempLibElementMenu,
					ApplyToAllPagesMenu
				};
			// The titles "Template Library Element" and "Template Library" are the keys that
			// ShowContextMenu uses in the click handlers. Renaming a menu means changing that
			// string in both places.
			ContextMenu tempLibMenu = new ContextMenu("Template Library Element", menuItems);
			Resources.AddContextMenu(tempLibMenu);


			//add to Libary Workspace
			MenuItem AddTempLibMenu = new MenuItem("&Add",
														 Resources.GetCommandFromName("AddTempLibElement"),
														 ImageListContainer.LinkEditorMenuImageList,
														 (int) LinkEditorMenuImages.Add);

			menuItems = new MenuItem[] {AddTempLibMenu};
			ContextMenu tempLContextMenu = new ContextMenu("Template Library", menuItems);
			Resources.AddContextMenu(tempLContextMenu);
		}

		public override string Caption
		{
			get
			{
				return "Templates";
			}
		}

		/// <summary>
		/// Client.Document is read right away, so a document must already exist when the client is
		/// bound.
		/// </summary>
		protected override void OnClientBound(EventArgs e)
		{
			this.Client.DocumentChanged += new EventHandler(Client_DocumentChanged);
			this.Client.OuterObjectChanged += new EventHandler(Client_OuterObjectChanged);
			this.Client.BeforeOuterObjectChanged += new EventHandler(Client_BeforeOuterObjectChanged);

			_LibraryExplorer.LoadLibrary(Client.Document.TemplateLibrary);

			base.OnClientBound(e);
		}

		public void Client_DocumentChanged(object sender, EventArgs e)
		{
			_LibraryExplorer.LoadLibrary(Client.Document.TemplateLibrary);
		}

		public void Client_BeforeOuterObjectChanged(object sender, EventArgs e)
		{
			// Runs before the switch, so Client.OuterObject is still the old object. The toolbox
			// comes to the front when a Template is being left.
			if (Client.OuterObject is Template)
				Client.BringToFront(this);
		}

		public void Client_OuterObjectChanged(object sender, EventArgs e)
		{
			// In a dialog workspace, both the toolbar and the context menus are turned off. The
			// library stays usable only while a Page is the outer object.
			_LibraryExplorer.Enabled= Client.OuterObject is Page;
			_LibraryExplorer.EnableToolbarPanel = !Client.WorkspaceIsDialog;
			_ShowContext = !Client.WorkspaceIsDialog;
		}

		public void LibraryExplorer_AddButtonClicked(object sender, EventArgs e)
		{
			// GetNewTemplateElement has already added the element to the library. A null result
			// means the user cancelled or the name was rejected, so nothing was added.
			TemplateLibraryElement newTE = GetNewTemplateElement();
			if (newTE == null)
				return;
			
			_LibraryExplorer.LoadLibrary(Client.Document.TemplateLibrary);

			this.Client.SetOuterObjectDialog(newTE.ContainedTemplate);
		}

		public void LibraryExplorer_EditButtonClicked(object sender, EventArgs e)
		{
			// A selected element that is not a TemplateLibraryElement makes this cast throw. A
			// null selection stays null and is ignored by EditTempLibElement.
			_CurrentTLE = (TemplateLibraryElement)_LibraryExplorer.SelectedLibraryElement;
			EditTempLibElement(sender, e);
		}

		public void LibraryExplorer_DeleteButtonClicked(object sender, EventArgs e)
		{
			_CurrentTLE = (TemplateLibraryElement)_LibraryExplorer.SelectedLibraryElement;
			DeleteTempLibElement(sender, e);
		}

		private TemplateLibraryElement GetNewTemplateElement()
		{
			NameChangeDialog ncDialog = new NameChangeDialog();
			ncDialog.NameValue = "";

			if (ncDialog.ShowDialog() == DialogResult.OK)
			{
				// Empty names and names already in the library are refused. For example, a second
				// "Home" shows the message and returns null. The template and its library element
				// both get the entered name.
				if (ncDialog.NameValue.Length > 0 && !Client.Document.TemplateLibrary.HasLibraryElement(ncDialog.NameValue))
				{
					Template newTemplate = new Template(Client.Document);
					TemplateLibraryElement newLE = new TemplateLibraryElement(Client.Document);

					newTemplate.Name = ncDialog.NameValue;
					newLE.ContainedTemplate = newTemplate;

					Client.Document.TemplateLibrary.AddElement(newLE);
					newLE.Name = ncDialog.NameValue;
					newLE.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[1];

					return newLE;
				}
				else
				{
					MessageBox.Show("The name you entered was invalid or is already in use.\nPlease try again.");
					return null;
				}
			}
			return null;
		}

		private void LibraryExplorer_LibraryBackgroundClickEvent(object sender, LibraryClickEventArgs e)
		{
			if (!_ShowContext) return;
			Client.ShowContextMenu(this, "Template Library", e.Location);
		}

		private void LibraryExplorer_LibraryItemClickEvent(object sender, LibraryItemClickEventArgs e)
		{
			if (!_ShowContext) return;
			_CurrentTLE = (TemplateLibraryElement)e.LibraryElement;

			Client.ShowContextMenu(this, "Template Library Element", e.Location);
		}

		private void ApplyToAllPages(object sender, EventArgs e)
		{
			// Nothing has been clicked yet, so there is no template to apply.
			if (_CurrentTLE == null)
				return;

			// Update all pages to use this template
			foreach (Node n in Client.Document.Sitemap.Tree.All)
			{
				Page p = Client.Document.Sitemap.GetPage(n);
				p.Diagram.ActiveTemplate = _CurrentTLE.ContainedTemplate;
			}

			// Update the screen
			Client.SetOuterObject(Client.OuterObject);
		}

		private void AddTempLibElement(object sender, EventArgs e)
		{
			LibraryExplorer_AddButtonClicked(this, e);
		}

		private void EditTempLibElement(object sender, EventArgs e)
		{
			// Blank elements are skipped by edit, delete and rename alike.
			if (_CurrentTLE == null || _CurrentTLE.IsBlank)
				return;

			this.Client.SetOuterObjectDialog(_CurrentTLE.ContainedTemplate);
		}

		private void DeleteTempLibElement(object sender, EventArgs e)
		{
			if (_CurrentTLE == null || _CurrentTLE.IsBlank)
				return;

			if (DialogResult.No == MessageBox.Show("Are you sure you want to delete " + _CurrentTLE.Name + "?\n" +
				"It cannot be undone.", "", MessageBoxButtons.YesNo))
				return;

			// Returns the name of a page that uses the template, or null when no page does. Only
			// an unused template is removed, and the explorer is reloaded after removal.
			string pageName = Client.Document.TemplateInUse(_CurrentTLE);

			if (pageName == null)
			{
				Client.Document.TemplateLibrary.RemoveElement(_CurrentTLE);
				_LibraryExplorer.LoadLibrary(Client.Document.TemplateLibrary);
			}
			else
				MessageBox.Show("This template is being used on the page " + pageName + ". " +
					"\r\nPlease remove all instances of the template before deleting it.");
		}

		private void RenameTempLibElement(object sender, EventArgs e)
		{
			if (_CurrentTLE == null || _CurrentTLE.IsBlank)
				return;

			NameChangeDialog ncDialog = new NameChangeDialog();
			ncDialog.NameValue = _CurrentTLE.Name;

			if (ncDialog.ShowDialog() == DialogResult.OK)
			{
				// The same name rule applies as when creating a template: the name must be
				// non-empty and not already in the library.
				if (ncDialog.NameValue.Length > 0 && !Client.Document.TemplateLibrary.HasLibraryElement(ncDialog.NameValue))
				{
					// The element and its contained template are renamed together, so both names
					// stay equal, as they are at creation.
					_CurrentTLE.Name = ncDialog.NameValue;
					_CurrentTLE.ContainedTemplate.Name = ncDialog.NameValue;
					_LibraryExplorer.LoadLibrary(Client.Document.TemplateLibrary);
				}
				else
					MessageBox.Show("The name you entered was invalid or is already in use.\nPlease try again.");
			}
		}
	}
}
