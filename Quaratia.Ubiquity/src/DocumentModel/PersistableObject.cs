using System;
using System.Collections;

using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	/// <summary>
	/// The base class from which objects that can be persisted derive.
	/// </summary>
	/// <remarks>
	/// Objects come in two flavors - ones that live in documents and are
	/// loaded and saved with those documents, and ones that do not. PersistableObject
	/// consists of logic common to both - namely, the unique identifier that
	/// refer to an object whether or not that object is a member of a document.
	/// </remarks>
	public abstract class PersistableObject
	{
		// Private variables
		//
		private static Hashtable _DocumentTable = new Hashtable();

		private Guid _UniqueIdentifier;
		private PersistableDocument _ContainingDocument;

		#region GetObject(s) / ClearObjects

		/// <summary>
		/// Returns a lookup table of all the objects associated with a document.
		/// </summary>
		private static Hashtable GetObjectTable( PersistableDocument doc )
		{
			// A missing key and one left null by ClearObjects both give null here, so either way a
			// fresh empty table is created and stored.
			Hashtable table = _DocumentTable[doc] as Hashtable;
			if ( table == null )
			{
				table = new Hashtable();
				_DocumentTable[doc] = table;
			}

			return table;
		}

		/// <summary>
		/// Releases all objects associated with a document.
		/// </summary>
		public static void ClearObjects( PersistableDocument doc )
		{
			// The key stays with a null value; later lookups start an empty table, so objects
			// already built can no longer be found by GUID.
			_DocumentTable[doc] = null;
		}

		/// <summary>
		/// Returns a particular object associated with a document if one exists, else null.
		/// </summary>
		public static PersistableObject GetObject( PersistableDocument doc, Guid id )
		{
			Hashtable table = GetObjectTable( doc );
			// Null when the id is not registered in this document.
			PersistableObject obj = (PersistableObject) table[id];

			return obj;
		}

		/// <summary>
		/// Returns all the objects associated with a document.
		/// </summary>
		public static PersistableObject[] GetObjects( PersistableDocument doc )
		{
			Hashtable table = GetObjectTable( doc );
			int i = 0;
			// Sized from Count; the order follows Hashtable enumeration, not insertion.
			PersistableObject [] objs = new PersistableObject[table.Count];

			foreach ( PersistableObject o in table.Values )
				objs[i++] = o;

			return objs;
		}

		#endregion

		protected PersistableObject( PersistableDocument doc )
			: this( doc, Guid.NewGuid() )
		{
		}

		protected PersistableObject( PersistableDocument doc, Guid id )
		{
			if ( id == Guid.Empty )
				throw new InvalidOperationException( "Guids must not be empty" );
			// The cast compares references without going through the overloaded == operator.
			if ( (object) doc == null )
			{
				// A document is its own containing document, so it registers in its own table.
				if ( this is PersistableDocument )
					doc = (PersistableDocument) this;
				else
					throw new InvalidOperationException( "The containing document can only be null if the object is a document." );
			}

			// Must be set before SetUniqueId, which finds the table through ContainingDocument; a
			// null key would make Hashtable throw ArgumentNullException.
			_ContainingDocument = doc;
			SetUniqueId( id );
		}

		#region ISaveable Members / methods

		/// <summary>
		/// The type name of the object.
		/// </summary>
		public abstract string TypeName { get; }

		/// <summary>
		/// Saves state for this object.
		/// </summary>
		/// <param name="ctx">The context in which to save, which include things like XML info</param>
		public abstract void Save( DocumentSavingContext.ObjectSavingContext ctx );

		/// <summary>
		/// Loads state into this object.
		/// </summary>
		/// <param name="ctx">Information about the current state of the file format</param>
		public abstract void Load( DocumentLoadingContext.ObjectLoadingContext ctx );

		/// <summary>
		/// Returns the unique identifier (or GUID) associated with this object
		/// </summary>
		public virtual Guid UniqueIdentifier { get { return _UniqueIdentifier; } }

		/// <summary>
		/// Returns unique identifier for scripting.
		/// </summary>
		public virtual string UniqueIdentifierForScript { get { return ( 'u' + _UniqueIdentifier.ToString().Replace( "-", "" ) ); } }

		/// <summary>
		/// Sets unique identifier for persisting objects.
		/// </summary>
		protected virtual void SetUniqueIdentifier( Guid id ) { _UniqueIdentifier = id; }

		#endregion

		#region Static methods for comparison operators

		/// <summary>
		/// Indicates whether this instance and a specified object are equal.
		/// </summary>
		public override bool Equals( object o )
		{
			// Equality rests on the GUID alone, matching GetHashCode, so instances sharing a GUID
			// compare equal even across documents.
			if ( o == null ) return false;
			else if ( ! ( o is PersistableObject ) ) return false;
			else return ( ( (PersistableObject) o ).UniqueIdentifier.Equals( this.UniqueIdentifier ) );
		}

		/// <summary>
		/// Indicates whether two PersistableObjects are equal.
		/// </summary>
		public static bool operator==( PersistableObject d1, PersistableObject d2 )
		{
			// The null cases are settled first, so two nulls are equal and Equals is never called
			// on null.
			if ( ( ReferenceEquals( d1, null ) && ( !ReferenceEquals( d2, null ) ) ) ||
			     ( ( !ReferenceEquals( d1, null ) && ReferenceEquals( d2, null ) ) ) ) 
				return false;
			else if ( ReferenceEquals( d1, d2 ) ) return true;
			else return d1.Equals( d2 );
		}

		/// <summary>
		/// Indicates whether two PersistableObjects are unequal.
		/// </summary>
		public static bool operator!=( PersistableObject d1, PersistableObject d2 ) { return ( ! ( d1 == d2 ) ); }

		/// <summary>
		/// Returns a hash code based on this object's GUID, for use in hash tables and other data structures.
		/// </summary>
		public override int GetHashCode() { return this.UniqueIdentifier.GetHashCode(); }

		#endregion

		#region GUID / reference management

		private Hashtable GetObjectTable() { return PersistableObject.GetObjectTable( this.ContainingDocument ); }

		/// <summary>
		/// Resets the GUID associated with this object to a GUID passed in.
		/// </summary>
		/// <remarks>
		/// This method assumes that this object is effectively 'detached' from the document.
		/// </remarks>
		private void SetUniqueId( Guid id )
		{
			// A duplicate id replaces the earlier entry; the entry under any previous GUID is left
			// in place.
			_UniqueIdentifier = id;
			Hashtable table = GetObjectTable();
			table[id] = this;
		}

		/// <summary>
		/// Resets the GUID associated with this object to a random new one.
		/// </summary>
		/// <remarks>
		/// This method assumes that this object is effectively 'detached' from the document.
		/// </remarks>
		protected void ResetUniqueId()
		{
			Hashtable table = GetObjectTable();
			// Removes the old entry only if it still points at this instance, so an object that
			// took over the same GUID keeps its entry.
			if ( ReferenceEquals( table[_UniqueIdentifier], this ) )
				table.Remove( _UniqueIdentifier );
			SetUniqueId( Guid.NewGuid() );
		}

		#endregion

		/// <summary>
		/// Performs a shallow copy onto the target Persistable, excluding referential info
		/// </summary>
		protected PersistableObject CopyToDocument( PersistableDocument newDoc )
		{
			// MemberwiseClone copies the source's GUID and shares its reference fields; the
			// document is changed before the new GUID is set so the clone registers in newDoc, not
			// the source document.
			PersistableObject obj = (PersistableObject) this.MemberwiseClone();
			obj._ContainingDocument = newDoc;
			obj.SetUniqueId( Guid.NewGuid() );
			return obj;
		}

		/// <summary>
		/// Returns the document containing the PersistableObject.
		/// </summary>
		public PersistableDocument ContainingDocument { get { return _ContainingDocument; } }

		/// <summary>
		/// This string will be used when serializing IDs to XML to describe the property.
		/// </summary>
		public virtual string PropertyIdentifier { get { return TypeName; } }
	}
}
