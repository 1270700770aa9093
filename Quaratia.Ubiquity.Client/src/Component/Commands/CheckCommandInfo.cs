namespace Quaratia.Ubiquity.Component.Commands
{
	/// <summary>
	/// An on/off command; each click flips the value.
	/// </summary>
	public class CheckCommandInfo : CommandInfo
	{
		public CheckCommandInfo() : base(false)
		{
		}

		public CheckCommandInfo(bool value) : base(value)
		{
		}
	}
}
