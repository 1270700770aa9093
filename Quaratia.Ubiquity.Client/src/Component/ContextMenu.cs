using System.Windows.Forms;
using Quaratia.Ubiquity.Component.Commands;

namespace Quaratia.Ubiquity.Component
{
	/// <summary>
	/// A context menu; its text is the name IClient.ShowContextMenu finds it by.
	/// </summary>
	public class ContextMenu : MenuItem
	{
		public ContextMenu(string name, MenuItem[] items) : base(name, items)
		{
		}

		public static ContextMenu CreateContextMenu(string name, string[] names, CommandCollection commands, string[] commandNames, ImageList imageList, int[] icons)
		{
			return new ContextMenu(name, CreateMenuItems(names, commands, commandNames, imageList, icons));
		}
	}
}
