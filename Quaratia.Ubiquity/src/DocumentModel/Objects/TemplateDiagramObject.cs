/*
 * Holds a Reference to another diagram and draws that diagram inside its own rectangle. The
 * reference is set by either constructor, by the ContainedReference property, or by Load, and it
 * is written by Save under the same "contained-reference" key. Render picks the output by the
 * context type: graphics output draws the referenced diagram, and HTML output writes nothing.
 * RenderMove handles only graphics and draws at MovedRectangle.
 */
using System        ;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel.Saving;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;

namespace Quaratia.Ubiquity.DocumentModel.Objects
{
	/// <summary>
	/// One persistable constructor is declared per public constructor signature.
	/// </summary>
	[PersistableConstructor( new Type[]{typeof(Reference), typeof(PersistableDocument)} ) ]
	[PersistableConstructor( new Type[]{typeof(Reference), typeof(PersistableDocument), typeof(Guid)} ) ]
	public class TemplateDiagramObject : RectangularDiagramObject
    {
		// Not checked for null; a null value throws when the object is rendered.
		Reference	_ContainedReference;
				
		public TemplateDiagramObject( Reference rf, PersistableDocument doc             ) : base( doc      ) { _ContainedReference = rf; }
		public TemplateDiagramObject( Reference rf, PersistableDocument doc, Guid id ) : base( doc, id ) { _ContainedReference = rf; }
		
		public Reference ContainedReference
		{
			// The persistable key matches the entry name used by Save and Load.
			[PersistableAttribute("contained-reference")]
			get { return _ContainedReference; }
			[PersistableAttribute("contained-reference")]
			set { _ContainedReference = value; }
		}

		public override string TypeName	{ get { return "Quaratia:DiagramObject:Template"; } }


		public override void Save( DocumentSavingContext.ObjectSavingContext ctx )
		{
			base.Save( ctx );
			// The Reference is wrapped in an ObjectReference bound to the saving document context;
			// Load unwraps it through ReferredObject.
			ctx.SaveEntry( "contained-reference", new ObjectReference( _ContainedReference, ctx.DocumentContext ) );
		}

		public override void Load( DocumentLoadingContext.ObjectLoadingContext ctx )
		{
			base.Load( ctx	);
			// The stored entry must resolve to a Reference, or the cast throws.
			_ContainedReference	= (Reference) ((ObjectReference)ctx.GetEntry( "contained-reference" )).ReferredObject;
		}

		public override void Render( DiagramRenderingContext ctx )
		{
			if ( ctx.Type == DiagramRenderType.Graphics )
				Render( (Graphics) ctx.Context );
			else if ( ctx.Type == DiagramRenderType.Html ) 
				Render( (HtmlRenderingContext) ctx.Context ) ;
		}
		// Empty, so HTML export emits no markup for this object.
		private void Render( HtmlRenderingContext hrc )
		{
		}
		public override void RenderMove( DiagramRenderingContext ctx )
		{
			if ( ctx.Type == DiagramRenderType.Graphics ) RenderMove( (Graphics) ctx.Context );
		}
		private void Render( Graphics gfx )   { Render( gfx, Rectangle      ); }
		private void RenderMove( Graphics gfx ) { Render( gfx, MovedRectangle ); }
		// Draws the referenced diagram clipped to this object, with the diagram origin moved to
		// the object's top-left corner.
		private void Render( Graphics gfx, RectangleF rect )
		{
			// Saving and restoring the graphics state undoes the clip and translation, so objects
			// drawn later are not clipped or offset.
			GraphicsState		gst				= gfx.Save();
			gfx.SetClip( rect );
			gfx.TranslateTransform( rect.X, rect.Y );
			// A new graphics context is built, so the nested diagram always renders as graphics,
			// even when this object is being moved.
			_ContainedReference.Diagram.Render( new DiagramRenderingContext( gfx, DiagramRenderType.Graphics ) );
			gfx.Restore(gst);
		}
    }
}
