using System;

namespace Quaratia.Ubiquity.Component.Commands
{
	/// <summary>
	/// A named command shown by menu items and toolbar buttons; its info holds its state.
	/// </summary>
	public class Command
	{
		private string _Name;
		private CommandInfo _Info;
		private bool _Enabled = true;

		/// <summary>
		/// Raised when Enabled changes, for the items showing the command.
		/// </summary>
		internal event EventHandler EnabledChanged;

		public Command(string name, CommandInfo info)
		{
			_Name = name;
			_Info = info;
		}

		/// <summary>
		/// Pairs names and infos by index.
		/// </summary>
		public static Command[] CreateCommands(string[] names, CommandInfo[] infos)
		{
			Command[] commands = new Command[names.Length];
			for (int i = 0; i < names.Length; i++)
				commands[i] = new Command(names[i], infos[i]);
			return commands;
		}

		public string Name
		{
			get
			{
				return _Name;
			}
		}

		public CommandInfo Info
		{
			get
			{
				return _Info;
			}
		}

		public bool Enabled
		{
			get
			{
				return _Enabled;
			}
			set
			{
				if (_Enabled == value)
					return;
				_Enabled = value;
				if (EnabledChanged != null)
					EnabledChanged(this, EventArgs.Empty);
			}
		}
	}
}
