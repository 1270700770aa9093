/*
 * Hosts an AnnLinkListEditor that fills the tool box, and registers three button commands and an
 * "Object Menu" context menu with Resources. The constructor must run InitializeCommands before
 * InitializeContextMenus, because the menu items look up the commands by name. Once a client is
 * bound, each change of its outer object loads the diagram of a PageFragment into the editor. A
 * right click on a list item opens the context menu at the click position.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using Quaratia.Ubiquity.Client;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.Component.Commands;

using MenuItem = Quaratia.Ubiquity.Component.MenuItem;
using ContextMenu = Quaratia.Ubiquity.Component.ContextMenu;

namespace Quaratia.Ubiquity.Client.ToolBoxes
{
	/// <summary>
	/// Tool box listing the footnotes of the current page.
	/// </summary>
	public class AnnLinkListToolbox : ToolBoxBase
	{
		private AnnLinkListEditor _AnnLinklistEditor = new AnnLinkListEditor();

        public AnnLinkListToolbox() : base()
		{
			ImageIndex = 6;

			// Docks the editor to fill the tool box, so it resizes along with the tool box.
			_AnnLinklistEditor.Dock = DockStyle.Fill;
          
            _AnnLinklistEditor.ListViewItemRightMouseDown += new MouseEventHandler(_AnnLinklistEditor_ListViewItemRightMouseDown);
                      
            Controls.Add(_AnnLinklistEditor);

            InitializeCommands();
            InitializeContextMenus();
        }

        /// <summary>
        /// The three arrays are parallel by index: name i, handler i and info i make one command. A
        /// name added here needs a handler and an info at the same position.
        /// </summary>
        private void InitializeCommands()
        {
            string[] commandNames = {
                "ObjectUp",
                "ObjectDown",
                "EditObject"
            };
            EventHandler[] handlers = {
                                        new EventHandler(Object_Up),
                                        new EventHandler(Object_Down),
                                        new EventHandler(Object_Edit)
            };
            CommandInfo[] infos = {
                                        new ButtonCommandInfo(),
                                        new ButtonCommandInfo(),
                                        new ButtonCommandInfo()
            };
            // The loop runs over handlers.Length, so all three arrays must have the same length.
            for (int i = 0; i < handlers.Length; i++)
                infos[i].ValueChanged += handlers[i];

            Resources.AddCommands(Command.CreateCommands(commandNames, infos));

        }

        private void InitializeContextMenus()
        {
            // GetCommandFromName finds "ObjectUp" only because InitializeCommands has already
            // registered it.
            MenuItem up = new MenuItem("Move &Up", Resources.GetCommandFromName("ObjectUp"), 
                ImageListContainer.LinkEditorMenuImageList, (int) LinkEditorMenuImages.MoveUp);

            MenuItem down = new MenuItem("Move &Down", Resources.GetCommandFromName("ObjectDown"),
                ImageListContainer.LinkEditorMenuImageList, (int) LinkEditorMenuImages.MoveDown);

            MenuItem[] menuItems = { up, down };

            // The menu name must match the string passed to ShowContextMenu in
            // _AnnLinklistEditor_ListViewItemRightMouseDown.
            ContextMenu contextMenu = new ContextMenu("Object Menu", menuItems);
            Resources.AddContextMenu(contextMenu);
        }

		/// <summary>
		/// Called when this object is bound to a client. Override to set up event handlers.
		/// </summary>
		/// <param name="e">The arguments.</param>
        protected override void OnClientBound(EventArgs e)
        {
            Client.OuterObjectChanged += new EventHandler(Client_OuterObjectChanged);
            base.OnClientBound(e);
        }

        public override string Caption
        {
            get
            {
                return "Footnotes";
            }
        }

        private void Client_OuterObjectChanged(object sender, EventArgs e)
        {
            // An outer object that is null or not a PageFragment clears the list.
            PageFragment fragment = Client.OuterObject as PageFragment;
            _AnnLinklistEditor.ContainedDiagram = fragment != null ? fragment.Diagram : null;
        }

        private void _AnnLinklistEditor_ListViewItemRightMouseDown(object sender, MouseEventArgs e)
        {
            // The mouse position is relative to the list view, so its offset in the editor is
            // added first, then PointToScreen converts the result from this tool box's
            // coordinates. A click at (10, 5) with the list view at (0, 24) becomes (10, 29)
            // before conversion.
            Client.ShowContextMenu(this, "Object Menu", PointToScreen(new Point(e.X + _AnnLinklistEditor.AnnLinkListViewLeft, e.Y + _AnnLinklistEditor.AnnLinkListViewTop)));
        }

        /// <summary>
        /// Button commands reach here through ValueChanged, and the reordering itself is done by
        /// the editor.
        /// </summary>
        private void Object_Up(object sender, EventArgs e)
        {
             _AnnLinklistEditor.MoveObjectUp();
        }

        private void Object_Down(object sender, EventArgs e)
        {
            _AnnLinklistEditor.MoveObjectDown();
        }

        private void Object_Edit(object sender, EventArgs e)
        {
        }
	}
}
