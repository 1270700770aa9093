using System;

namespace Quaratia.Ubiquity.Component
{
	/// <summary>
	/// A component shown in a docked tool box window, which can be hidden.
	/// </summary>
	public interface IToolBox : IComponent
	{
		string Caption { get; }

		bool BoxVisible { get; set; }

		event EventHandler BoxVisibleChanged;
	}
}
