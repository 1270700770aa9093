using System.Windows.Forms;

namespace Quaratia.Ubiquity.Component.Commands
{
	/// <summary>
	/// A key with its modifiers (Control, Alt, Shift, or none) that carries out a command.
	/// </summary>
	public class CommandShortcut
	{
		private Keys _Keys;

		public CommandShortcut(Keys modifiers, Keys key)
		{
			_Keys = modifiers | key;
		}

		public Keys Keys
		{
			get
			{
				return _Keys;
			}
		}
	}
}
