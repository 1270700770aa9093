using System;

namespace Quaratia.Ubiquity.DocumentModel.Saving {
	/// <summary>
	/// A document persistence context is used to relate objects being saved to the state of their document.
	/// </summary>
	public class DocumentPersistenceContext
	{
		private PersistableDocument _Document;
		
		public DocumentPersistenceContext(PersistableDocument doc)
		{
			_Document = doc;
		}

		/// <summary>
		/// Sets the document; it can only be set while no document has been set yet.
		/// </summary>
		protected void SetDocument(PersistableDocument doc)
		{
			// A null document counts as unset, so a context built with null can be given its
			// document once; a second call throws.
			if (_Document == null)
				_Document = doc;
			else
				throw new InvalidOperationException("You cannot change the document once it has been set.");
		}

		/// <summary>
		/// The document this context belongs to.
		/// </summary>
		public PersistableDocument Document {
			get {
				return _Document;
			}
		}

		/// <summary>
		/// The constructor is internal, so this dictionary type can only be created from this
		/// assembly.
		/// </summary>
		public class ObjectPersistenceContext : KeyedDictionary
		{
			internal ObjectPersistenceContext(DocumentPersistenceContext ctx) : base(ctx) {}
		}
	}
}
