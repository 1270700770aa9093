/*
 * Gathers what a component offers to the window: its commands, found by name, and its menus,
 * context menus and toolbars, kept in the order they are added. The lists are exposed as
 * ICollection, which has no Add, so additions go through the Add methods below.
 */
using System.Collections;
using Quaratia.Ubiquity.Component.Commands;

namespace Quaratia.Ubiquity.Component
{
	/// <summary>
	/// What a component brings to the window: its commands, menus, context menus and toolbars.
	/// </summary>
	public class ComponentResources
	{
		private CommandCollection _Commands = new CommandCollection();
		private ArrayList _Menus = new ArrayList();
		private ArrayList _ContextMenus = new ArrayList();
		private ArrayList _ToolBars = new ArrayList();

		public CommandCollection Commands
		{
			get
			{
				return _Commands;
			}
		}

		public ICollection Menus
		{
			get
			{
				return _Menus;
			}
		}

		public ICollection ContextMenus
		{
			get
			{
				return _ContextMenus;
			}
		}

		public ICollection ToolBars
		{
			get
			{
				return _ToolBars;
			}
		}

		public void AddCommands(Command[] commands)
		{
			foreach (Command command in commands)
				_Commands.Add(command);
		}

		/// <summary>
		/// Returns null when no command has the name, as for separators.
		/// </summary>
		public Command GetCommandFromName(string name)
		{
			return _Commands[name];
		}

		public void AddMenu(Menu menu)
		{
			_Menus.Add(menu);
		}

		public void AddContextMenu(ContextMenu menu)
		{
			_ContextMenus.Add(menu);
		}

		public void AddToolBar(ToolBar toolBar)
		{
			_ToolBars.Add(toolBar);
		}
	}
}
