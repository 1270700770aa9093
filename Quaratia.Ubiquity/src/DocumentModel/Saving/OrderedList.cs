namespace Quaratia.Ubiquity.DocumentModel.Saving
{
	using System.Collections;
	using Quaratia.Ubiquity.DocumentModel.Saving;

	/// <summary>
	/// A list of values represented by a list of <see cref="Saveable"/>s.
	/// </summary>
	public class OrderedList : Saveable
	{
		/// <summary>
		///  ctor.
		/// </summary>
		public OrderedList(DocumentPersistenceContext ctx) : base(ctx)
		{
		}
		
		/// <summary>
		/// Internal mechanism for adding to the list.
		/// </summary>
		public void SaveEntry(Saveable s)
		{
			// Entries keep insertion order, and duplicates are allowed.
			_InternalList.Add(s);
		}
	
		/// <summary>
		/// Returns the list entries.
		/// </summary>
		public Saveable[] Entries
		{
			get
			{
				// A new array is built on every call, so changing it does not change the list.
				return (Saveable[]) _InternalList.ToArray(typeof(Saveable));
			}
		}
		private ArrayList _InternalList = new ArrayList();
	}
}
