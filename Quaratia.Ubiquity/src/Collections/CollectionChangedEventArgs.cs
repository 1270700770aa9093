using System;

namespace Quaratia.Ubiquity.Collections 
{
	// The class to hold the event arguments
	public class CollectionChangedEventArgs 
	{
		/// <summary>
		/// Both fields are set only by the constructor, so handlers cannot change the index or
		/// value they receive.
		/// </summary>
		private int _Index;

		/// <summary>
		/// Gets the index (0 based) of the object that is about to be 
		/// added or removed.
		/// </summary>
		public int Index
		{
			get
			{
				return _Index;
			}
		}

		private object _Value;
		/// <summary>
		/// Returns the value of the item that was inserted or removed.
		/// </summary>
		public object Value
		{
			get
			{
				return _Value;
			}
		}

		/// <summary>
		/// Creates a new CollectionChangedEventArgs object.
		/// </summary>
		/// <param name="index">The index (0 based) of the objected that was inserted or removed.</param>
		/// <param name="val">The value of the item that was inserted or removed.</param>
		public CollectionChangedEventArgs(int index, object val) 
		{
			_Index = index;
			_Value = val;
		}
	}
}
