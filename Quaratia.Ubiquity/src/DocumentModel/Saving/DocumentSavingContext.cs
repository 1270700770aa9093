namespace Quaratia.Ubiquity.DocumentModel.Saving
{
	using System;
	using System.Collections;

	/// <summary>
	/// This abstract class represents a <see cref="DocumentPersistenceContext"/> in which data is being saved.
	/// It can be subclassed to save to a generic medium, or may be subclassed to save to a particular medium
	/// such as an XML file.
	/// </summary>
	/// <remarks>
	/// It is effectively a Template Method, with the discovery/save loop being the template.
	/// </remarks>
	public abstract class DocumentSavingContext : DocumentPersistenceContext
	{	
		/// <summary>
		/// This method simply calls the abstract save method.
		/// </summary>
		public void Save()
		{
			// The array holds only the contexts left after compaction. Its order follows Hashtable
			// enumeration, not the order in which objects were found.
			ObjectSavingContext[] contexts = new ObjectSavingContext[_ObjectContexts.Count];
			int i = 0;
			foreach (ObjectSavingContext ctx in _ObjectContexts.Values)
				contexts[i++] = ctx;
			Save(contexts);
		}
		
		/// <summary>
		/// A default method used to populate the <see cref="_ObjectContexts"/> collection.
		/// </summary>
		public void GetContexts()
		{
			foreach (PersistableObject uio in PersistableObject.GetObjects(Document))
			{
				ObjectSavingContext ctx = GetContext(uio);
				// Contexts are keyed by object, so an object returned twice keeps only its last
				// context.
				_ObjectContexts[uio] = ctx;
				if (uio.Equals(this.Document))
					_DocumentObjectSavingContext = ctx;
			}
			// Compaction reads other objects' saved data, so every context must be built before it
			// runs.
			CompactContexts();
		}
		
		/// <summary>
		/// Creates an <see cref="ObjectSavingContext"/> and lets the given object save its data into it.
		/// </summary>
		private ObjectSavingContext GetContext(PersistableObject uio)
		{
			// Constructing the context makes the object save its data at once.
			ObjectSavingContext ctx = new ObjectSavingContext(this);
			((IPrivateObjectSavingContext) ctx).SetPersistableObject(uio);
			return ctx;
		}
		
		/// <summary>
		/// Clears <see cref="ObjectSavingContext"/>s from the
		/// <see cref="_ObjectContexts"/>
		/// that would not be saved during an actual save (anything not referenced somewhere by the
		/// <see cref="_DocumentObjectSavingContext"/>).
		/// </summary>
		private void CompactContexts()
		{
			Hashtable refTable = new Hashtable();
			refTable[this.Document] = new object();
			FillObjectReferenceTable(refTable, _DocumentObjectSavingContext);
			// The keys are copied first because removing from a Hashtable while enumerating its
			// Keys throws.
			ArrayList doomedKeys = new ArrayList(_ObjectContexts.Keys);
			foreach (PersistableObject uio in doomedKeys)
			{
				if (!refTable.ContainsKey(uio))
					_ObjectContexts.Remove(uio);
			}
		}

		/// <summary>
		/// A recursive method which records in the table every <see cref="PersistableObject"/> that is
		/// referenced, directly or through the saved data of referenced objects, by the given <see cref="Saveable"/>.
		/// </summary>
		private void FillObjectReferenceTable(Hashtable refTable, Saveable s)
		{
			// Scalars and binary data hold no object references, so the walk ends here.
			if (s is Scalar || s is BinaryData)
				return;
			if (s is ObjectReference)
			{
				ObjectReference reference = s as ObjectReference;
				// The table doubles as a visited set, so cycles end and each object is walked
				// once. Nil references are skipped.
				if (!reference.IsNull && !refTable.ContainsKey(reference.ReferredObject))
				{
					refTable[reference.ReferredObject] = new object();
					// The walk continues into the referred object's own saved data, found by
					// object in the context table.
					FillObjectReferenceTable(refTable, (Saveable) _ObjectContexts[reference.ReferredObject]);
				}
			}
			else if (s is OrderedList)
			{
				foreach (Saveable entry in ((OrderedList) s).Entries)
					FillObjectReferenceTable(refTable, entry);
			}
			else if (s is KeyedDictionary)
			{
				KeyedDictionary dic = s as KeyedDictionary;
				foreach (Keyable k in dic.Keys)
				{
					// Keys are walked too, because a dictionary key can itself be an
					// ObjectReference.
					FillObjectReferenceTable(refTable, k);
					FillObjectReferenceTable(refTable, dic.GetEntry(k));
				}
			}
			else
				throw new InvalidOperationException("Unrecognized Saveable Type.");
		}

		/// <summary>
		///  ctor.
		/// </summary>
		protected DocumentSavingContext(PersistableDocument doc) : base(doc)
		{
			// Contexts are built, and objects save their data, during construction. Changes made
			// to the document afterwards do not reach Save().
			GetContexts();
		}

		/// <summary>
		/// Writes the given <see cref="ObjectSavingContext"/>s, which hold the saved data of the
		/// <see cref="PersistableObject"/>s, to the subclass-defined outlet.
		/// </summary>
		protected abstract void Save(ObjectSavingContext[] contexts);
	
		/// <summary>
		/// Holds the data saved by a single <see cref="PersistableObject"/>.
		/// </summary>
		public class ObjectSavingContext : ObjectPersistenceContext, IPrivateObjectSavingContext
		{
			/// <summary>
			///  ctor.
			/// </summary>
			internal ObjectSavingContext(DocumentSavingContext ctx) : base(ctx)
			{
			}

			/// <summary>
			/// private.
			/// </summary>
			void IPrivateObjectSavingContext.SetPersistableObject(PersistableObject uio)
			{
				_SavedObject = uio;
				// The object is recorded before it saves, so SavedObject is already set while Save
				// runs.
				uio.Save(this);
			}

			/// <summary>
			/// Returns the saved object.
			/// </summary>
			public PersistableObject SavedObject
			{
				get
				{
					return _SavedObject;
				}
			}

			/// <summary>
			/// private.
			/// </summary>
			private PersistableObject _SavedObject;
		}
		
		/// <summary>
		/// This interface's sole purpose is to provide for the method which saves a <see cref="PersistableObject"/>
		/// while being uncallable
		/// from any class other
		/// than <see cref="DocumentSavingContext"/> or its inheritances.
		/// </summary>
		private interface IPrivateObjectSavingContext
		{
			/// <summary>
			/// private.
			/// </summary>
			void SetPersistableObject(PersistableObject uio);
		}
		
		/// <summary>
		/// The <see cref="ObjectSavingContext"/> for the <see cref="DesignDocument"/>.
		/// </summary>
		/// <remarks>
		/// It is the starting point when finding the objects that are referenced and therefore saved.
		/// </remarks>
		private ObjectSavingContext _DocumentObjectSavingContext;
	
		/// <summary>
		/// A list of the object saving contexts which need to be saved.
		/// </summary>
		private Hashtable _ObjectContexts = new Hashtable();
	}
}
