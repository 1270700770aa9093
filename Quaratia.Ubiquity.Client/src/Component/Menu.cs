using System.Windows.Forms;
using Quaratia.Ubiquity.Component.Commands;

namespace Quaratia.Ubiquity.Component
{
	/// <summary>
	/// How a component's menu joins the main menu.
	/// </summary>
	public enum MenuMergeType
	{
		/// <summary>
		/// The menu is added to the main menu at its merge order.
		/// </summary>
		Add
	}

	/// <summary>
	/// A menu of a component. Those with ShowInMainMenu appear in the main menu, ordered by
	/// MergeOrder; the others serve only as submenus.
	/// </summary>
	public class Menu : MenuItem
	{
		private int _MergeOrder;
		private bool _ShowInMainMenu = true;

		public Menu(string text, MenuItem[] items, MenuMergeType mergeType) : base(text, items)
		{
		}

		public static Menu CreateMenu(string text, int mergeOrder, string[] names, CommandCollection commands, string[] commandNames, ImageList imageList, int[] icons)
		{
			Menu menu = CreateMenu(text, names, commands, commandNames, imageList, icons);
			menu._MergeOrder = mergeOrder;
			return menu;
		}

		public static Menu CreateMenu(string text, string[] names, CommandCollection commands, string[] commandNames, ImageList imageList, int[] icons)
		{
			return new Menu(text, CreateMenuItems(names, commands, commandNames, imageList, icons), MenuMergeType.Add);
		}

		public int MergeOrder
		{
			get
			{
				return _MergeOrder;
			}
			set
			{
				_MergeOrder = value;
			}
		}

		public bool ShowInMainMenu
		{
			get
			{
				return _ShowInMainMenu;
			}
			set
			{
				_ShowInMainMenu = value;
			}
		}
	}
}
