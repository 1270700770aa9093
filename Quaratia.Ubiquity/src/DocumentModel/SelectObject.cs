/*
 * Pairs a field, given as a plain string or a PropertyName, with a selected flag and persists
 * both. A PropertyName is saved as a reference, while any other object is saved as text.
 */
using System;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class SelectObject : PersistableObject
	{
		private object _SelObject;
		private bool _Selected;

		/// <param name="obj">Either a string or a PropertyName object</param>
		public SelectObject(PersistableDocument doc, object obj, bool select) : base(doc)
		{
			_SelObject = obj;
			_Selected = select;
		}
		public SelectObject(PersistableDocument doc, Guid id) : base(doc, id) {}

		public object Object { get { return _SelObject; } set { _SelObject = value; } }
		/// <summary>
		/// Any object that is not a string is cast to PropertyName, so other types throw
		/// InvalidCastException here.
		/// </summary>
		public string TextValue
		{
			get
			{
				if(Object is string)
					return (string)Object;
				else
				{
					PropertyName propname = (PropertyName)Object;
					return propname.Name;
				}
			}
		}
		public bool Selected { get { return _Selected; } set { _Selected = value; } }

		#region Saving and Loading

        public override string TypeName { get { return "Quaratia:SelectObject"; } }

		public  override void Save(DocumentSavingContext.ObjectSavingContext ctx)
		{
			// Anything other than a PropertyName is stored as its ToString text, so after Load it
			// comes back as a string.
			if (_SelObject is PropertyName)
				ctx.SaveEntry ("object", new ObjectReference ((PropertyName) Object, ctx.DocumentContext));
			else
				ctx.SaveEntry ("object", new Scalar (_SelObject.ToString (), ctx.DocumentContext));
			ctx.SaveEntry ("selected", new Scalar (_Selected.ToString (), ctx.DocumentContext));
		}

		public SelectObject Copy (PersistableDocument newDoc)
		{
			SelectObject nso = (SelectObject)CopyToDocument (newDoc);
			nso.Object = Object;
			nso.Selected = Selected;
			return nso;
		}

		public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			// Only the exact text of false.ToString() reads as unselected; any other stored value
			// means selected.
			_Selected = ((Scalar)ctx.GetEntry("selected")).Value.Equals(false.ToString()) ? false : true;
			if (ctx.GetEntry("object") is ObjectReference)
				_SelObject = (PropertyName)((ObjectReference)ctx.GetEntry("object")).ReferredObject;
			else
					_SelObject = (string)((Scalar)ctx.GetEntry("object")).Value;
		}

		#endregion
	}
}
