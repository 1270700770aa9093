/*
 * Holds one design, made of a sitemap of pages, a prototype, a report and libraries of templates
 * and references, and reports whether a template or reference is still used. The parameterless
 * constructor builds a fresh document with a Home page, three child pages and a blank template.
 * The Guid constructor leaves these fields unset so that Load can fill them from saved entries.
 * The usage checks walk pages in depth-first sitemap order.
 */
using System;
using System.Collections;
using Quaratia.Ubiquity.DocumentModel.Saving;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.Libraries;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class DesignDocument : PersistableDocument
	{
		private Sitemap _Sitemap;
		private Library _ReferenceLibrary;
		private Library _TemplateLibrary;
		private Library _HtmlLibrary;

		private Prototype _Prototype;
		private Report _Report;

		public DesignDocument() : this(true)
		{}

		#region object management
		/// <summary>
		/// ClearReferenceLibraries empties this table and the list together, so the two stay in
		/// step.
		/// </summary>
		private Hashtable _ReferenceLibraries = new Hashtable();
		private ArrayList _ReferenceLibrariesList = new ArrayList();

		public DesignDocument(Guid id) : base(id) {}

		/// <summary>
		/// Each page comes from the sitemap for a node added to its tree. With createBlankPages,
		/// Home sits under the tree root and Page 1 to 3 sit under Home; otherwise the tree stays
		/// empty. The template library always starts with one element marked blank.
		/// </summary>
		public DesignDocument(bool createBlankPages)
		{
			Name = "Untitled";

			//////////////////////////////// set up the sitemap

			Sitemap s = new Sitemap(this);

			Page p;
			Node n1, n11, n12, n13;

			if (createBlankPages)
			{
				n1 = s.Tree.AddChild();
				p = s.GetPage(n1);
				p.Name = "Home";

				n11 = n1.AddChild();
				p = s.GetPage(n11);
				p.Name = "Page 1";

				n12 = n1.AddChild();
				p = s.GetPage(n12);
				p.Name = "Page 2";

				n13 = n1.AddChild();
				p = s.GetPage(n13);
				p.Name = "Page 3";
			}

			Sitemap = s;

			//////////////////////////////// set up the prototype

			_Prototype = new Prototype(this);
			_Report = new Report(this);

			//////////////////////////////// set up the libraries

			_ReferenceLibrary = new Library(this);
			_TemplateLibrary = new Library(this);

			TemplateLibraryElement blankTemplateElement = new TemplateLibraryElement(this);
			blankTemplateElement.Name = "Blank Template";
			blankTemplateElement.IsBlank = true;
			blankTemplateElement.ContainedTemplate = new Template(this);

			TemplateLibrary.AddElement(blankTemplateElement);
		}

		/// <summary>
		/// Tries format with 1, 2, 3 and so on, and returns the first result that is not a key of
		/// ht; for "Page {0}" with keys "Page 1" and "Page 2" it returns "Page 3".
		/// </summary>
		public String GetUniqueUnusedName(String format, Hashtable ht)
		{
			int number=1;
			String candidate;

			while (true)
			{
				candidate = String.Format(format,number);

				if (!IsNameCollision(candidate,ht)) return candidate;

				++number;
			}
		}

		private bool IsNameCollision(String newID, Hashtable ht)
		{
			return ht.ContainsKey(newID);
		}
		#endregion

		#region properties
		public Sitemap Sitemap
		{
			get
			{
				return _Sitemap;
			}
			set
			{
				_Sitemap = value;
			}
		}

		public Page[] DepthFirstPageList										// exclude dummy node
		{
			get
			{
				Node[] n1 = Sitemap.Tree.DepthFirstNodeList;
				// The first depth-first node is the tree root, which has no page of its own, so
				// the array is one shorter and slot i reads node i+1; a tree holding only its root
				// gives an empty array.
				Page[] p = new Page[n1.Length-1];

				for (int i=0; i<p.Length; ++i) p[i] = Sitemap.GetPage(n1[i+1]);

				return p;
			}
		}

		public void PopulateNodeTables(Hashtable nodeTable, Hashtable nameTable, Node n)
		{
		}

		public Library ReferenceLibrary
		{
			get
			{
				return _ReferenceLibrary;
			}
		}

		public Library TemplateLibrary
		{
			get
			{
				return _TemplateLibrary;
			}
		}

		public Library HtmlLibrary
		{
			get
			{
				return _HtmlLibrary;
			}
			set
			{
				_HtmlLibrary = value;
			}
		}

		public Hashtable ReferenceLibraries
		{
			get
			{
				// Hands out a shallow copy, so callers can't add or remove entries in the
				// document's own table.
				return (Hashtable) _ReferenceLibraries.Clone();
			}
		}

		private void ClearReferenceLibraries()
		{
			_ReferenceLibraries.Clear();
			_ReferenceLibrariesList.Clear();
		}

		public Prototype Prototype
		{
			get
			{
				return _Prototype;
			}
		}

		public Report Report
		{
			get
			{
				return _Report;
			}
		}
		#endregion

		#region work with templates
		/// <summary>
		/// Gives the name of the first page, in depth-first order, whose active template equals the
		/// element's template, or null if none does; pages without an active template are skipped.
		/// </summary>
		public String TemplateInUse(TemplateLibraryElement tle)
		{
			Page[] ap = DepthFirstPageList;
			foreach (Page p in ap)
			{
				if (p.Diagram.ActiveTemplate!=null && p.Diagram.ActiveTemplate.Equals(tle.ContainedTemplate)) return p.Name;
			}

			return null;
		}
		#endregion

		#region work with references
		/// <summary>
		/// Matches by ReferenceIdentifier, so a different Reference instance with the same
		/// identifier counts as contained.
		/// </summary>
		public bool ContainsReference(Reference r)
		{
			foreach (ReferenceLibraryElement rle in ReferenceLibrary.Elements)
				if (r.ReferenceIdentifier == rle.ContainedReference.ReferenceIdentifier) return true;

			return false;
		}

		public Reference GetReference(Guid refIdentifier)
		{
			foreach (ReferenceLibraryElement rle in ReferenceLibrary.Elements)
				if (refIdentifier == rle.ContainedReference.ReferenceIdentifier) return rle.ContainedReference;

			return null;
		}

		/// <summary>
		/// Library templates are searched before pages, and the first match's name is returned, so
		/// the result may be a template name or a page name; null means unused. Unlike
		/// ContainsReference, this compares references with Equals.
		/// </summary>
		public String ReferenceInUse(ReferenceLibraryElement rle)
		{
			///// look through the templates in the library

			foreach (TemplateLibraryElement tle in TemplateLibrary.Elements)
			{
				foreach (DiagramObject dobj in tle.ContainedTemplate.Diagram.DiagramObjects)
					if (typeof(ReferenceDiagramObject).IsInstanceOfType(dobj))
				{
					ReferenceDiagramObject refdobj = (ReferenceDiagramObject) dobj;
					if (refdobj.ContainedReference.Equals(rle.ContainedReference)) return tle.Name;
				}
			}

			///// look through the pages

			Page[] ap = DepthFirstPageList;
			foreach (Page p in ap)
			{
				foreach (DiagramObject dobj in p.Diagram.DiagramObjects)
					if (typeof(ReferenceDiagramObject).IsInstanceOfType(dobj))
				{
					ReferenceDiagramObject refdobj = (ReferenceDiagramObject) dobj;
					if (refdobj.ContainedReference.Equals(rle.ContainedReference)) return p.Name;
				}
			}

			///// nope, not used

			return null;
		}
		#endregion

		#region overriden methods

		#region saving and loading
		/// <summary>
		/// Base data goes first, then each part as an ObjectReference under a fixed key; Load reads
		/// these same keys, so a rename here needs the same rename there.
		/// </summary>
		public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
		{
			base.Save(ctx);

			ctx.SaveEntry("sitemap", new ObjectReference(_Sitemap, ctx.DocumentContext));
			ctx.SaveEntry("prototype", new ObjectReference(_Prototype, ctx.DocumentContext));
			ctx.SaveEntry("report", new ObjectReference(_Report, ctx.DocumentContext));

			ctx.SaveEntry("template-library", new ObjectReference(_TemplateLibrary, ctx.DocumentContext));
			ctx.SaveEntry("reference-library", new ObjectReference(_ReferenceLibrary, ctx.DocumentContext));
		}

		public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			base.Load(ctx);

			// A saved object of another type under this key fails the cast with an
			// InvalidCastException.
			_Sitemap = (Sitemap) ((ObjectReference) ctx.GetEntry("sitemap")).ReferredObject;
			_Prototype = (Prototype) ((ObjectReference) ctx.GetEntry("prototype")).ReferredObject;
			_Report = (Report) ((ObjectReference) ctx.GetEntry("report")).ReferredObject;

			_TemplateLibrary = (Library) ((ObjectReference) ctx.GetEntry("template-library")).ReferredObject;
			_ReferenceLibrary = (Library) ((ObjectReference) ctx.GetEntry("reference-library")).ReferredObject;
		}

		public override String TypeName
		{
			get
			{
				return "Quaratia:DesignDocument";
			}
		}
		#endregion

		#endregion
	}
}
