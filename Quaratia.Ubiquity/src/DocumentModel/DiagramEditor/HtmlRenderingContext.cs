/*
 * Builds HTML output in one shared buffer while diagram objects are rendered, and hands out short
 * script ids for them. Callers set Parent and CurrentObject before they read
 * CurrentScriptObjectId. That property gives a parent/child pair the next "u"-prefixed id the
 * first time the pair is seen, and the same id after that. GetScriptObjectId looks up an id later
 * without creating one.
 */
using System;
using System.Collections;
using System.Text;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.Drawing;

namespace Quaratia.Ubiquity.DocumentModel.DiagramEditor
{
	public class HtmlRenderingContext
	{
		private DiagramObject _Parent, _Current;
		private StringBuilder _Html = new StringBuilder(4000);
		/// <summary>
		/// Source of the next id number; the first three distinct pairs get u0, u1 and u2.
		/// </summary>
		private int _IdCounter = 0;
		private Hashtable _IdTable = new Hashtable();
		private bool _RichTextAsImage = false;
		private string _ImageFileExtension = "";
		private string _ResourcesPath;


		public HtmlRenderingContext()
		{
		}


		public DiagramObject Parent
		{
			get
			{
				return _Parent;
			}
			set
			{
				_Parent = value;
			}
		}

		public DiagramObject CurrentObject
		{
			get
			{
				return _Current;
			}
			set
			{
				_Current = value;
			}
		}

		public StringBuilder Html
		{
			get
			{
				return _Html;
			}
			
		}

		public string CurrentScriptObjectId
		{
			get
			{
				string key = GetKey(_Parent, _Current);

				if (!_IdTable.Contains(key))
				{
					string idStr = string.Format("u{0}", _IdCounter++);
					_IdTable[key] = idStr;
					return idStr;
				}
				return _IdTable[key] as string;
			}
		}

		/// <summary>
		/// With no parent the key is the child's identifier alone; otherwise it is "parent:child",
		/// so the same child under two parents gets two ids. The child must not be null.
		/// </summary>
		private string GetKey(DiagramObject parent, DiagramObject child)
		{
			string keyStr = null;
			if (parent == null)
				keyStr = string.Format("{0}", child.UniqueIdentifier.ToString());
			else
				keyStr = string.Format("{0}:{1}", parent.UniqueIdentifier.ToString(), child.UniqueIdentifier.ToString());

			return keyStr;
		}

		/// <summary>
		/// Returns null for a pair that CurrentScriptObjectId has never assigned.
		/// </summary>
		public string GetScriptObjectId(DiagramObject parent, DiagramObject child)
		{
			string key = GetKey(parent, child);
			return _IdTable[key] as string;
		}

		public string ResourcePath
		{
			get
			{
				return _ResourcesPath;
			}
			set
			{
				_ResourcesPath = value;
			}
		}


		public bool RichTextAsImage
		{
			get
			{
				return _RichTextAsImage;
			}
			set
			{
				_RichTextAsImage = value;
			}
		}

		public string ImageFileExtension
		{
			get
			{
				return _ImageFileExtension;
			}
			set
			{
				_ImageFileExtension = value;
			}
		}
	}
}
