namespace Quaratia.Ubiquity.Component.Commands
{
	public enum ListCommandInfoStyle
	{
		DropDown,
		DropDownList
	}

	/// <summary>
	/// A command whose value is a text chosen from a list, or typed when the style is DropDown.
	/// </summary>
	public class ListCommandInfo : CommandInfo
	{
		private ListCommandInfoStyle _Style;
		private string[] _Items;
		private int _Width;

		public ListCommandInfo(ListCommandInfoStyle style, string[] items, int width) : base("")
		{
			_Style = style;
			_Items = items;
			_Width = width;
		}

		public ListCommandInfoStyle Style
		{
			get
			{
				return _Style;
			}
		}

		public virtual string[] Items
		{
			get
			{
				return _Items;
			}
		}

		public int Width
		{
			get
			{
				return _Width;
			}
		}
	}
}
