namespace Quaratia.Ubiquity.DocumentModel.Saving
{
	using System;
	using Quaratia.Ubiquity.DocumentModel.Saving;

	/// <summary>
	/// A <see cref="Keyable"/> subclass which is essentially an indirect pointer to another
	/// <see cref="PersistableObject"/>.
	/// </summary>
	public class ObjectReference : Keyable
	{
		/// <summary>
		///  ctor.
		/// </summary>
		public ObjectReference(PersistableObject uio, DocumentPersistenceContext ctx) : this(ctx)
		{
			// A null object becomes the nil reference.
			_ReferredObjectId = (uio == null) ? Guid.Empty : uio.UniqueIdentifier;
		}

		/// <summary>
		///  ctor.
		/// </summary>
		public ObjectReference(Guid objId, DocumentPersistenceContext ctx) : this(ctx)
		{
			_ReferredObjectId = objId;
		}
		
		/// <summary>
		/// private ctor
		/// </summary>
		/// <param name="ctx"></param>
		private ObjectReference(DocumentPersistenceContext ctx) : base(ctx)
		{}

		/// <summary>
		/// Returns the id of the object referred to.
		/// </summary>
		public Guid ReferredObjectId
		{
			get
			{
				return _ReferredObjectId;
			}
		}

		/// <summary>
		/// Returns the object referred to, looked up in the document of the
		/// <see cref="DocumentPersistenceContext"/>, or null for a "nil" reference.
		/// </summary>
		public PersistableObject ReferredObject
		{
			get
			{
				// The object is looked up again on every access, not cached, so the result depends
				// on what the document holds at that moment.
				return this.IsNull ? null : PersistableObject.GetObject(DocumentContext.Document, _ReferredObjectId);
			}
		}

		/// <summary>
		/// Override from <see cref="Keyable.KeyValue"/>; returns the id of the <see cref="PersistableObject"/>
		/// that is referred to.
		/// </summary>
		protected override object KeyValue
		{
			get
			{
				// Two references to the same identifier are equal keys, so a dictionary keeps only
				// one of them.
				return _ReferredObjectId;
			}
		}
		
		/// <summary>
		/// Returns if this is a "nil" reference.
		/// </summary>
		public bool IsNull
		{
			get
			{
				// The nil reference is skipped when the saving context walks references to decide
				// what to keep.
				return _ReferredObjectId == Guid.Empty;
			}
		}
			

		/// <summary>
		/// private.
		/// </summary>
		private Guid _ReferredObjectId;
	}
}
