using System.Collections;

namespace Quaratia.Ubiquity.DocumentModel.Saving {
	/// <summary>
	/// A KeyedDictionary is a simple class.  It is designed to be subclassed.  By itself, it exposes a simple
	/// Saveable dictionary whose keys are Keyable and whose values are Saveable.
	/// </summary>
	public class KeyedDictionary : Saveable
	{
		private Hashtable _InternalDictionary = new Hashtable();
		
		public KeyedDictionary(DocumentPersistenceContext ctx) : base(ctx) {}

		public virtual void SaveEntry(Keyable key, Saveable val)
		{
			// The indexer replaces an existing entry for an equal key, so duplicates overwrite
			// instead of throwing.
			_InternalDictionary[key] = val;
		}

		public virtual void SaveEntry(string key, Saveable val)
		{
			SaveEntry(new Scalar(key, DocumentContext), val);
		}

		public virtual void SaveEntry(string key, string val)
		{
			SaveEntry(new Scalar(key, DocumentContext), new Scalar(val, DocumentContext));
		}

		public virtual Saveable GetEntry(Keyable key)
		{
			return (Saveable)_InternalDictionary[key];
		}

		public virtual Saveable GetEntry(string key)
		{
			// Lookup by string finds an entry only if Scalar equality and hashing match a Scalar
			// stored under the same text.
			return GetEntry(new Scalar(key, DocumentContext));
		}

		public virtual Keyable[] Keys
		{
			get
			{
				// Order follows the hashtable, not insertion; an empty dictionary returns an empty
				// array.
				Keyable[] keys = new Keyable[_InternalDictionary.Count];
				int i = 0;
				foreach(Keyable key in _InternalDictionary.Keys) keys[i++] = key;
				
				return keys;
			}
		}
	}
}
