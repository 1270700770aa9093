namespace Quaratia.Ubiquity.DocumentModel.Saving
{
	using System;
	using System.IO;
	using System.Xml;

	/// <summary>
	/// A <see cref="DocumentLoadingContext"/> which uses and <see cref="XmlDocument"/> as the outlet
	/// and inlet for data loaded into its <see cref="PersistableObject"/> instances.
	/// </summary>
	public class XmlDocumentLoadingContext : DocumentLoadingContext
	{
		/// <summary>
		///  ctor.
		/// </summary>
		public XmlDocumentLoadingContext(XmlDocument doc) : base(null)
		{
			// There is no document yet. Load supplies it once the DesignDocument object has been
			// created.
			_RootDocument = doc;
		}
		
		/// <summary>
		/// Loads all data into the given document.
		/// </summary>
		protected override void LoadObjectContexts()
		{
			// The layout expected here is the one XmlDocumentSavingContext writes: DesignDocument,
			// then ObjectList, then Object elements. A missing node gives null and the next call
			// throws.
			XmlNode docNode = _RootDocument.SelectSingleNode("child::DesignDocument");
			XmlNode objectList = docNode.SelectSingleNode("child::ObjectList");

			foreach (XmlNode objNode in objectList.SelectNodes("child::Object"))
			{
				// The identifier text must be a valid Guid string, or the constructor throws.
				Guid uniqueIdentifier = new Guid(objNode.Attributes["UniqueIdentifier"].Value);
				string typeName = objNode.Attributes["TypeName"].Value;
				ObjectLoadingContext oCtx = AddObject(uniqueIdentifier, typeName);
				// The data is read into the context now, but the object itself is created later,
				// in Load.
				LoadObjectData(objNode, oCtx);
			}
		}
		
		/// <summary>
		/// Loads the <see cref="Saveable"/> value from an XML node.
		/// </summary>
		private Saveable LoadSaveable(XmlNode node)
		{
			// These element names must match the ones written by XmlDocumentSavingContext.
			switch (node.Name)
			{
				case "Dictionary":
					return LoadDictionary(node);
				case "List":
					return LoadList(node);
				case "Scalar":
					return LoadScalar(node);
				case "Reference":
					return LoadReference(node);
				case "BinaryData":
					return LoadBinaryData(node);
			}
			throw new InvalidOperationException("Unrecognized Saveable type.");
		}

		/// <summary>
		/// Loads the dictionary value from an XML node.
		/// </summary>
		private void LoadDictionaryFrom(XmlNode node, KeyedDictionary d)
		{
			XmlNodeList entries = node.SelectNodes("child::Entry");
			foreach (XmlNode entry in entries)
			{
				XmlNode key = entry.SelectSingleNode("child::Key");
				XmlNode val = entry.SelectSingleNode("child::Value");
				// The key's first child must load as a Keyable (a Scalar or a Reference), or the
				// cast throws.
				d.SaveEntry((Keyable) LoadSaveable(key.FirstChild), LoadSaveable(val.FirstChild));
			}
		}

		/// <summary>
		/// Loads the <see cref="KeyedDictionary"/> value from an XML node.
		/// </summary>
		private KeyedDictionary LoadDictionary(XmlNode node)
		{
			KeyedDictionary dic = new KeyedDictionary(this);
			LoadDictionaryFrom(node, dic);
			return dic;
		}

		/// <summary>
		/// Loads the <see cref="OrderedList"/> value from an XML node.
		/// </summary>
		private OrderedList LoadList(XmlNode node)
		{
			OrderedList list = new OrderedList(this);
			// Every child node becomes an entry, so list order follows document order.
			foreach (XmlNode entry in node.ChildNodes)
				list.SaveEntry(LoadSaveable(entry));
			return list;
		}

		/// <summary>
		/// Loads the <see cref="Scalar"/> value from an XML node.
		/// </summary>
		private Scalar LoadScalar(XmlNode node)
		{
			// The type name is parsed without regard to case, and it is the name written by
			// ScalarType.ToString().
			ScalarType type = (ScalarType) Enum.Parse(typeof(ScalarType), node.Attributes["Type"].Value, true);
			string val = node.Attributes["Value"].Value;
			return new Scalar(type, val, this);
		}

		/// <summary>
		/// Loads the <see cref="BinaryData"/> value from an XML node.
		/// </summary>
		private BinaryData LoadBinaryData(XmlNode node)
		{
			Stream stream = BinaryEncoding.DecodeBase64ToBinary(node.InnerText);
			return new BinaryData(stream, this);
		}

		/// <summary>
		/// Loads the <see cref="ObjectReference"/> value from an XML node.
		/// </summary>
		private ObjectReference LoadReference(XmlNode node)
		{
			Guid Id = new Guid(node.Attributes["UniqueIdentifier"].Value);
			return new ObjectReference(Id, this);
		}

		/// <summary>
		/// private.
		/// </summary>
		private void LoadObjectData(XmlNode objNode, ObjectLoadingContext oCtx)
		{
			// The Object element holds its Entry children directly, without a Dictionary wrapper,
			// matching SaveObject.
			LoadDictionaryFrom(objNode, oCtx);
		}

		/// <summary>
		/// private.
		/// </summary>
		private XmlDocument _RootDocument;
	}
}
