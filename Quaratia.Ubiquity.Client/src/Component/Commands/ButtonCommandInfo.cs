using System;

namespace Quaratia.Ubiquity.Component.Commands
{
	/// <summary>
	/// A command carried out by a click, optionally by a shortcut key too.
	/// </summary>
	public class ButtonCommandInfo : CommandInfo
	{
		private CommandShortcut _Shortcut;

		public event EventHandler Click;

		public ButtonCommandInfo() : base(null)
		{
		}

		public ButtonCommandInfo(CommandShortcut shortcut) : base(null)
		{
			_Shortcut = shortcut;
		}

		public CommandShortcut Shortcut
		{
			get
			{
				return _Shortcut;
			}
		}

		internal override void Execute(object value)
		{
			if (Click != null)
				Click(this, EventArgs.Empty);
			base.Execute(value);
		}
	}
}
