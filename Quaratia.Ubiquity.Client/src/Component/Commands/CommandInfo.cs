using System;

namespace Quaratia.Ubiquity.Component.Commands
{
	/// <summary>
	/// The state behind a command. A change made by the user (a click, a choice in a list) sets the
	/// value and raises ValueChanged; SetValue pushes state from code and only refreshes the menus
	/// and toolbars showing it.
	/// </summary>
	public abstract class CommandInfo
	{
		private object _Value;

		public event EventHandler ValueChanged;

		/// <summary>
		/// Raised by SetValue, for the menu and toolbar items that show the value.
		/// </summary>
		internal event EventHandler ValueSet;

		protected CommandInfo(object value)
		{
			_Value = value;
		}

		public object Value
		{
			get
			{
				return _Value;
			}
		}

		public void SetValue(object value)
		{
			_Value = value;
			if (ValueSet != null)
				ValueSet(this, EventArgs.Empty);
		}

		/// <summary>
		/// Called by a menu or toolbar item when the user changes the value.
		/// </summary>
		internal virtual void Execute(object value)
		{
			SetValue(value);
			if (ValueChanged != null)
				ValueChanged(this, EventArgs.Empty);
		}
	}
}
