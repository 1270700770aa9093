/*
 * Holds one property definition: a PropertyName object that carries the name, a data type, and
 * select-list text kept as one newline-separated string. The name constructor builds a complete
 * item. The Guid constructor leaves the fields unset until Load restores them from the
 * "property-name", "data-type" and "select-list" entries that Save writes.
 */
using System;
using System.Collections;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class DocumentPropertyKeyItem : PersistableObject
	{
		/// <summary>
		/// Create a named key item.
		/// </summary>
		/// <param name="doc">The document this item is in.</param>
		public DocumentPropertyKeyItem(PersistableDocument doc, string name, DocumentDataType type) : base(doc)
		{
			_PropertyName = new PropertyName(doc);
			_PropertyName.Name = name;
			_Type = type;
		}
		public DocumentPropertyKeyItem(PersistableDocument doc, Guid id) : base(doc, id)
		{
		}

		public string Name
		{
			get { return _PropertyName.Name; }
		}

		public DocumentDataType Type
		{
			get { return _Type; }
		}

		public PropertyName PropertyName
		{
			get { return _PropertyName; }
		}


		public string[] SelectListItems
		{
			get
			{
				ArrayList toReturn = new ArrayList();
				// Splits on both '\n' and '\r', so "A\r\nB" gives "A", "", "B". The empty piece is
				// dropped by the length test, which leaves {"A", "B"}.
				string [] items = _SelectListText.Split(new char[]{'\n', '\r'});
				foreach( string s in items )
				{
					if( s.Length > 0 )
						toReturn.Add(s);
				}
				return (string[])toReturn.ToArray(typeof(string));
			}
		}
		public string SelectListText
		{
			get { return _SelectListText; }
			set { _SelectListText = value; }
		}

		public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
		{
			ctx.SaveEntry("property-name", new ObjectReference(_PropertyName, ctx.DocumentContext));
			ctx.SaveEntry("data-type", new Scalar(_Type.ToString(), ctx.DocumentContext));
			ctx.SaveEntry("select-list", new Scalar(_SelectListText, ctx.DocumentContext));
		}
		public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			_PropertyName = (PropertyName)((ObjectReference)ctx.GetEntry("property-name")).ReferredObject;
			// Save writes the type as its enum name, and Load parses it back ignoring case, so the
			// saved text must name a DocumentDataType member.
			_Type = (DocumentDataType)Enum.Parse(typeof(DocumentDataType), (string)((Scalar)ctx.GetEntry("data-type")).Value, true);
			_SelectListText = (string)((Scalar)ctx.GetEntry("select-list")).Value;
		}

		public override string TypeName
		{
			get { return "Quaratia:PropertyKeyItem"; }
		}

		private PropertyName _PropertyName;
		private DocumentDataType _Type;
		/// <summary>
		/// Starts empty so SelectListItems can split it before any text is set. An empty string
		/// splits to one empty piece, which is filtered out, giving an empty array.
		/// </summary>
		private string _SelectListText = "";
	}
}
