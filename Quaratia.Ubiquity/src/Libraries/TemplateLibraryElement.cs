using System;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Saving;
using static Quaratia.Ubiquity.DocumentModel.Saving.DocumentSavingContext;
using static Quaratia.Ubiquity.DocumentModel.Saving.DocumentLoadingContext;

namespace Quaratia.Ubiquity.Libraries
{
	/// <summary>
	/// A Library element defined to contain a Template.
	/// <see cref="Template"/>
	/// </summary>
	public class TemplateLibraryElement : LibraryElement {
		private Template _ContainedTemplate;
		private bool _IsBlank = false;
		/// <summary>
		/// Constructs a TemplateLibraryElement using doc.
		/// </summary>
		/// <param name="doc">The PersistableDocument to use.</param>
		public TemplateLibraryElement(PersistableDocument doc) : base(doc) {}
		/// <summary>
		/// Constructs a TemplateLibraryElement using doc and id.
		/// </summary>
		/// <param name="doc">The PersistableDocument to use.</param>
		/// <param name="id">The id to use.</param>
		public TemplateLibraryElement(PersistableDocument doc, Guid id) : base(doc, id) {}
		/// <summary>
		/// Gets the data object to drop in a Library.
		/// </summary>
		public override IDataObject DropData {
			get {
				// simply set the data to Template type with this
				IDataObject ido = new DataObject();
				// The template is stored under the Template type's format, so a drop target reads
				// it back with the same type. A new DataObject is built on every read.
				ido.SetData(typeof(Template),ContainedTemplate);
				return ido;
			}
		}
		/// <summary>
		/// The template that this element contains.
		/// </summary>
		public Template ContainedTemplate {
			get {
				return _ContainedTemplate;
			}
			set {
				_ContainedTemplate = value;
			}
		}
		/// <summary>
		/// Whether or not this element can be used to create blank objects.
		/// </summary>
		public bool IsBlank {
			get {
				return _IsBlank;
			}
			set {
				_IsBlank = value;
			}
		}

		/// <summary>
		/// A string to identify the kind of library object used when serializing.
		/// </summary>
		public override string TypeName {
			get {
				return "Quaratia:TemplateLibraryElement";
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
				// Only a real change renames the template and then raises Renamed through the base
				// setter.
				if (!base.Name.Equals(value)) {
					// change the underlying template first...
					if (this._ContainedTemplate != null)
						this._ContainedTemplate.Name = value;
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
			// bool.ToString gives "True" or "False", and Load relies on that exact text.
			ctx.SaveEntry("is-blank", new Scalar(this._IsBlank.ToString(), ctx.DocumentContext));
			ctx.SaveEntry("contained-template", new ObjectReference(this._ContainedTemplate, ctx.DocumentContext));
		}
		/// <summary>
		/// Allows for the deserialization of this object.
		/// </summary>
		/// <param name="ctx">The ObjectLoadingContext.</param>
		public override void Load(ObjectLoadingContext ctx) {
			base.Load(ctx);
			// Only the exact text "False" reads as false. Anything else, including "false", reads
			// as true.
			this._IsBlank = (((Scalar)ctx.GetEntry("is-blank")).Value.Equals("False") ? false : true);
			// This is set directly, so the template's name is not touched during loading.
			this._ContainedTemplate = (Template)((ObjectReference)ctx.GetEntry("contained-template")).ReferredObject;
		}
		#endregion
	}
}
