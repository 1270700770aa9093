// Stand-in for Microsoft Word: the Application object that CreateObject("Word.Application") returns,
// its Documents and the list galleries with their list templates and levels.
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Word
{
	[ProgId("Word.Application")]
	public class Application
	{
		// Text of the last Copy, and the styles of its paragraphs, kept here and not on the system
		// clipboard.
		internal string Clipboard = "";
		internal List<string> ClipboardStyles = new List<string>();

		public Application()
		{
			Documents = new Documents(this);
			ListGalleries = new ListGalleries();
		}

		public Documents Documents { get; private set; }
		public ListGalleries ListGalleries { get; private set; }
		public bool Visible { get; set; }
	}

	public class Documents
	{
		private Application _Application;

		internal Documents(Application application)
		{
			_Application = application;
		}

		public Document Add()
		{
			return new Document(_Application);
		}

		// The stand-in cannot read Word files: an opened document holds one paragraph naming the file.
		public Document Open(string FileName)
		{
			Document document = new Document(_Application);
			document.Content.InsertAfter("[" + System.IO.Path.GetFileName(FileName) + ": a Word file, which the stand-in for Word does not read]");
			return document;
		}
	}

	public class ListGalleries
	{
		private Dictionary<WdListGalleryType, ListGallery> _Galleries = new Dictionary<WdListGalleryType, ListGallery>();

		[IndexerName("Item")]
		public ListGallery this[WdListGalleryType Index]
		{
			get
			{
				if (!_Galleries.ContainsKey(Index))
					_Galleries[Index] = new ListGallery();
				return _Galleries[Index];
			}
		}
	}

	public class ListGallery
	{
		public ListGallery()
		{
			ListTemplates = new ListTemplates();
		}

		public ListTemplates ListTemplates { get; private set; }
	}

	public class ListTemplates
	{
		private Dictionary<int, ListTemplate> _Templates = new Dictionary<int, ListTemplate>();

		[IndexerName("Item")]
		public ListTemplate this[int Index]
		{
			get
			{
				if (!_Templates.ContainsKey(Index))
					_Templates[Index] = new ListTemplate();
				return _Templates[Index];
			}
		}
	}

	public class ListTemplate
	{
		public ListTemplate()
		{
			ListLevels = new ListLevels();
		}

		public ListLevels ListLevels { get; private set; }

		// The level (1-based) whose linked style is the given one, or 0.
		internal int LevelOf(string style)
		{
			for (int i = 1; i <= 9; i++)
				if (ListLevels[i].LinkedStyle == style)
					return i;
			return 0;
		}
	}

	public class ListLevels
	{
		private ListLevel[] _Levels = new ListLevel[9];

		[IndexerName("Item")]
		public ListLevel this[int Index]
		{
			get
			{
				if (_Levels[Index - 1] == null)
					_Levels[Index - 1] = new ListLevel();
				return _Levels[Index - 1];
			}
		}
	}

	public class ListLevel
	{
		public string LinkedStyle { get; set; }
		public WdTrailingCharacter TrailingCharacter { get; set; }
		public float NumberPosition { get; set; }
		public float TextPosition { get; set; }
	}
}
