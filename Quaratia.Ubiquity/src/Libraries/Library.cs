using System;
using System.Collections;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Saving;
using static Quaratia.Ubiquity.DocumentModel.Saving.DocumentSavingContext;
using static Quaratia.Ubiquity.DocumentModel.Saving.DocumentLoadingContext;

namespace Quaratia.Ubiquity.Libraries
{
	/// <summary>
	/// A Library is an object which contains LibraryElements.
	/// </summary>
	public class Library : PersistableObject
	{
		private string _Name = "";
		/// <summary>
		/// These are two views of the same elements: this list keeps insertion order, and the
		/// hashtable below indexes the elements by name. Every add, remove and rename has to update
		/// both.
		/// </summary>
		private ArrayList _LibraryElements = new ArrayList();
		private Hashtable _Elements = new Hashtable();
		/// <summary>
		/// Constructs the Library using doc.
		/// </summary>
		/// <param name="doc">The PersistableDocument to use.</param>
		public Library(PersistableDocument doc) : base(doc) {}
		/// <summary>
		/// Constructs the Library using doc and id.
		/// </summary>
		/// <param name="doc">The PersistableDocument to use.</param>
		/// <param name="id">The id to use.</param>
		public Library(PersistableDocument doc, Guid id) : base(doc, id) {}
		/// <summary>
		/// A user-interpretable name.
		/// </summary>
		public string Name {
			get {
				return _Name;
			}
			set {
				_Name = value;
			}
		}
		/// <summary>
		/// Gets a unique, unused name matching format where {0} is replaced with a number.
		/// </summary>
		/// <param name="format">The format to match.</param>
		/// <returns>a unique, unused name.</returns>
		public string GetUniqueUnusedName(string format) {
			// Numbering starts at 1 and takes the first free name. With "New Element 1" and "New
			// Element 2" taken, the result is "New Element 3". format must contain {0}; otherwise,
			// once its fixed text is taken, the loop never ends.
			int num = 1;
			do {
				string toCheck = String.Format(format,num);
				// Only names held in this library are checked, and the check is case-sensitive.
				if (!IsNameCollision(toCheck,_Elements))
					return toCheck;
				num++;
			} while (true);
		}
		private bool IsNameCollision(string newID, Hashtable ht) {
			return ht.ContainsKey(newID);
		}

		/// <summary>
		/// Adds a LibraryElement
		/// </summary>
		/// <param name="el">The LibraryElement to Add.</param>
		public virtual void AddElement(ILibraryElement el) {
			// A blank name is replaced before the element is indexed and before the rename handler
			// is attached. As a result, this rename never reaches LibraryElement_Renamed.
			if (el.Name == null || el.Name.Length == 0)
				el.Name = GetUniqueUnusedName("New Element {0}");
			else if (IsNameCollision(el.Name,_Elements)) {
				// Throwing at this point leaves both collections unchanged.
				throw new InvalidOperationException("You cannot have two elements with the same name.");
			}
			this._Elements.Add(el.Name,el);
			this._LibraryElements.Add(el);
			el.ParentLibrary = this;
			el.Renamed += new EventHandler(this.LibraryElement_Renamed);
		}

		private void LibraryElement_Renamed(object sender, EventArgs e) {
			LibraryElement el = (LibraryElement)sender;
			// The event carries no old name, so the stale key is found by scanning for the
			// element.
			foreach (string s in this._Elements.Keys) {
				if (this._Elements[s].Equals(el)) {
					// Changing the table while enumerating it invalidates the enumerator, so the
					// loop must return right after the change. If another element already holds
					// the new name, Add throws ArgumentException.
					_Elements.Remove(s);
					_Elements.Add(el.Name,el);
					return;
				}
			}
		}

		/// <summary>
		/// Adds an array of LibraryElements
		/// </summary>
		/// <param name="el">The array of LibraryElements to Add.</param>
		public virtual void AddRange(ILibraryElement[] el) {
			// Adding stops at the first name collision, and elements added before it stay in the
			// library.
			foreach(ILibraryElement classEl in el)
				AddElement(classEl);
		}
		/// <summary>
		/// Removes a LibraryElement
		/// </summary>
		/// <param name="el">The LibraryElement to Remove.</param>
		public virtual void RemoveElement(ILibraryElement el) {
			// Removal is by the element's current name, which the rename handler keeps up to date.
			this._Elements.Remove(el.Name);
			this._LibraryElements.Remove(el);
		}
		/// <summary>
		/// Determines if this element has a library element named name
		/// </summary>
		/// <param name="name">The name of the element to test for.</param>
		/// <returns><c>true</c> if this element has an element named name; otherwise <c>false</c>.</returns>
		public bool HasLibraryElement(string name) {
			return _Elements.ContainsKey(name);
		}
		/// <summary>
		/// Determines if this diagram is contained inside a ReferenceLibraryElement
		/// </summary>
		/// <param name="d">The diagram to test for.</param>
		/// <returns><c>true</c> d the diagram stored within a reference library element in this; <c>false</c> otherwise.</returns>
		public bool DiagramIsInReference(Diagram d) {
			foreach (ILibraryElement l in this._LibraryElements) {
				// Only ReferenceLibraryElement entries count. A plain DiagramLibraryElement
				// showing d is not matched.
				if (l is ReferenceLibraryElement) {
					ReferenceLibraryElement rel = (ReferenceLibraryElement)l;
					if (rel.ContainedReference.Diagram == d)
						return true;
				}
			}
			return false;
		}
		/// <summary>
		/// Determines if this template is contained inside a TemplateLibraryElement
		/// </summary>
		/// <param name="t">The template to test for.</param>
		/// <returns><c>true</c> if t is stored within a template library element in this; <c>false</c> otherwise.</returns>
		public bool HasTemplate(Template t) {
			foreach (ILibraryElement l in this._LibraryElements) {
				if (l is TemplateLibraryElement) {
					TemplateLibraryElement tel = (TemplateLibraryElement)l;
					if (tel.ContainedTemplate == t)
						return true;
				}
			}
			return false;
		}
		/// <summary>
		/// Determines if this reference is contained inside a ReferenceLibraryElement
		/// </summary>
		/// <param name="r">The reference to test for.</param>
		/// <returns><c>true</c> if r is stored within a reference library element in this; <c>false</c> otherwise.</returns>
		public bool HasReference(Reference r) {
			foreach (ILibraryElement l in this._LibraryElements) {
				if (l is ReferenceLibraryElement) {
					ReferenceLibraryElement rel = (ReferenceLibraryElement)l;
					if (rel.ContainedReference == r)
						return true;
				}
			}
			return false;
		}
		/// <summary>
		/// All elements contained in this library.
		/// </summary>
		public ILibraryElement[] Elements {
			get {
				// A fresh array is returned on each call, so changing it does not change the
				// library.
				return (ILibraryElement[])this._LibraryElements.ToArray(typeof(ILibraryElement));
			}
		}
		/// <summary>
		/// Gets the library element matching name in this library.
		/// </summary>
		/// <param name="name">The name of the library element to retrieve.</param>
		/// <returns>The library element matching name, <c>null</c> if no such element exists in this library.</returns>
		public ILibraryElement GetLibraryElement(string name) {
			// The Hashtable indexer yields null for an unknown name.
			return (ILibraryElement)this._Elements[name];
		}
		/// <summary>
		/// A string to identify the kind of library object used when serializing.
		/// </summary>
		public override string TypeName {
			get {
				return "Quaratia:Library";
			}
		}
		#region Serialization methods
		/// <summary>
		/// Allows for the serialization of this object.
		/// </summary>
		/// <param name="ctx">The ObjectSavingContext.</param>
		public override void Save(ObjectSavingContext ctx) {
			ctx.SaveEntry("name",new Scalar(this._Name,ctx.DocumentContext));
			// save the list
			OrderedList olist = new OrderedList(ctx.DocumentContext);
			ctx.SaveEntry("library-elements",olist);
			// The cast requires every element to be a LibraryElement. Any other ILibraryElement
			// throws InvalidCastException here.
			foreach (LibraryElement l in this._LibraryElements) {
				olist.SaveEntry(new ObjectReference(l,ctx.DocumentContext));
			}
			// save the dictionary
			KeyedDictionary di = new KeyedDictionary(ctx.DocumentContext);
			ctx.SaveEntry("elements",di);
			foreach (string key in this._Elements.Keys) {
				di.SaveEntry(new Scalar(key,ctx.DocumentContext),new ObjectReference((LibraryElement)this._Elements[key],ctx.DocumentContext));
			}
		}
		/// <summary>
		/// Allows for the deserialization of this object.
		/// </summary>
		/// <param name="ctx">The ObjectLoadingContext.</param>
		public override void Load(ObjectLoadingContext ctx) {
			this._Name = (string)((Scalar)ctx.GetEntry("name")).Value;
			OrderedList olist = (OrderedList)ctx.GetEntry("library-elements");
			// Both collections are rebuilt straight from the saved entries, in saved order,
			// without AddElement's name checks.
			foreach (Saveable s in olist.Entries) {
				ObjectReference oref = (ObjectReference)s;
				this._LibraryElements.Add((ILibraryElement)oref.ReferredObject);
				((ILibraryElement)oref.ReferredObject).Renamed += new EventHandler(this.LibraryElement_Renamed);
			}
			KeyedDictionary di = (KeyedDictionary)ctx.GetEntry("elements");
			foreach (Keyable k in di.Keys) {
				// Indexer assignment means a repeated key overwrites the earlier entry rather than
				// throwing.
				this._Elements[(string)((Scalar)k).Value] = (ILibraryElement)((ObjectReference)di.GetEntry(k)).ReferredObject;
			}
		}
		#endregion
	}
}
