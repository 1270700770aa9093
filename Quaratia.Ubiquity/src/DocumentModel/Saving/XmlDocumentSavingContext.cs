namespace Quaratia.Ubiquity.DocumentModel.Saving
{
	using System;
	using System.Xml;

	/// <summary>
	/// A <see cref="DocumentSavingContext"/> which uses and <see cref="XmlDocument"/> as the outlet
	/// and inlet for data saved from its <see cref="PersistableObject"/> instances.
	/// </summary>
	public class XmlDocumentSavingContext : DocumentSavingContext
	{
		/// <summary>
		///  ctor.
		/// </summary>
		public XmlDocumentSavingContext(DesignDocument doc, XmlDocument xmlDoc) : base(doc)
		{
			// This runs after the base constructor, so the contexts and saved data already exist.
			_RootDocument = xmlDoc;
			// Existing content is cleared because an XmlDocument may hold only one root element.
			_RootDocument.RemoveAll();
			_DocumentNode = xmlDoc.CreateElement("DesignDocument");
			_RootDocument.AppendChild(_DocumentNode);
			_ObjectListNode = xmlDoc.CreateElement("ObjectList");
			_DocumentNode.AppendChild(_ObjectListNode);
		}

		/// <summary>
		/// Override; calls <see cref="SaveObject"/> for each context.
		/// </summary>
		protected override void Save(ObjectSavingContext[] contexts)
		{
			// Only the XmlDocument in memory is filled; writing it to a file is left to the
			// caller.
			foreach (ObjectSavingContext ctx in contexts)
				SaveObject(ctx);
		}
		
		/// <summary>
		/// Saves the dictionary that results from the object saving context.
		/// </summary>
		private void SaveObject(ObjectSavingContext ctx)
		{
			PersistableObject uio = ctx.SavedObject;
			XmlNode objNode = _RootDocument.CreateElement("Object");
			_ObjectListNode.AppendChild(objNode);
			XmlAttribute objId = _RootDocument.CreateAttribute("UniqueIdentifier");
			// The default Guid format is what new Guid(string) reads back on loading.
			objId.Value = uio.UniqueIdentifier.ToString();
			objNode.Attributes.Append(objId);
			XmlAttribute typeName = _RootDocument.CreateAttribute("TypeName");
			// This value must match a case in the switch of ObjectLoadingContext.
			typeName.Value = uio.TypeName;
			objNode.Attributes.Append(typeName);

			// Entries go directly under Object with no Dictionary element, which is what
			// LoadObjectData expects.
			SaveDictionaryValuesTo(objNode, ctx);
		}
		
		/// <summary>
		/// Saves <see cref="Saveable"/> object to XML.
		/// </summary>
		private void SaveSaveableIn(XmlNode n, Saveable s)
		{
			// A new Saveable kind needs a branch here, in LoadSaveable and in
			// FillObjectReferenceTable.
			if (s is KeyedDictionary)
				SaveDictionaryIn(n, (KeyedDictionary) s);
			else if (s is OrderedList)
				SaveListIn(n, (OrderedList) s);
			else if (s is Scalar)
				SaveScalarIn(n, (Scalar) s);
			else if (s is ObjectReference)
				SaveReferenceIn(n, (ObjectReference) s);
			else if (s is BinaryData)
				SaveBinaryDataIn(n, s as BinaryData);
			else
				throw new InvalidOperationException("Unrecognized Saveable Type");
		}
		
		/// <summary>
		/// Saves a dictionary object to XML.
		/// </summary>
		private void SaveDictionaryIn(XmlNode n, KeyedDictionary d)
		{
			XmlNode node = _RootDocument.CreateElement("Dictionary");
			n.AppendChild(node);
			SaveDictionaryValuesTo(node, d);
		}
		
		/// <summary>
		/// Saves a dictionary value into a dictioanry node to XML.
		/// </summary>
		private void SaveDictionaryValuesTo(XmlNode n, KeyedDictionary d)
		{
			Keyable[] keys = d.Keys;
			foreach (Keyable k in keys)
			{
				XmlNode entry = _RootDocument.CreateElement("Entry");
				n.AppendChild(entry);
				XmlNode key = _RootDocument.CreateElement("Key");
				entry.AppendChild(key);
				// Keys are written through the same dispatch as values, so any Keyable can serve
				// as a key.
				SaveSaveableIn(key, k);
				XmlNode val = _RootDocument.CreateElement("Value");
				entry.AppendChild(val);
				SaveSaveableIn(val, d.GetEntry(k));
			}
		}
		
		/// <summary>
		/// Saves a list object to XML.
		/// </summary>
		private void SaveListIn(XmlNode n, OrderedList l)
		{
			XmlNode node = _RootDocument.CreateElement("List");
			n.AppendChild(node);
			Saveable[] val = l.Entries;
			foreach (Saveable v in val)
				SaveSaveableIn(node, v);
		}
		
		/// <summary>
		/// Saves a scalar to XML.
		/// </summary>
		private void SaveScalarIn(XmlNode n, Scalar s)
		{
			XmlNode node = _RootDocument.CreateElement("Scalar");
			n.AppendChild(node);
			XmlAttribute type = _RootDocument.CreateAttribute("Type");
			type.Value = s.Type.ToString();
			node.Attributes.Append(type);
			XmlAttribute val = _RootDocument.CreateAttribute("Value");
			val.Value = s.Value.ToString();
			node.Attributes.Append(val);
		}
		
		/// <summary>
		/// Saves data object to XML.
		/// </summary>
		private void SaveBinaryDataIn(XmlNode n, BinaryData d)
		{
			XmlNode node = _RootDocument.CreateElement("BinaryData");
			n.AppendChild(node);
			// The bytes are stored as Base64 text content, which LoadBinaryData decodes back into
			// a stream.
			node.InnerText = BinaryEncoding.EncodeBinaryToBase64(d.Data);
		}
		
		/// <summary>
		/// Saves a reference object to XML.
		/// </summary>
		private void SaveReferenceIn(XmlNode n, ObjectReference r)
		{
			XmlNode node = _RootDocument.CreateElement("Reference");
			n.AppendChild(node);
			XmlAttribute refId = _RootDocument.CreateAttribute("UniqueIdentifier");
			// A nil reference is written as the empty identifier and loads back as nil.
			refId.Value = r.ReferredObjectId.ToString();
			node.Attributes.Append(refId);
		}
		
		/// <summary>
		/// private.
		/// </summary>
		private XmlNode _DocumentNode;

		/// <summary>
		/// private.
		/// </summary>
		private XmlNode _ObjectListNode;
		
		/// <summary>
		/// private.
		/// </summary>
		private XmlDocument _RootDocument;
	}
}
