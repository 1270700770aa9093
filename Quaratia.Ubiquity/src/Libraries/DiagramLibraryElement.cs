using System;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Saving;
using static Quaratia.Ubiquity.DocumentModel.Saving.DocumentSavingContext;
using static Quaratia.Ubiquity.DocumentModel.Saving.DocumentLoadingContext;

namespace Quaratia.Ubiquity.Libraries {
	/// <summary>
	/// Allows a diagram to be added to a library.
	/// </summary>
	public class DiagramLibraryElement : LibraryElement {
		/// <summary>
		/// The (doc) constructor fills this field. The (doc, id) constructor leaves it null until
		/// Load reads it, and DropData needs it set.
		/// </summary>
		private Diagram _LibraryDiagram;
		/// <summary>
		/// Constructs a DiagramLibraryElement using doc.
		/// </summary>
		/// <param name="doc">The PersistableDocument to use.</param>
		public DiagramLibraryElement(PersistableDocument doc) : base(doc) {
			// construct the diagram...it belongs to the same doc, but is not visible anywhere
			this._LibraryDiagram = new Diagram(false,doc);
		}
		/// <summary>
		/// Constructs a DiagramLibraryElement using doc and id.
		/// </summary>
		/// <param name="doc">The PersistableDocument to use.</param>
		/// <param name="id">The Id to use.</param>
		public DiagramLibraryElement(PersistableDocument doc, Guid id) : base(doc, id) {}
		/// <summary>
		/// The diagram for this element.
		/// </summary>
		public Diagram LibraryDiagram {
			get {
				return _LibraryDiagram;
			}
		}
		/// <summary>
		/// The DropData to get if we want to drag this diagram library element.
		/// </summary>
		/// <remarks>This is the data object of <see cref="LibraryDiagram"/>.</remarks>
		public override System.Windows.Forms.IDataObject DropData {
			get {
				// Dragging this element hands over the diagram's own data object.
				return LibraryDiagram.GetDataObject();
			}
		}
		/// <summary>
		/// A string to identify the kind of library object used when serializing.
		/// </summary>
		public override string TypeName {
			get {
				return "Quaratia:DiagramLibraryElement";
			}
		}
		#region Serialization methods
		/// <summary>
		/// Allows for the serialization of this object.
		/// </summary>
		/// <param name="ctx">The ObjectSavingContext.</param>
		public override void Save(ObjectSavingContext ctx)	{
			base.Save(ctx);
			// base.Save runs first, so the name, parent and icon are written alongside the diagram
			// reference.
			ctx.SaveEntry("library-diagram", new ObjectReference(this._LibraryDiagram, ctx.DocumentContext));
		}
		/// <summary>
		/// Allows for the deserialization of this object.
		/// </summary>
		/// <param name="ctx">The ObjectLoadingContext.</param>
		public override void Load(ObjectLoadingContext ctx) {
			base.Load(ctx);
			// This is assigned directly, replacing any diagram that was built earlier.
			this._LibraryDiagram = (Diagram)((ObjectReference)ctx.GetEntry("library-diagram")).ReferredObject;
		}
		#endregion
	}
}
