using System;
using System.Drawing;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Saving;
using static Quaratia.Ubiquity.DocumentModel.Saving.DocumentSavingContext;
using static Quaratia.Ubiquity.DocumentModel.Saving.DocumentLoadingContext;

namespace Quaratia.Ubiquity.Libraries
{
	/// <summary>
	/// A LibraryElement is the base for all kinds of elements to be contained inside Libraries.
	/// </summary>
	public abstract class LibraryElement : PersistableObject, ILibraryElement
	{
		#region Events

		/// <summary>
		/// An event that is raised when this object has been renamed
		/// </summary>
		public event EventHandler Renamed;
		/// <summary>
		/// Raises the Renamed event.
		/// </summary>
		/// <param name="e">The arguments for transmitting with the event.</param>
		public void OnRenamed(EventArgs e) {
			// Library subscribes here to keep its name index in step with renames.
			if (Renamed != null)
				Renamed(this,e);
		}

		#endregion

		/// <summary>
		/// The name starts as an empty string so that the Name setter's Equals call has a target
		/// when a protected constructor is used.
		/// </summary>
		private string _Name = "";
		private Image _LibraryIcon;
		private Library _ParentLibrary;
		/// <summary>
		/// Constructs a LibraryElement in doc with name, icon, and parent.
		/// </summary>
		/// <param name="doc"><see cref="Ubiquity.DocumentModel.PersistableDocument"/> ILibraryElement this belongs to.</param>
		/// <param name="name">The name of this library..</param>
		/// <param name="libraryIcon">The icon of this library..</param>
		/// <param name="parentLibrary">The parent library of this libraru.y</param>
		/// <remarks>If you need a constructor which does not take name, icon, and parent parameters, use LibraryElement(PersistableDocument doc, Guid id).</remarks>
		public LibraryElement(PersistableDocument doc, string name, Image libraryIcon, Library parentLibrary) : base(doc) {
			_Name = name;
			_LibraryIcon = libraryIcon;
			_ParentLibrary = parentLibrary;
		}
		/// <summary>
		/// Constructs a LibraryElement in doc.
		/// </summary>
		/// <param name="doc">The PersistableDocument this belongs to.</param>
		protected LibraryElement(PersistableDocument doc) : base(doc) {}
		/// <summary>
		/// Constructs a LibraryElement in doc with id.
		/// </summary>
		/// <param name="doc">The PersistableDocument this belongs to.</param>
		/// <param name="id">The id of this library.</param>
		protected LibraryElement(PersistableDocument doc, Guid id) : base(doc, id) {}
		/// <summary>
		/// The library that this belongs to.
		/// </summary>
		public virtual Library ParentLibrary {
			get {
				return _ParentLibrary;
			}
			set {
				_ParentLibrary = value;
			}
		}
		/// <summary>
		/// An icon to be associated with this library element.
		/// </summary>
		public virtual Image LibraryIcon {
			get {
				return _LibraryIcon;
			}
			set {
				_LibraryIcon = value;
			}
		}

		/// <summary>
		/// A user-interpretable name.
		/// </summary>
		public virtual string Name {
			get {
				return _Name;
			}
			set {
				// Only a real change raises Renamed, so assigning the current name leaves the
				// owning library's index untouched. The comparison is ordinal and case-sensitive.
				if (!_Name.Equals(value)) {
					_Name = value;
					OnRenamed(EventArgs.Empty);
				}
			}
		}

		#region Object drop data
		/// <summary>
		/// A string to identify the kind of library object used when serializing.
		/// </summary>
		public override string TypeName {
			get {
				return "Quaratia:LibraryElement";
			}
		}
		/// <summary>
		/// Gets the data object to drop in a Libra
		/// </summary>
		public abstract IDataObject DropData {
			get;
		}
		#endregion

		#region Serialization methods

		/// <summary>
		/// Alows for serialization of this object.
		/// </summary>
		/// <param name="ctx">The object saving context.</param>
		public override void Save(ObjectSavingContext ctx)	{
			ctx.SaveEntry("name", new Scalar(this._Name, ctx.DocumentContext));
			ctx.SaveEntry("parent-library", new ObjectReference(this._ParentLibrary, ctx.DocumentContext));
			// The icon entry is optional, and Load checks for it before reading.
			if (this._LibraryIcon != null) {
				System.IO.MemoryStream ms = new System.IO.MemoryStream();
				// The icon is stored as PNG, whatever format it was loaded in.
				this._LibraryIcon.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
				ctx.SaveEntry("icon", new BinaryData(ms,ctx.DocumentContext));
			}
		}
		/// <summary>
		/// Allows for the deserialization of this object.
		/// </summary>
		/// <param name="ctx">The object loading context.</param>
		public override void Load(ObjectLoadingContext ctx) {
			// Fields are set directly rather than through the setters, so loading never raises
			// Renamed.
			this._Name = (string)((Scalar)ctx.GetEntry("name")).Value;
			this._ParentLibrary = (Library)((ObjectReference)ctx.GetEntry("parent-library")).ReferredObject;
			if (ctx.GetEntry("icon") != null)
				this._LibraryIcon = System.Drawing.Image.FromStream(((BinaryData)ctx.GetEntry("icon")).Data);
		}
		#endregion
	}
}
