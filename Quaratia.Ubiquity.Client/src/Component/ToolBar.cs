using System;
using System.Windows.Forms;
using Quaratia.Ubiquity.Component.Commands;

namespace Quaratia.Ubiquity.Component
{
	/// <summary>
	/// A component's toolbar: items built like menu items, the text being the button's tip. The
	/// window docks it at DockRow, DockCol.
	/// </summary>
	public class ToolBar : MenuItem
	{
		private int _DockRow;
		private int _DockCol;
		private bool _Visible = true;

		public event EventHandler VisibleChanged;

		public ToolBar(string text, MenuItem[] items) : base(text, items)
		{
		}

		public static ToolBar CreateToolBar(string name, string[] names, CommandCollection commands, string[] commandNames, int[] icons, ImageList imageList)
		{
			return new ToolBar(name, CreateMenuItems(names, commands, commandNames, imageList, icons));
		}

		public int DockRow
		{
			get
			{
				return _DockRow;
			}
			set
			{
				_DockRow = value;
			}
		}

		public int DockCol
		{
			get
			{
				return _DockCol;
			}
			set
			{
				_DockCol = value;
			}
		}

		public bool Visible
		{
			get
			{
				return _Visible;
			}
			set
			{
				if (_Visible == value)
					return;
				_Visible = value;
				if (VisibleChanged != null)
					VisibleChanged(this, EventArgs.Empty);
			}
		}
	}
}
