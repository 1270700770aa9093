namespace Quaratia.Ubiquity.DocumentModel.Saving
{
	using System;
	using System.Collections;

	/// <summary>
	/// This abstract class represents a <see cref="DocumentPersistenceContext"/> in which data is being
	/// loaded from some medium into the <see cref="PersistableObject"/>s of an <see cref="DesignDocument"/>.
	/// It can be subclassed to load from a generic medium, or may be subclassed to load from a particular source
	/// such as an XML file.
	/// </summary>
	public abstract class DocumentLoadingContext : DocumentPersistenceContext
	{
		/// <summary>
		///  ctor.
		/// </summary>
		public DocumentLoadingContext(PersistableDocument doc) : base(doc)
		{
		}

		/// <summary>
		/// Collects the <see cref="ObjectLoadingContext"/>s, creates the <see cref="DesignDocument"/> and then
		/// every other <see cref="PersistableObject"/>, and finally loads the data of each object.
		/// </summary>
		public DesignDocument Load()
		{
			// The subclass fills the context list here through AddObject, which is also what
			// records the document's context, so the null check below must come after this call.
			LoadObjectContexts();

			// A file with no DesignDocument object stops here. AddObject already rejects a second
			// one, so past this point there is exactly one.
			if (_DocumentObjectLoadingContext == null)
				throw new System.InvalidOperationException("There must be one document object in the document file.");

			// load document first.
			((IPrivateObjectLoadingContext) _DocumentObjectLoadingContext).LoadObject(null);
			// The document is created first because every other object's constructor receives it.
			DesignDocument outDoc = (DesignDocument) (_DocumentObjectLoadingContext.LoadedObject);
			// The subclass may pass a null document to the base constructor. References resolved
			// in the data pass below look objects up in this context's document, so it must be set
			// before that pass.
			SetDocument(outDoc);

			foreach (ObjectLoadingContext ctx in _ObjectContexts)
			{
				// The document was already created above. Creating it again here would build a
				// second DesignDocument with the same identifier.
				if (!ctx.Equals(_DocumentObjectLoadingContext))
					((IPrivateObjectLoadingContext) ctx).LoadObject(outDoc);
			}
			// Data is loaded only after every object exists, so a reference in one object's data
			// can find an object that appears later in the file.
			foreach (ObjectLoadingContext ctx in _ObjectContexts)
			{
				// This pass also loads the document's own data.
				ctx.LoadedObject.Load(ctx);
			}
			return outDoc;
		}
		
		/// <summary>
		/// Creates an <see cref="ObjectLoadingContext"/> instance which represents a <see cref="PersistableObject"/> which
		/// should be loaded in the document being loaded.
		/// </summary>
		public ObjectLoadingContext AddObject(Guid uniqueIdentifier, string typeName)
		{
			// Contexts are kept in file order, and both passes in Load follow that order.
			ObjectLoadingContext rval = new ObjectLoadingContext(this, uniqueIdentifier, typeName);
			_ObjectContexts.Add(rval);

			// The type name, not the position, marks the document, so the document may appear
			// anywhere in the object list.
			if (typeName.Equals("Quaratia:DesignDocument"))
			{
				if (_DocumentObjectLoadingContext != null)
					throw new System.InvalidOperationException("There can only be one design document in a document file.");
				_DocumentObjectLoadingContext = rval;
			}
			return rval;
		}
		
		/// <summary>
		/// The abstract method which must be implemented as a place to get the <see cref="ObjectLoadingContext"/>s
		/// for the <see cref="PersistableObject"/>s to be loaded into this <see cref="DocumentLoadingContext"/>.
		/// </summary>
		protected abstract void LoadObjectContexts();

		/// <summary>
		/// The <see cref="ObjectLoadingContext"/> for the <see cref="DesignDocument"/>.
		/// </summary>
		private ObjectLoadingContext _DocumentObjectLoadingContext;

		/// <summary>
		/// A list of the object loading contexts which need to be loaded.
		/// </summary>
		private ArrayList _ObjectContexts = new ArrayList();

		/// <summary>
		/// The loaded data of a single <see cref="PersistableObject"/>, together with its identifier and
		/// type name, from which the <see cref="DocumentLoadingContext"/> creates the object.
		/// </summary>
		public class ObjectLoadingContext : ObjectPersistenceContext, IPrivateObjectLoadingContext
		{
			/// <summary>
			///  ctor.
			/// </summary>
			internal ObjectLoadingContext(DocumentLoadingContext ctx, Guid uniqueIdentifier, string typeName) : base(ctx)
			{
				_UniqueIdentifier = uniqueIdentifier;
				_TypeName = typeName;
			}

			/// <summary>
			/// private method which loads the <see cref="PersistableObject"/> based on its type name
			/// value.
			/// </summary>
			PersistableObject IPrivateObjectLoadingContext.LoadObject(DesignDocument doc)
			{
				PersistableObject rval;
			
				// The stored type name must match exactly one of these strings, each the TypeName of its class. A new
				// persistable type needs a case here, or any file containing it fails to load.
				switch (_TypeName)
				{
					case "Quaratia:DesignDocument":
						// Only the document is built without a document argument; doc is null on
						// this call.
						rval = new DesignDocument(_UniqueIdentifier);
						break;
					case "Quaratia:Sitemap":
						rval = new Sitemap(doc, _UniqueIdentifier);
						break;
					case "Quaratia:Page":
						rval = new Page(doc, _UniqueIdentifier);
						break;
					case "Quaratia:Diagram":
						rval = new Diagram(doc, _UniqueIdentifier);
						break;
					case "Quaratia:Node":
						rval = new Node(doc, _UniqueIdentifier);
						break;
					case "Quaratia:Tree":
						rval = new Tree(doc, _UniqueIdentifier);
						break;
					case "Quaratia:ResizeBox":
						rval = new ResizeBox(doc, _UniqueIdentifier);
						break;
					case "Quaratia:Annotation":
						rval = new Annotation(doc, _UniqueIdentifier);
						break;
					case "Quaratia:DiagramObject:Checkbox":
						rval = new Quaratia.Ubiquity.DocumentModel.Objects.Checkbox(doc, _UniqueIdentifier);
						break;
					case "Quaratia:DiagramObject:TextBox":
						rval = new Quaratia.Ubiquity.DocumentModel.Objects.TextBox(doc, _UniqueIdentifier);
						break;
					case "Quaratia:DiagramObject:Button":
						rval = new Quaratia.Ubiquity.DocumentModel.Objects.Button(doc, _UniqueIdentifier);
						break;
					case "Quaratia:DiagramObject:ListBox":
						rval = new Quaratia.Ubiquity.DocumentModel.Objects.ListBox(doc, _UniqueIdentifier);
						break;
					case "Quaratia:DiagramObject:ComboBox":
						rval = new Quaratia.Ubiquity.DocumentModel.Objects.ComboBox(doc, _UniqueIdentifier);
						break;
					case "Quaratia:DiagramObject:ImageBox":
						rval = new Quaratia.Ubiquity.DocumentModel.Objects.ImageBox(doc, _UniqueIdentifier);
						break;
					case "Quaratia:DiagramObject:RadioButton":
						rval = new Quaratia.Ubiquity.DocumentModel.Objects.RadioButton(doc, _UniqueIdentifier);
						break;			
					case "Quaratia:DiagramObject:RichTextPanel":
						rval = new Quaratia.Ubiquity.DocumentModel.Objects.RichTextPanel(doc, _UniqueIdentifier);
						break;
					case "Quaratia:DiagramObject:Hyperlink":
						rval = new Quaratia.Ubiquity.DocumentModel.Objects.Hyperlink(doc, _UniqueIdentifier);
						break;
					case "Quaratia:DiagramObject:TextArea":
						rval = new Quaratia.Ubiquity.DocumentModel.Objects.TextArea(doc, _UniqueIdentifier);
						break;			
					case "Quaratia:DiagramObject:Rectangle":
						rval = new Quaratia.Ubiquity.DocumentModel.Objects.RectangleObject(doc, _UniqueIdentifier);
						break;
					case "Quaratia:PropertyName":
						rval = new PropertyName(doc, _UniqueIdentifier);
						break;
					case "Quaratia:PropertyKeyItem":
						rval = new DocumentPropertyKeyItem(doc, _UniqueIdentifier);
						break;
					case "Quaratia:PropertyKey":
						rval = new DocumentPropertyKey(doc, _UniqueIdentifier);
						break;			
					case "Quaratia:Link":
						rval = new Link(doc, _UniqueIdentifier);
						break;
					case "Quaratia:Target":
						rval = new Target(doc, _UniqueIdentifier);
						break;
					case "Quaratia:Prototype":
						rval = new Prototype(doc, _UniqueIdentifier);
						break;
					case "Quaratia:Report":
						rval = new Report(doc, _UniqueIdentifier);
						break;
					case "Quaratia:SelectObject":
						rval = new SelectObject(doc, _UniqueIdentifier);
						break;
					case "Quaratia:Library":
						rval = new Quaratia.Ubiquity.Libraries.Library(doc, _UniqueIdentifier);
						break;
					case "Quaratia:ReferenceLibraryElement":
						rval = new Quaratia.Ubiquity.Libraries.ReferenceLibraryElement(doc, _UniqueIdentifier);
						break;
					case "Quaratia:TemplateLibraryElement":
						rval = new Quaratia.Ubiquity.Libraries.TemplateLibraryElement(doc, _UniqueIdentifier);
						break;
					case "Quaratia:DiagramLibraryElement":
						rval = new Quaratia.Ubiquity.Libraries.DiagramLibraryElement(doc, _UniqueIdentifier);
						break;		
					case "Quaratia:Reference":
						rval = new Reference(doc, _UniqueIdentifier);
						break;
					case "Quaratia:Template":
						rval = new Template(doc, _UniqueIdentifier);
						break;
					case "Quaratia:DiagramObject:Reference":
						rval = new Quaratia.Ubiquity.DocumentModel.Objects.ReferenceDiagramObject(doc, _UniqueIdentifier);
						break;
					case "Quaratia:DiagramObject:Template":
						rval = new Quaratia.Ubiquity.DocumentModel.Objects.TemplateDiagramObject(null, doc, _UniqueIdentifier);
						break;
					default:
						throw new InvalidOperationException("Unrecognized Type");
				}
				// LoadedObject stays null until this runs, so the data pass in Load relies on the
				// creation pass having reached every context.
				_LoadedObject = rval;
				return rval;
			}

			/// <summary>
			/// Returns the loaded object.
			/// </summary>
			public PersistableObject LoadedObject
			{
				get
				{
					return _LoadedObject;
				}
			}

			/// <summary>
			/// private.
			/// </summary>
			private Guid _UniqueIdentifier;

			/// <summary>
			/// private.
			/// </summary>
			private string _TypeName;
			
			/// <summary>
			/// private.
			/// </summary>
			private PersistableObject _LoadedObject;
		}

		/// <summary>
		/// This interface's sole purpose is to provide for the method which loads a <see cref="PersistableObject"/>
		/// while making it uncallable from any class other
		/// than <see cref="DocumentLoadingContext"/> or its inheritances.
		/// </summary>
		private interface IPrivateObjectLoadingContext
		{
			PersistableObject LoadObject(DesignDocument doc);
		}
	}
}
