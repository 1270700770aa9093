// Stand-in for Microsoft Word: the Application object that CreateObject("Word.Application") returns,
// its Documents and the list galleries with their list templates and levels.
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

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

		// Reads the file's text, not its styles, pictures or tables: HTML as this stand-in saves
		// documents, a paragraph for each block element, or plain text, a paragraph for each line.
		public Document Open(string FileName)
		{
			Document document = new Document(_Application);
			string text = File.ReadAllText(FileName);
			bool html = Regex.IsMatch(text, "(?i)<html");
			if (html)
			{
				text = Regex.Replace(Regex.Replace(text, "(?is)^.*<body[^>]*>|</body>.*$", ""), @"\s+", " ");
				text = Regex.Replace(text, @"(?i)<(/?(p|h[1-6]|li|div|tr|td)|br)\b[^>]*>", "\n");
				text = WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", ""));
			}
			List<string> paragraphs = new List<string>();
			foreach (string line in Regex.Split(text.TrimEnd('\r', '\n'), "\r\n|\r|\n"))
				if (!html || line.Trim().Length > 0)
					paragraphs.Add(html ? line.Trim() : line);
			document.Content.InsertAfter(string.Join("\r", paragraphs));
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
