using System;
using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.Component.Commands;
using Quaratia.Ubiquity.Collections;
using System.Collections;

namespace Quaratia.Ubiquity.Client.Menus
{
    /// <summary>
    /// Provides a set of common menus.
    /// </summary>
    /// <remarks>
    /// The common menus include the View menu, and its submenus: the ToolBoxes and ToolBars menu.
    /// 
    /// A common use of this object is to create a new BaseMenus object and add it at some point to <see cref="IClient.Resources"/>. 
    /// Whenever a new component is added to <see cref="IClient.Components"/> or a new tool box is added to 
    /// <see cref="IClient.ToolBoxes"/>, this class will automatically update the ToolBoxes / ToolBars menus.
    /// </remarks>
    public class BaseMenus : ComponentBase
    {
        
        private Menu _ViewMenu;
        private MenuItem _ToolBarsMenuItem;

        /// <summary>
        /// Initializes a new instance of the BaseMenus class.
        /// </summary>
        public BaseMenus()
        {
            _ToolBarsMenuItem = new MenuItem(@"&Toolbars", new MenuItem[0]);

            _ViewMenu = new Menu(@"&View", new MenuItem[1] {_ToolBarsMenuItem}, MenuMergeType.Add);
            _ViewMenu.MergeOrder = 2;

            // The View menu is registered with the component's resources, with merge type Add,
            // before any item is placed under Reset Windows.
            this.Resources.AddMenu(_ViewMenu);

            AddResetMenuItem();
        }

        private void AddResetMenuItem()
        {
            ButtonCommandInfo info = new ButtonCommandInfo();

            info.Click += new EventHandler(ResetToolboxes_Clicked);

            Command command = new Command("ResetToolboxes", info);

            // This item is added after the Toolbars submenu, so it appears second in the View
            // menu.
            MenuItem item = new MenuItem("&Reset Windows", command);

            MenuItem separator = new MenuItem(@"-", (Command)null);

            MenuItem separator2 = new MenuItem(@"-", (Command)null);

            _ViewMenu.AddMenuItem(item);
        }

        /// <summary>
        /// Overrides the call to the base class. Adds event handlers to 
        /// <see cref="IClient.ToolBoxes"/> and <see cref="IClient.Components"/> 
        /// to modify the ToolBars and ToolBoxes menu.
        /// </summary>
        protected override void OnClientBound(EventArgs e)
        {
            // Handlers are attached only once a client is bound, so items exist only for boxes and
            // components inserted after binding.
            this.Client.ToolBoxes.Inserted += new CollectionChangedEventHandler(ToolBoxes_Inserted);
            this.Client.ToolBoxes.Removed += new CollectionChangedEventHandler(ToolBoxes_Removed);

            this.Client.Components.Inserted += new CollectionChangedEventHandler(Components_Inserted);
            this.Client.Components.Removed += new CollectionChangedEventHandler(Components_Removed);

            base.OnClientBound(e);
        }

        #region Tool Boxes

        // Maps from command infos to their tool boxes
        private Hashtable _CommandInfoToToolBoxes = new Hashtable();

        // Maps from tool boxes to command infos
        private Hashtable _ToolBoxesToCommandInfos = new Hashtable();

        private Hashtable _ToolBoxMenuItems = new Hashtable();

        private void ToolBoxes_Inserted(object sender, CollectionChangedEventArgs e)
        {
            IToolBox toolBox = (IToolBox)e.Value;

            toolBox.BoxVisibleChanged += new EventHandler(ToolBox_BoxVisibleChanged);

            // The check state starts equal to the box's visibility, so the first toggle from the
            // menu flips the current state.
            CommandInfo info = new CheckCommandInfo(toolBox.BoxVisible);

            info.ValueChanged += new EventHandler(ToolBoxCommandInfo_ValueChanged);

            // Both maps are kept in step: one serves menu-to-box updates, the other box-to-menu
            // updates.
            _CommandInfoToToolBoxes[info] = toolBox;
            _ToolBoxesToCommandInfos[toolBox] = info;

            Command command = new Command(toolBox.Caption, info);

            MenuItem item = new MenuItem(toolBox.Caption, command);

            // Tool boxes go straight into the View menu, after the Reset Windows item and after
            // any earlier boxes.
            _ViewMenu.AddMenuItem(item);
        }

        private void ToolBoxes_Removed(object sender, CollectionChangedEventArgs e)
        {
        }

        private void ToolBoxCommandInfo_ValueChanged(object sender, EventArgs e)
        {
            CommandInfo info = (CommandInfo) sender;

            IToolBox toolBox = (IToolBox) _CommandInfoToToolBoxes[info];

            toolBox.BoxVisible = (bool) info.Value;
        }

        private void ToolBox_BoxVisibleChanged(object sender, EventArgs e)
        {
            IToolBox toolBox = (IToolBox)sender;

            CommandInfo info = (CommandInfo) _ToolBoxesToCommandInfos[toolBox];

            // The check is what stops the loop: setting the value raises ValueChanged, which sets
            // BoxVisible again and raises this event once more.
            if ((bool)info.Value != toolBox.BoxVisible)
                info.SetValue(toolBox.BoxVisible);
        }

        #endregion        

        #region Tool Bars

        // Maps from CommandInfo to toolbar
        private Hashtable _CommandInfoToToolBars = new Hashtable();

        // Maps from toolbar to CommandInfo
        private Hashtable _ToolBarsToCommandInfos = new Hashtable();

        private void Components_Inserted(object sender, CollectionChangedEventArgs e)
        {
            IComponent component = (IComponent)e.Value;

            // Only toolbars present at insertion time are listed; toolbars added to the component
            // afterwards get no menu item.
            foreach (ToolBar toolBar in component.Resources.ToolBars)
            {
                toolBar.VisibleChanged += new EventHandler(ToolBar_VisibleChanged);

                CommandInfo info = new CheckCommandInfo(toolBar.Visible);

                info.ValueChanged += new EventHandler(ToolBarCommandInfo_ValueChanged);

                _CommandInfoToToolBars[info] = toolBar;
                _ToolBarsToCommandInfos[toolBar] = info;

                Command command = new Command(toolBar.Text, info);

                MenuItem item = new MenuItem(toolBar.Text, command);

                // Toolbars are listed under the Toolbars submenu, not in the View menu itself.
                _ToolBarsMenuItem.AddMenuItem(item);
            }
        }

        private void Components_Removed(object sender, CollectionChangedEventArgs e)
        {
        }        

        private void ToolBarCommandInfo_ValueChanged(object sender, EventArgs e)
        {
            CommandInfo info = (CommandInfo)sender;

            ToolBar toolBar = (ToolBar)_CommandInfoToToolBars[info];

            toolBar.Visible = (bool) info.Value;
        }

        private void ToolBar_VisibleChanged(object sender, EventArgs e)
        {
            ToolBar menuItem = (ToolBar)sender;

            CommandInfo info = (CommandInfo) _ToolBarsToCommandInfos[menuItem];

            // Same guard as for tool boxes, so a visibility change and the check state never
            // trigger each other without end.
            if ((bool)info.Value != menuItem.Visible)
                info.SetValue(menuItem.Visible);
        }

        #endregion

        #region Other

        private void ResetToolboxes_Clicked(object sender, EventArgs e)
        {
            Client.ResetToolboxes();
        }

        #endregion
    }
}
