namespace Quaratia.Ubiquity.Component.Commands
{
	/// <summary>
	/// A list whose shown texts stand for values: text i of the list has value i. The command's
	/// value is the value, not the text.
	/// </summary>
	public class ListValueCommandInfo : ListCommandInfo
	{
		private string[] _Values;

		public ListValueCommandInfo(ListCommandInfoStyle style, string[] texts, string[] values, int width)
			: base(style, texts, width)
		{
			_Values = values;
		}

		public string[] Values
		{
			get
			{
				return _Values;
			}
		}
	}
}
