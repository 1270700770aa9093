namespace Quaratia.Ubiquity.Component.Commands
{
	public enum ListCommandInfoStyle
	{
		DropDown
	}

	/// <summary>
	/// A command whose value is a text chosen from a list or typed (the one style, DropDown).
	/// </summary>
	public class ListCommandInfo : CommandInfo
	{
		private string[] _Items;
		private int _Width;

		public ListCommandInfo(ListCommandInfoStyle style, string[] items, int width) : base("")
		{
			_Items = items;
			_Width = width;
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
