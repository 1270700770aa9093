using System.Collections;

namespace Quaratia.Ubiquity.Component.Commands
{
	/// <summary>
	/// The commands of a component, found by name.
	/// </summary>
	public class CommandCollection : CollectionBase
	{
		public void Add(Command command)
		{
			List.Add(command);
		}

		/// <summary>
		/// The command of that name, or null (as for the "" and "-" of separators).
		/// </summary>
		public Command this[string name]
		{
			get
			{
				foreach (Command command in List)
					if (command.Name == name)
						return command;
				return null;
			}
		}
	}
}
