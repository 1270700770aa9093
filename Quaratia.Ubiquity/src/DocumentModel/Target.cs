using System;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class Target : PersistableObject
	{
		private string _Hyperlink = "";
		private string _Text = "";
		private bool _TextIsPageName = true;

		public Target(PersistableDocument doc) : base(doc) {}
		public Target(PersistableDocument doc, Guid id) : base(doc,id) {}

		public Target Copy(PersistableDocument newDoc)
		{
			// Fields are set directly, so the copy raises no TextChanged.
			Target n = CopyToDocument(newDoc) as Target;
			n._Hyperlink = _Hyperlink;
			n._Text = _Text;
			return n;
		}

		#region Event Handlers and Events

		public event EventHandler TextChanged;
		protected void OnTextChanged(EventArgs e)
		{
			if(TextChanged != null) TextChanged(this, e);
		}

		#endregion // Event Handlers and Events

		#region Saving and Loading

		public  override void Save(DocumentSavingContext.ObjectSavingContext ctx)
		{
			ctx.SaveEntry("target", _Hyperlink);
			ctx.SaveEntry("text", _Text);
			ctx.SaveEntry("text-is-pagename", new Scalar(TextIsPageName.ToString(), ctx.DocumentContext));
		}
		public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			_Hyperlink = ((Scalar)ctx.GetEntry("target")).Value.ToString();
			_Text = ((Scalar)ctx.GetEntry("text")).Value.ToString();
			// The flag entry is optional; without it the default of true stays.
			if (ctx.GetEntry("text-is-pagename") != null)
				_TextIsPageName = (((Scalar)ctx.GetEntry("text-is-pagename")).Value.Equals(false.ToString()) ? false : true);
		}

        public override string TypeName { get { return "Quaratia:Target"; } }

		#endregion // Saving and Loading

		#region Properties

		#region Hyperlink
		public string Hyperlink { get { return _Hyperlink; } set { _Hyperlink = value; OnTextChanged(EventArgs.Empty); } }
		private bool TargetIsPage
		{
			get
			{
				if(Hyperlink.IndexOf("page://") != -1)
					return true;
				else return false;
			}
		}
		private string GetPageName()
		{
			string pageid = Hyperlink.Substring(7, Hyperlink.Length-7);
			DesignDocument dd = (DesignDocument)ContainingDocument;
			Page p = dd.Sitemap.GetPageByID(pageid);
			if(p != null)
				return p.Name;
			else
				return "#";
		}
		/// <summary>
		/// Page targets show as the page name plus .html, or as # when the page is missing; other
		/// links show as stored.
		/// </summary>
		public string HyperlinkDisplay
		{
			get
			{
				if(TargetIsPage)
				{
					string name = GetPageName();
					if (name == "#")
						return name;
					else
						return name + ".html";
				}
				else
					return Hyperlink;
			}
		}
		#endregion // Hyperlink
		#region Text
		/// <summary>
		/// An empty text always falls back to the page name, whatever the flag says. Text follows
		/// the hyperlink and this flag, so setting either raises TextChanged as well.
		/// </summary>
		public bool TextIsPageName { get { return _TextIsPageName || _Text.Length == 0; } set { _TextIsPageName = value; OnTextChanged(EventArgs.Empty); } }
		public string Text
		{
			get
			{
				if (TargetIsPage && TextIsPageName)
					return GetPageName();
				else
					return _Text;
			}
			set
			{
				_Text = value;
				OnTextChanged(EventArgs.Empty);
			}
		}
		#endregion // Text

		#endregion // Properties		
	}
}
