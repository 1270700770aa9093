using System;
using System.Collections;
using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.DocumentModel.Saving;
using Quaratia.Ubiquity.DocumentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using Quaratia.Ubiquity.Libraries;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;

using Quaratia.Ubiquity.DocumentModel.Objects;


namespace Quaratia.Ubiquity.DocumentModel.Objects
{
	/// <summary>
	/// RectangularDiagramObject that contains a Reference
	/// </summary>
	public class ReferenceDiagramObject: RectangularDiagramObject
	{
		private Reference _ContainedReference;
		private static readonly Color _BORDER_PEN_COLOR = Color.Gray;

		/// <summary>
		/// Static map from each Reference to the list of objects showing it; shared by every
		/// document and never trimmed of empty lists.
		/// </summary>
		private static System.Collections.Hashtable _ReferenceTable = new System.Collections.Hashtable();

		#region constructors
		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="rf">reference to keep inside</param>
		/// <param name="doc">Document containing this possible containing <see cref="ReferenceDiagramObject"/></param>
		public ReferenceDiagramObject(Reference rf, PersistableDocument doc)
			: base(doc)
		{
			SetContainedReference(rf);
			// Size always follows the referenced diagram's bounds through UpdateSizes, so users
			// must not drag the handles.
			DisallowResizing();
		}

		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="rf">reference to keep inside</param>
		/// <param name="doc">Document containing this possible containing <see cref="ReferenceDiagramObject"/></param>
		/// <param name="id">the id to associate with this diagram object</param>
		public ReferenceDiagramObject(Reference rf, PersistableDocument doc, Guid id)
			: base(doc, id)
		{
			SetContainedReference(rf);
			DisallowResizing();
		}


		/// <summary>
		/// constructor for reflection
		/// </summary>
		/// <param name="doc">Document containing this possible containing <see cref="ReferenceDiagramObject"/></param>
		/// <param name="id">the id to associate with this diagram object</param>
		public ReferenceDiagramObject(PersistableDocument doc, Guid id)
			: base(doc, id)
		{
		}

		private void DisallowResizing()
		{
			foreach(ResizeBox rb in this.ResizeBoxes)
				rb.AllowUserMove = false;
		}
		#endregion constructors

		/// <summary>
		/// the contained reference
		/// </summary>
		public Reference ContainedReference
		{
			get
			{
				return _ContainedReference;
			}
		}

		#region static update methods
		/// <summary>
		/// get the <see cref="ReferenceDiagramObject"/>, since I don't know any other way to mark a <see cref="DiagramObject"/> as "babysat",
		/// which I need to do so that if the <see cref="Reference.Diagram"/> bounding rectangle changes, the <see cref="ReferenceDiagramObject"/>
		/// changes also.
		/// </summary>
		/// <param name="rf"></param>
		public static System.Collections.ArrayList GetReferenceDiagramObjectList(Reference rf)
		{
			// Creates the list on first request, so callers never get null.
			System.Collections.ArrayList al = _ReferenceTable[rf] as System.Collections.ArrayList;
			if(al == null)
			{
				al = new System.Collections.ArrayList();
				_ReferenceTable[rf] = al;
			}
			return al;
		}

		/// <summary>
		/// update any sizes of <see cref="ReferenceDiagramObject"/> when the <see cref="Reference.Diagram"/>
		/// has its <see cref="Diagram.BoundingRectangle"/> change.
		/// </summary>
		/// <param name="rf">reference the update of whose <see cref="ReferenceDiagramObject"/>'s containing have to be updated</param>
		public static void UpdateSizes(Reference rf)
		{
			// Throws if rf has no Diagram.
			DualRectangle referenceBounds = (DualRectangle)rf.Diagram.DiagramObjects.BoundingRectangle;
			System.Collections.ArrayList al = GetReferenceDiagramObjectList(rf);

			foreach(ReferenceDiagramObject rdo in al)
			{
				ResizeBox bottomRightBox = rdo.ResizeBoxes[ResizeBoxPosition.BottomRight];
				// The bottom-right box is moved so the object's size equals the referenced
				// diagram's bounding size, taking the box's own offset into account.
				DualSize newSize = referenceBounds.Size - bottomRightBox.Offset;
				bottomRightBox.MoveBox(newSize, ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
				rdo.Resize();
			}
		}

		/// <summary>
		/// set the <see cref="Reference"/> that is to be kept inside
		/// </summary>
		/// <param name="rf">the rf</param>
		public void SetContainedReference(Reference rf)
		{
			// Unregisters from the old reference first, so an object is never listed under two
			// references.
			if(this.ContainedReference != null)
			{
				System.Collections.ArrayList al = GetReferenceDiagramObjectList(this.ContainedReference);
				al.Remove(this);
			}

			if(rf != null)
			{
				System.Collections.ArrayList al = GetReferenceDiagramObjectList(rf);
				al.Add(this);
			}
			_ContainedReference = rf;
		}

		/// <summary>
		/// a hook to allow classes inheriting to do the same type of event.
		/// </summary>
		/// <param name="e">the args</param>
		protected override void OnContainerChanged(EventArgs e)
		{
			// When the object leaves all diagrams, it is dropped from the table so UpdateSizes
			// skips it. When it is placed again it is added back, guarding against duplicates.
			if(this.ContainingDiagram == null && this.ContainedReference != null)
			{
				System.Collections.ArrayList al = GetReferenceDiagramObjectList(this.ContainedReference);
				al.Remove(this);
			}
			else
				if(this.ContainedReference != null)
			{
				System.Collections.ArrayList al = GetReferenceDiagramObjectList(this.ContainedReference);
				if(!al.Contains(this))
					al.Add(this);
			}
			base.OnContainerChanged (e);
		}
		#endregion static update methods
		#region overrides
		public override string TypeName
		{
			get
			{
				return "Quaratia:DiagramObject:Reference";
			}
		}

		public override DiagramObject Copy(PersistableDocument newDoc)
		{
			ReferenceDiagramObject copy = (ReferenceDiagramObject)base.Copy(newDoc);

			DesignDocument designDoc = (DesignDocument)newDoc;

			// If the target document lacks this reference, a copy is added to its library.
			// Example: when the name "Header" is already taken, the copy gets a unique name from
			// the pattern "Header {0}".
			if(!designDoc.ContainsReference(this._ContainedReference))
			{
				ReferenceLibraryElement libraryElement = new ReferenceLibraryElement(newDoc);
				designDoc.ReferenceLibrary.AddElement(libraryElement);
				libraryElement.ContainedReference = (Reference)this.ContainedReference.Copy(newDoc);
				if(designDoc.ReferenceLibrary.HasLibraryElement(libraryElement.ContainedReference.Name))
					libraryElement.ContainedReference.Name = designDoc.ReferenceLibrary.GetUniqueUnusedName(libraryElement.ContainedReference.Name+" {0}");
				libraryElement.Name = libraryElement.ContainedReference.Name;
			}
			// Finds the reference by identifier in the target document, so the copy points at that
			// document's reference, not at the source one.
			copy.SetContainedReference(designDoc.GetReference(this.ContainedReference.ReferenceIdentifier));
			
			return copy;
		}

		/// <summary>
		/// save
		/// </summary>
		/// <param name="ctx">context</param>
		public override void Save(Quaratia.Ubiquity.DocumentModel.Saving.DocumentSavingContext.ObjectSavingContext ctx)
		{
			base.Save (ctx);

			ctx.SaveEntry("contained-reference", new ObjectReference(this.ContainedReference, ctx.DocumentContext));
		}

		/// <summary>
		/// load
		/// </summary>
		/// <param name="ctx">context</param>
		public override void Load(Quaratia.Ubiquity.DocumentModel.Saving.DocumentLoadingContext.ObjectLoadingContext ctx)
		{
            base.Load(ctx);

            SetContainedReference((Reference)((ObjectReference)ctx.GetEntry("contained-reference")).ReferredObject);
		}
		#endregion overrides
		#region rendering
		/// <summary>
		/// renders to any given graphics context.  The <see cref="ReferenceRenderingContext"/> will end up inside the GraphicsContext.Context
		/// </summary>
		/// <param name="ctx">context</param>
		public override void Render(DiagramRenderingContext ctx)
		{
			// Reference mode is switched on for the nested rendering and always turned off
			// afterwards, even for render types that draw nothing.
			ctx.ReferenceMode = true;

			if(ctx.Type == DiagramRenderType.Graphics)
				Render(ctx, this.Rectangle);
            else if (ctx.Type == DiagramRenderType.Html)
                Render((HtmlRenderingContext)ctx.Context);

			ctx.ReferenceMode = false;
		}

		void Render(HtmlRenderingContext hrc)
		{
		}

        public override void RenderMove(DiagramRenderingContext ctx)
        {
            if (ctx.Type == DiagramRenderType.Graphics)
                Render(ctx, this.MovedRectangle);
        }

        /// <summary>
		/// the real rendering method that handles the clipping, transforming, masking etc, then renders the containing diagram inside.
		/// </summary>
		/// <param name="ctx"></param>
		/// <param name="rect"></param>
		void Render(DiagramRenderingContext ctx, DualRectangle rect)
		{
			System.Drawing.Graphics gfx = (Graphics)ctx.Context;
			DualRectangle referenceBounds = (DualRectangle)this.ContainedReference.Diagram.DiagramObjects.BoundingRectangle;
			
			GraphicsState savedState = gfx.Save();

			DualSize onePixelInPageCoords = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device,
				new DualSize(1,1), gfx
				);

			// Clip is one device pixel larger in each direction, so the right and bottom edge
			// lines of nested objects are not cut off.
			gfx.SetClip(new DualRectangle(rect.Location, rect.Size + onePixelInPageCoords));

			// Shifts the nested diagram so its bounding box's top-left corner lands on this
			// object's location.
			gfx.TranslateTransform(
				rect.X-referenceBounds.X, 
				rect.Y-referenceBounds.Y
				);

			bool showFootnotes = _ContainedReference.Diagram.ShowFootnotes;
			// Footnotes are hidden for the embedded drawing only; the saved flag is put back right
			// after.
			_ContainedReference.Diagram.ShowFootnotes = false;
			_ContainedReference.Diagram.Render(ctx);
			_ContainedReference.Diagram.ShowFootnotes = showFootnotes;

			gfx.Restore(savedState);

			if(ctx.MaskReferenceObjects)
			{
				DualRectangle maskRect = DrawingFunctions.TransformRectangle(CoordinateSpace.Device, CoordinateSpace.World, rect, gfx);
				savedState = gfx.Save();
				gfx.ResetTransform();
				// The mask border is drawn in device units with a zero-width pen, so it stays one
				// pixel wide at any zoom.
				gfx.PageUnit = GraphicsUnit.Display;
				gfx.PageScale = 1;
				System.Drawing.Pen maskPen = new Pen(_BORDER_PEN_COLOR, 0);
				maskPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot;
				gfx.DrawRectangle(maskPen, maskRect);	
				gfx.Restore(savedState);
			}
		}
		#endregion rendering
	}
}
