using System.Collections;
using System.Windows.Forms;
using Quaratia.Ubiquity.Component.Commands;

namespace Quaratia.Ubiquity.Component
{
	/// <summary>
	/// A menu entry: a command with its text and image, a separator ("-"), or a submenu holding
	/// further items. One item may be placed under several menus; the window builds the controls
	/// showing it each time a menu opens.
	/// </summary>
	public class MenuItem
	{
		private string _Text;
		private Command _Command;
		private ImageList _ImageList;
		private int _ImageIndex = -1;
		private ArrayList _MenuItems = new ArrayList();

		public MenuItem(string text, MenuItem[] items)
		{
			_Text = text;
			_MenuItems.AddRange(items);
		}

		public MenuItem(string text, Command command)
		{
			_Text = text;
			_Command = command;
		}

		public MenuItem(string text, Command command, ImageList imageList, int imageIndex)
		{
			_Text = text;
			_Command = command;
			_ImageList = imageList;
			_ImageIndex = imageIndex;
		}

		/// <summary>
		/// Builds the items of a menu from parallel arrays: text i, command named commandNames[i]
		/// (none for "" or "-"), image icons[i] (-1 for none).
		/// </summary>
		protected static MenuItem[] CreateMenuItems(string[] names, CommandCollection commands, string[] commandNames, ImageList imageList, int[] icons)
		{
			MenuItem[] items = new MenuItem[names.Length];
			for (int i = 0; i < names.Length; i++)
				items[i] = new MenuItem(names[i], commands[commandNames[i]], imageList, icons[i]);
			return items;
		}

		public void AddMenuItem(MenuItem item)
		{
			_MenuItems.Add(item);
		}

		public string Text
		{
			get
			{
				return _Text;
			}
		}

		public Command Command
		{
			get
			{
				return _Command;
			}
		}

		public ImageList ImageList
		{
			get
			{
				return _ImageList;
			}
		}

		public int ImageIndex
		{
			get
			{
				return _ImageIndex;
			}
		}

		public MenuItem[] MenuItems
		{
			get
			{
				return (MenuItem[])_MenuItems.ToArray(typeof(MenuItem));
			}
		}

		public bool IsSeparator
		{
			get
			{
				return _Text == "-";
			}
		}
	}
}
