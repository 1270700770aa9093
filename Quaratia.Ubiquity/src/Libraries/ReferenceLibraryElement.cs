using System;
using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.DocumentModel.Saving;
using static Quaratia.Ubiquity.DocumentModel.Saving.DocumentSavingContext;
using static Quaratia.Ubiquity.DocumentModel.Saving.DocumentLoadingContext;

namespace Quaratia.Ubiquity.Libraries
{
	/// <summary>
	/// A DiagramLibraryElement that is defined to contain a Reference inside Library View.
	/// </summary>
	public class ReferenceLibraryElement : DiagramLibraryElement {
		private Reference _ContainedReference;
		/// <summary>
		/// Constructs a ReferenceLibraryElement using doc.
		/// </summary>
		/// <param name="doc">The PersistableDocument to use.</param>
		public ReferenceLibraryElement(PersistableDocument doc) : base(doc) {}
		/// <summary>
		/// Constructs a ReferenceLibraryElement using doc and id.
		/// </summary>
		/// <param name="doc">The PersistableDocument to use.</param>
		/// <param name="id">The id to use.</param>
		public ReferenceLibraryElement(PersistableDocument doc, Guid id) : base(doc, id) {}
		/// <summary>
		/// The reference that this element contains.
		/// </summary>
		public Reference ContainedReference {
			get {
				return _ContainedReference;
			}
			set {
				// The setter rebuilds the library diagram. Therefore value must be non-null and
				// have a Diagram, and LibraryDiagram must already exist.
				_ContainedReference = value;
				// clear the existing diagram...
				LibraryDiagram.Clear();
				// we need to make a diagram object for the reference to display in the library panel
				ReferenceDiagramObject rdo = new ReferenceDiagramObject(value,LibraryDiagram.ContainingDocument);
				// we need to give it a reasonable same relative to the diagram size it represents...
				// but, it needs to be at least 1 in each dimension
				DualSize size = _ContainedReference.Diagram.Bounds.Size;
				// For example, bounds of (0, 40.5) give a size of (1, 40.5).
				DualSize newSize = new DualSize(Math.Max(1,size.Width),Math.Max(1,size.Height));
				// do the resize...
				ResizeBox innerBoxBR = rdo.ResizeBoxes[ResizeBoxPosition.BottomRight];
				// MoveBox is called with the new size in both directions before Resize applies it.
				// The object is added to the diagram only after it has been sized.
				innerBoxBR.MoveBox(newSize,ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
				rdo.Resize();

				LibraryDiagram.DiagramObjects.Add(rdo);
			}
		}
		/// <summary>
		/// A string to identify the kind of library object used when serializing.
		/// </summary>
		public override string TypeName {
			get {
				return "Quaratia:ReferenceLibraryElement";
			}
		}
		/// <summary>
		/// A user-interpretable name.
		/// </summary>
		public override string Name {
			get {
				return base.Name;
			}
			set {
				// An unchanged name is skipped, so the reference is not renamed. A real change
				// always passes the base check and raises Renamed.
				if (!base.Name.Equals(value)) {
					// change the underlying reference first...
					if (this._ContainedReference != null)
						this._ContainedReference.Name = value;
					// then change this...
					base.Name = value;
				}
			}
		}
		#region Serialization methods
		/// <summary>
		/// Allows for the serialization of this object.
		/// </summary>
		/// <param name="ctx">The ObjectSavingContext.</param>
		public override void Save(ObjectSavingContext ctx)	{
			base.Save(ctx);
			ctx.SaveEntry("contained-reference", new ObjectReference(this._ContainedReference, ctx.DocumentContext));
		}
		/// <summary>
		/// Allows for the deserialization of this object.
		/// </summary>
		/// <param name="ctx">The ObjectLoadingContext.</param>
		public override void Load(ObjectLoadingContext ctx) {
			base.Load(ctx);
			// This is assigned directly rather than through the setter, so loading keeps the saved
			// library diagram instead of rebuilding it.
			this._ContainedReference = (Reference)((ObjectReference)ctx.GetEntry("contained-reference")).ReferredObject;
		}
		#endregion
	}
}
