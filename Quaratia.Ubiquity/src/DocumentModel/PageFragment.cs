/*
 * Base for named document fragments that each hold a Diagram and an allow-templates flag, with
 * Page as the concrete kind. The flag constructor creates a new Diagram, while the id constructor
 * leaves fields empty for Load to fill from saved entries. Save and Load exchange the diagram as
 * an object reference and the flag and name as scalars. Page keeps its name in the document's
 * annotation for the page instead of in the base field.
 */
using System;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	public abstract class PageFragment : PersistableObject
	{
		protected abstract PageFragmentType FragmentType {get;}

		public event EventHandler NameChanged;

		private bool _AllowTemplates;
		private Diagram _Diagram;
		private string _Name;

		protected virtual void OnNameChanged(EventArgs e)
		{
			if (NameChanged != null)
				NameChanged(this,e);
		}

		public PageFragment(bool allowTemplates, PersistableDocument doc) : base(doc)
		{
			_Diagram = new Diagram(allowTemplates, doc);
			_AllowTemplates = allowTemplates;
		}

		public PageFragment(PersistableDocument doc, System.Guid id) : base (doc, id)
		{}

		public override void Save(Quaratia.Ubiquity.DocumentModel.Saving.DocumentSavingContext.ObjectSavingContext ctx)
		{
			ctx.SaveEntry( "diagram",				new Quaratia.Ubiquity.DocumentModel.Saving.ObjectReference(_Diagram, ctx.DocumentContext));
			ctx.SaveEntry( "allow-templates",		new Quaratia.Ubiquity.DocumentModel.Saving.Scalar(_AllowTemplates.ToString(), ctx.DocumentContext));
			ctx.SaveEntry( "name",					new Quaratia.Ubiquity.DocumentModel.Saving.Scalar(_Name, ctx.DocumentContext));
		}

		public override void Load(Quaratia.Ubiquity.DocumentModel.Saving.DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			_Diagram = (Diagram) ((Saving.ObjectReference) ctx.GetEntry("diagram")).ReferredObject;
			// The flag is saved with bool.ToString, so only the exact text False reads back as
			// false; any other text, including True, gives true.
			_AllowTemplates = !((string) ((Scalar) ctx.GetEntry("allow-templates")).Value).Equals("False");
			_Name = (string) ((Scalar) ctx.GetEntry("name")).Value;
		}
	
		public Diagram Diagram
		{
			get
			{
				return _Diagram;
			}
		}

		public virtual string Name
		{
			get 
			{
				return _Name;
			}
			set 
			{
				_Name = value;
				OnNameChanged(EventArgs.Empty);
			}
		}			

		/// <summary>
		/// Name and flag are copied directly, while the diagram comes from Diagram.Copy for the
		/// target document.
		/// </summary>
		public virtual PageFragment Copy(PersistableDocument doc)
		{
			PageFragment copy = (PageFragment) CopyToDocument(doc);
			copy._Name = _Name;
			copy._AllowTemplates = _AllowTemplates;
			copy._Diagram = _Diagram.Copy(doc);
			return copy;
		}
	}

	public class Page : PageFragment
	{

		/// <summary>
		/// Registers this page with the document through Annotate; the Name accessors below go
		/// through the annotation the document returns for this page.
		/// </summary>
		public Page(PersistableDocument doc) : base(true, doc)
		{
			doc.Annotate(this);
		}

		public Page(PersistableDocument doc, System.Guid id) : base(doc, id)
		{}

		protected override PageFragmentType FragmentType
		{
			get
			{
				return PageFragmentType.Page;
			}
		}
		public override string TypeName
		{
			get
			{
				return "Quaratia:Page";
			}
		}

		public Annotation Annotation
		{
			get
			{
				return ContainingDocument.GetAnnotation(this);
			}
		}

		/// <summary>
		/// Raises NameChanged after setting the annotation's name, as the base setter does.
		/// </summary>
		public override string Name
		{
			get
			{
				Annotation annotation = ContainingDocument.GetAnnotation(this);
				return annotation.Name;
			}
			set
			{
				Annotation annotation = ContainingDocument.GetAnnotation(this);
				annotation.Name = value;
				OnNameChanged(EventArgs.Empty);
			}
		}
	}
}
