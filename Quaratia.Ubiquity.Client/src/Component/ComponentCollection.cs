using System.Collections;
using Quaratia.Ubiquity.Collections;

namespace Quaratia.Ubiquity.Component
{
	/// <summary>
	/// The components, tool boxes or workspaces of the client, telling when one is inserted or
	/// removed.
	/// </summary>
	public class ComponentCollection : CollectionBase
	{
		public event CollectionChangedEventHandler Inserted;
		public event CollectionChangedEventHandler Removed;

		public void Add(IComponent component)
		{
			List.Add(component);
		}

		public void Remove(IComponent component)
		{
			List.Remove(component);
		}

		public IComponent this[int index]
		{
			get
			{
				return (IComponent)List[index];
			}
		}

		protected override void OnInsertComplete(int index, object value)
		{
			if (Inserted != null)
				Inserted(this, new CollectionChangedEventArgs(index, value));
		}

		protected override void OnRemoveComplete(int index, object value)
		{
			if (Removed != null)
				Removed(this, new CollectionChangedEventArgs(index, value));
		}
	}
}
