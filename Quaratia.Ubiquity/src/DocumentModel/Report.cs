/*
 * Holds the settings for building a report from a design document: an output path, a list of
 * selectable element-table fields, and a preface and a postscript kept as files in the temporary
 * folder. Reading ElementTableFields merges the list with the design document's diagram-object
 * property key before returning it, so the list follows the current key names plus the fixed Label
 * and Link fields. Save embeds the preface and postscript files as binary entries when they exist.
 * Load writes them back to the same paths, or deletes a file that has no entry. The design
 * document is set by the first constructor or by Load.
 */
using System;
using System.IO;
using System.Collections;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class Report : PersistableObject
	{
		private DesignDocument _Document;
		private string _ReportPath = "";
        /// <summary>
        /// Every Report instance uses these same two paths in the temporary folder, so loading one
        /// report overwrites or deletes the files seen by any other.
        /// </summary>
        private string _PrefaceDocPath = ApplicationFiles.TemporaryPath + "/PrefaceDoc.doc";
        private string _PostscriptDocPath = ApplicationFiles.TemporaryPath + "/PostscriptDoc.doc";
		/// <summary>
		/// Holds SelectObject entries, one per field; Label and Link hold a string, the others a
		/// PropertyName.
		/// </summary>
		private ArrayList _ElementFields = new ArrayList();

		public Report(DesignDocument doc) : base(doc)
		{
			_Document = doc;
		}
		/// <summary>
		/// Loading constructor: _Document stays null until Load reads the design-document entry, so
		/// Load must run before ElementTableFields is read.
		/// </summary>
		public Report(PersistableDocument doc, Guid id) : base(doc, id)
		{}

		public DesignDocument CurrentDocument { get { return _Document; } }
		public string ReportPath { get { return _ReportPath; } set { _ReportPath = value; } }
		public string PrefaceDocPath { get { return _PrefaceDocPath; } }
        public string PostscriptDocPath { get { return _PostscriptDocPath; } }
        public bool ElementTableShow { get { return true; } }
        /// <summary>
        /// Each read updates the same ArrayList in place against the current property key, so
        /// callers see fields added or removed since the previous read.
        /// </summary>
        public ArrayList ElementTableFields
        {
            get
            {
                InitializeElementFields();
                return _ElementFields;
            }
        }

		#region Saving and Loading

		public override string TypeName { get { return "Quaratia:Report"; } }

		public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
		{
			// These entry keys must match the ones Load reads; the design document and each field
			// are stored as object references.
			ctx.SaveEntry ("report-path", new Scalar (_ReportPath, ctx.DocumentContext));
			ctx.SaveEntry ("design-document", new ObjectReference (_Document, ctx.DocumentContext));
            OrderedList fields = new OrderedList(ctx.DocumentContext);
            ctx.SaveEntry("element-fields", fields);
            foreach(SelectObject o in _ElementFields)
                fields.SaveEntry(new ObjectReference(o, ctx.DocumentContext));

			// The preface and postscript are optional: an entry is written only when the temporary
			// file exists, and Load treats a missing entry as no file.
			if (File.Exists(_PrefaceDocPath))
			{
				FileStream prefaceDoc = File.OpenRead (_PrefaceDocPath);
				byte[] prefaceDocBytes = new byte[prefaceDoc.Length];
				int length = (int)prefaceDoc.Length;
				prefaceDoc.Read (prefaceDocBytes, 0, length);
				MemoryStream prefaceDocMS = new MemoryStream ();
				prefaceDocMS.Write (prefaceDocBytes, 0, prefaceDocBytes.Length);
				ctx.SaveEntry ("preface", new BinaryData (prefaceDocMS, ctx.DocumentContext));
				prefaceDoc.Close ();
			}
			if (File.Exists(_PostscriptDocPath))
			{
				FileStream postscriptDoc = File.OpenRead (_PostscriptDocPath);
				byte[] postscriptDocBytes = new byte[postscriptDoc.Length];
				int length = (int)postscriptDoc.Length;
				postscriptDoc.Read (postscriptDocBytes, 0, length);
				MemoryStream postscriptDocMS = new MemoryStream ();
				postscriptDocMS.Write (postscriptDocBytes, 0, postscriptDocBytes.Length);
				ctx.SaveEntry ("postscript", new BinaryData (postscriptDocMS, ctx.DocumentContext));
				postscriptDoc.Close ();
			}
		}
		public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			_ReportPath = (string) ((Scalar) ctx.GetEntry ("report-path")).Value;
			_Document = (DesignDocument) ((ObjectReference) ctx.GetEntry ("design-document")).ReferredObject;
            OrderedList fields = (OrderedList)ctx.GetEntry("element-fields");
            foreach(Saveable s in fields.Entries)
            {
                ObjectReference objref = (ObjectReference)s;
                _ElementFields.Add((SelectObject)objref.ReferredObject);
            }
			if (ctx.GetEntry ("preface") != null)
			{
				Stream prefaceDocMS = ((BinaryData) ctx.GetEntry ("preface")).Data;
				FileStream prefaceDoc = File.Create (_PrefaceDocPath);
				byte[] prefaceDocBytes = new byte[prefaceDocMS.Length];
				int length = (int)prefaceDocMS.Length;
				prefaceDocMS.Read (prefaceDocBytes, 0, length);
				prefaceDoc.Write (prefaceDocBytes, 0, prefaceDocBytes.Length);
				prefaceDoc.Close ();
			}
			else if (File.Exists(_PrefaceDocPath))
				File.Delete(_PrefaceDocPath);

			if (ctx.GetEntry ("postscript") != null)
			{
				Stream postscriptDocMS = ((BinaryData) ctx.GetEntry ("postscript")).Data;
				FileStream postscriptDoc = File.Create (_PostscriptDocPath);
				byte[] postscriptDocBytes = new byte[postscriptDocMS.Length];
				int length = (int)postscriptDocMS.Length;
				postscriptDocMS.Read (postscriptDocBytes, 0, length);
				postscriptDoc.Write (postscriptDocBytes, 0, postscriptDocBytes.Length);
				postscriptDoc.Close ();
			}
            else if (File.Exists(_PostscriptDocPath))
                File.Delete(_PostscriptDocPath);
		}

		#endregion
        
        #region Methods

        /// <summary>
        /// Initialize the element fields from the design area.
        /// </summary>
        private void InitializeElementFields()
        {
            DocumentPropertyKey propkey = _Document.GetPropertyKey("Quaratia::DiagramObject");
            // Special fields come first, so their indexes fall below numSpecialFields, which is
            // how InitializeFields tells them apart.
            string[] specialFields = new string[] { "Label", "Link"};

            InitializeFields(_ElementFields, propkey, specialFields);
        }

        /// <summary>
        /// Works in two passes. First it appends, as a selected SelectObject, every special field
        /// and key name that no entry matches by TextValue. Then it removes entries whose TextValue
        /// is not among those names. For example, with specials Label and Link, key names Width and
        /// Color, and a list holding Label and Height, the list gains Link plus entries for Width
        /// and Color, then loses Height.
        /// </summary>
        private void InitializeFields(ArrayList fieldsArrayList, DocumentPropertyKey propertyKey, string[] specialFields)
        {
            // add missing fields from design area.
            int numSpecialFields = specialFields.Length;
            string[] keyNames = new string[propertyKey.KeyNames.Length + numSpecialFields];
            for (int i = 0; i < numSpecialFields; i++)
                keyNames[i] = specialFields[i];
            for (int i = numSpecialFields; i < keyNames.Length; i++)
                keyNames[i] = propertyKey.KeyNames[i - numSpecialFields];

            // add fields
            for (int i = 0; i < keyNames.Length; i++)
            {
                string keyName = keyNames[i];
                bool found = false;
                foreach (SelectObject selObj in fieldsArrayList)
                    if (selObj.TextValue.Equals(keyName)) { found = true; break; }
                if (!found)
                {
                    // Special fields are stored as plain strings; key names are stored as the
                    // PropertyName the key returns, whose Name becomes the entry's TextValue.
                    if (i < numSpecialFields)
                        fieldsArrayList.Add(new SelectObject(this.ContainingDocument, keyName, true));
                    else
                        fieldsArrayList.Add(new SelectObject(this.ContainingDocument, propertyKey.GetPropertyName(keyName), true));
                }
            }

            // remove fields
            int index;
            // Walking backwards lets RemoveAt drop an entry without shifting the indexes still to
            // be visited; the pass repeats while the list holds more entries than there are key
            // names.
            do
            {
                index = fieldsArrayList.Count - 1;
                for (; index >= 0; index--)
                {
                    string keyName = ((SelectObject)fieldsArrayList[index]).TextValue;
                    bool found = false;
                    foreach (string key in keyNames)
                        if (key.Equals(keyName)) { found = true; break; }
                    if (!found)
                        fieldsArrayList.RemoveAt(index);
                }
            }
            while (keyNames.Length < fieldsArrayList.Count);
        }

        #endregion
    }
}
