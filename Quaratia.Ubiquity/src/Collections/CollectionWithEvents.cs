using System;
using System.Collections;

namespace Quaratia.Ubiquity.Collections
{
	/// <summary>
	/// A CollectionBase that raises Inserted and Removed once an item has been added to or taken
	/// out of the list.
	/// </summary>
	public abstract class CollectionWithEvents : CollectionBase
	{
		public event CollectionChangedEventHandler Inserted;

		public event CollectionChangedEventHandler Removed;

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
