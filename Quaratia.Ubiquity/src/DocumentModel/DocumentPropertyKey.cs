using System;
using System.Collections;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	/// <summary>
	/// Keys that are used to define object properties.
	/// </summary>
	public class DocumentPropertyKey : PersistableObject
	{
		public event PropertyDeletedEventHandler PropertyDeleted;

		public DocumentPropertyKey(PersistableDocument doc, string typeName) : base(doc)
		{
			_DocumentObjectTypeName = typeName;
		}
		/// <summary>
		/// Used when loading; the type name stays unset until Load fills it.
		/// </summary>
		public DocumentPropertyKey(PersistableDocument doc, Guid id) : base(doc, id)
		{
		}

		#region Public Features

		public string DocumentObjectTypeName
		{
			get { return _DocumentObjectTypeName; }
		}

		#endregion

		#region Public Copy Ops

		public DocumentPropertyKey Copy(PersistableDocument newDoc)
		{
			// Items are rebuilt through AddProperty, so the copy gets new items and a name map
			// matching its own list.
			DocumentPropertyKey toReturn = (DocumentPropertyKey)CopyToDocument(newDoc);
			toReturn._DocumentObjectTypeName = this._DocumentObjectTypeName;
			toReturn._KeyItems = new ArrayList();
			toReturn._NameIndexMap = new Hashtable();
			foreach( DocumentPropertyKeyItem item in  _KeyItems )
			{
				DocumentPropertyKeyItem newItem = toReturn.AddProperty(item.Name, item.Type);
				if(newItem != null)
					newItem.SelectListText = item.SelectListText;
			}
			return toReturn;
		}

		#endregion

		#region Key Modifications

		/// <summary>
		/// Add a new prperty definition to this key.
		/// </summary>
		/// <param name="name">Name of the property.</param>
		/// <param name="type">Variable type.</param>
		public DocumentPropertyKeyItem AddProperty(string name, DocumentDataType type)
		{
			//check for existing name
			foreach( DocumentPropertyKeyItem item in _KeyItems )
			{
				// Names are compared case-sensitively; a duplicate returns null and nothing is
				// added.
				if(item.Name.Equals(name))
					return null;
			}
			DocumentPropertyKeyItem keyItem = new DocumentPropertyKeyItem(ContainingDocument, name, type);
			int index = _KeyItems.Add(keyItem);
			// Invariant: _NameIndexMap maps each item name to its position in _KeyItems, so every
			// insert or removal must be followed by a refresh from the lowest changed index.
			_NameIndexMap[name] = index;
			return keyItem;
		}

		//delta is positive to move down, neg. to move up.
		public void MoveProperty(string name, int delta)
		{
			// An unknown name makes the unboxing throw; GetPropertyIndex is the lookup that
			// returns -1 instead.
			int index = (int)_NameIndexMap[name];
			// Moves past either end, and a delta of zero, are ignored.
			if( delta < 0 && index + delta >= 0 )
			{
				DocumentPropertyKeyItem item = (DocumentPropertyKeyItem)_KeyItems[index];
				_KeyItems.RemoveAt(index);
				_KeyItems.Insert(index + delta, item);
				// Moving up makes the new position the lowest changed one. Example: [A,B,C,D] with
				// D moved by -2 gives [A,D,B,C], refreshed from 1.
				ResetNameIndexMap(index + delta);
			}
			else if( delta > 0 && index + delta < _KeyItems.Count )
			{
				DocumentPropertyKeyItem item = (DocumentPropertyKeyItem)_KeyItems[index];
				_KeyItems.RemoveAt(index);
				_KeyItems.Insert(index + delta, item);
				// Moving down makes the old position the lowest changed one.
				ResetNameIndexMap(index);
			}
		}

		/// <summary>
		/// Reset the name to index mapping.
		/// </summary>
		/// <param name="startIndex">The lowest index that is out of order.</param>
		private void ResetNameIndexMap(int startIndex)
		{
			//reset indicies
			for( int i=startIndex; i<_KeyItems.Count; i++ )
			{
				DocumentPropertyKeyItem item = (DocumentPropertyKeyItem)_KeyItems[i];
				_NameIndexMap[item.Name] = i;
			}
		}

		/// <summary>
		/// Delete a property definition from this key.
		/// </summary>
		/// <param name="name">The propery name.</param>
		public void DeleteProperty(string name)
		{
			int index = (int)_NameIndexMap[name];
			DeleteProperty(index);
		}

		/// <summary>
		/// Delete a property by its index.
		/// </summary>
		/// <param name="index">Index of the property.</param>
		public void DeleteProperty(int index)
		{
			DocumentPropertyKeyItem item = (DocumentPropertyKeyItem)_KeyItems[index];
			_KeyItems.RemoveAt(index);
			// The deleted name must be dropped here because the refresh only rewrites names still
			// in the list.
			_NameIndexMap.Remove(item.Name);
			ResetNameIndexMap(index);
			// Raised after the key is updated, so handlers already see the property removed.
			if( PropertyDeleted != null )
				PropertyDeleted(this, new PropertyDeletedEventArgs(item.Name, item.Type));
		}

		#endregion

		#region Key Info

		/// <summary>
		/// Check if a property is defined in this key.
		/// </summary>
		/// <param name="name">Name of the property.</param>
		/// <returns>True if it is defined, false otherwise.</returns>
		public bool IsPropertyDefined(string name)
		{
			return GetPropertyIndex(name) >= 0;
		}

		/// <summary>
		/// Get the index of a property.
		/// </summary>
		/// <param name="name">Name of the property.</param>
		/// <returns>-1 if the name is not defined in this key, (positive) index of the property otherwise.</returns>
		public int GetPropertyIndex(string name)
		{
			object index = _NameIndexMap[name];
			return index == null ? -1 : (int)index;
		}

		public void ReorderProperty(string name, int newIndex)
		{
			int index = (int)_NameIndexMap[name];
			ReorderProperty(index, newIndex);
		}

		public void ReorderProperty(int oldIndex, int newIndex)
		{
			// newIndex counts positions after the item is taken out.
			DocumentPropertyKeyItem item = (DocumentPropertyKeyItem)_KeyItems[oldIndex];
			_KeyItems.RemoveAt(oldIndex);
			_KeyItems.Insert(newIndex, item);
			ResetNameIndexMap(Math.Min(oldIndex, newIndex));
		}

		/// <summary>
		/// Get a list of all the property names in this key.
		/// </summary>
		/// <returns>List of names.</returns>
		public string[] KeyNames
		{
			get
			{
				string[] names = new string[_KeyItems.Count];
				for( int i=0; i<names.Length; i++ )
				{
					names[i] = ((DocumentPropertyKeyItem)_KeyItems[i]).Name;
				}
				return names;
			}
		}

		/// <summary>
		/// Get a list of all the PropertyName objects in this key.
		/// </summary>
		public PropertyName[] PropertyNames
		{
			get
			{
				PropertyName[] names = new PropertyName[_KeyItems.Count];
				for( int i=0; i<names.Length; i++ )
				{
					names[i] = ((DocumentPropertyKeyItem)_KeyItems[i]).PropertyName;
				}
				return names;
			}
		}

		public int PropertyCount
		{
			get { return _KeyItems.Count; }
		}

		/// <summary>
		/// Get the PropertyName associated with a certain name in this key.
		/// </summary>
		/// <param name="name">Property name.</param>
		public PropertyName GetPropertyName(string name)
		{
			int index = (int)_NameIndexMap[name];
			return ((DocumentPropertyKeyItem)_KeyItems[index]).PropertyName;
		}

		public void GetPropertyInfo(int index, out string name, out DocumentDataType dataType)
		{
			DocumentPropertyKeyItem item = (DocumentPropertyKeyItem)_KeyItems[index];
			name = item.Name;
			dataType = item.Type;
		}

		/// <summary>
		/// Get the data type for a particular property.
		/// </summary>
		public DocumentDataType GetPropertyDataType(string name)
		{
			int index = (int)_NameIndexMap[name];
			return ((DocumentPropertyKeyItem)_KeyItems[index]).Type;
		}

		public string[] GetPropertySelectListItems(string name)
		{
			int index = (int)_NameIndexMap[name];
			return ((DocumentPropertyKeyItem)_KeyItems[index]).SelectListItems;
		}

		public string GetPropertySelectListText(string name)
		{
			int index = (int)_NameIndexMap[name];
			return ((DocumentPropertyKeyItem)_KeyItems[index]).SelectListText;
		}

		public void SetPropertySelectListText(string name, string text)
		{
			int index = (int)_NameIndexMap[name];
			((DocumentPropertyKeyItem)_KeyItems[index]).SelectListText = text;
		}

		public void RenameProperty(string oldName, string newName)
		{
			int index = (int)_NameIndexMap[oldName];
			((DocumentPropertyKeyItem)_KeyItems[index]).PropertyName.Name = newName;
			_NameIndexMap.Remove(oldName);
			// The old entry is removed first and the whole map rebuilt, which adds the new name at
			// the same index.
			ResetNameIndexMap(0);
		}

		#endregion

		#region Persistable Object Generic Methods Overrides

		public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
		{
			ctx.SaveEntry("propertykey-type", new Scalar(_DocumentObjectTypeName, ctx.DocumentContext));
			OrderedList items = new OrderedList(ctx.DocumentContext);
			ctx.SaveEntry("propertykey-items", items);
			foreach( DocumentPropertyKeyItem kI in _KeyItems )
			{
				items.SaveEntry(new ObjectReference(kI, ctx.DocumentContext));
			}
			KeyedDictionary indexMap = new KeyedDictionary(ctx.DocumentContext);
			ctx.SaveEntry("name-index", indexMap);
			// The map is saved as name to integer pairs and restored as is on load rather than
			// rebuilt.
			foreach( string name in _NameIndexMap.Keys )
			{
				indexMap.SaveEntry(
					new Scalar(name, ctx.DocumentContext),
					new Scalar(ScalarType.Integer, _NameIndexMap[name].ToString(), ctx.DocumentContext)
					);
			}
		}

		public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			_DocumentObjectTypeName = (string)((Scalar)ctx.GetEntry("propertykey-type")).Value;
			OrderedList keyItems = (OrderedList)ctx.GetEntry("propertykey-items");
			Saveable[] keyItemRefs = keyItems.Entries;
			foreach( Saveable item in keyItemRefs )
			{
				ObjectReference kI = (ObjectReference)item;
				_KeyItems.Add((DocumentPropertyKeyItem)kI.ReferredObject);
			}
			KeyedDictionary nameMap = (KeyedDictionary)ctx.GetEntry("name-index");
			foreach( Keyable keyName in nameMap.Keys )
			{
				_NameIndexMap[((Scalar)keyName).Value] = (int)((Scalar)(nameMap.GetEntry(keyName))).Value;
			}
		}

		public override string TypeName
		{
			get { return "Quaratia:PropertyKey"; }
		}

		#endregion

		private ArrayList _KeyItems = new ArrayList();
		private Hashtable _NameIndexMap = new Hashtable();
		private string _DocumentObjectTypeName;
	}
}
