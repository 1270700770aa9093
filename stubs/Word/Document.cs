// Stand-in for Microsoft Word: a Document with its page setup, paragraphs, styles, tables of contents
// and headers/footers. SaveAs and Save write what the document holds as HTML (see HtmlWriter).
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace Word
{
	public class Document
	{
		private string _FileName;

		internal Document(Application application)
		{
			Application = application;
			Main = new Story(this);
			Headers = new HeadersFooters(this);
			Footers = new HeadersFooters(this);
			PageSetup = new PageSetup();
			Styles = new Styles();
			TablesOfContents = new TablesOfContents();
		}

		internal Application Application { get; private set; }
		internal Story Main { get; private set; }
		internal HeadersFooters Headers { get; private set; }
		internal HeadersFooters Footers { get; private set; }
		// The list template whose levels are linked to heading styles: those paragraphs are numbered.
		internal ListTemplate HeadingNumbering { get; set; }

		public PageSetup PageSetup { get; private set; }
		public Styles Styles { get; private set; }
		public TablesOfContents TablesOfContents { get; private set; }
		public Paragraphs Paragraphs { get { return new Paragraphs(Main); } }
		public Range Content { get { return new Range(Main, 0, Main.Text.Length); } }

		public Range Range(int Start, int End)
		{
			return new Range(Main, Start, End);
		}

		// A Windows path given with backslashes is written to the same path on this machine.
		public void SaveAs(string FileName)
		{
			_FileName = FileName.Replace('\\', '/');
			Save();
		}

		public void Save()
		{
			HtmlWriter.Write(this, _FileName);
		}

		// Nothing is saved on closing, whatever SaveChanges asks.
		public void Close(object SaveChanges = null)
		{
		}
	}

	public class PageSetup
	{
		// Word's defaults for a Letter page, in points.
		public PageSetup()
		{
			PageWidth = 612;
			PageHeight = 792;
			LeftMargin = 90;
			RightMargin = 90;
			TopMargin = 72;
			BottomMargin = 72;
		}

		public bool DifferentFirstPageHeaderFooter { get; set; }
		public float PageWidth { get; set; }
		public float PageHeight { get; set; }
		public float LeftMargin { get; set; }
		public float RightMargin { get; set; }
		public float TopMargin { get; set; }
		public float BottomMargin { get; set; }
	}

	public class Paragraphs
	{
		private Story _Story;

		internal Paragraphs(Story story)
		{
			_Story = story;
		}

		public int Count { get { return _Story.Paragraphs.Count; } }
		public Paragraph Last { get { return this[Count]; } }

		[IndexerName("Item")]
		public Paragraph this[int Index] { get { return _Story.Paragraphs[Index - 1]; } }
	}

	public class Paragraph
	{
		internal Paragraph(Story story)
		{
			Story = story;
			StyleName = "Normal";
		}

		internal Story Story { get; private set; }
		internal string StyleName { get; set; }
		// The list template of a numbered list item, or null.
		internal ListTemplate List { get; set; }

		public WdParagraphAlignment Alignment { get; set; }

		// From the paragraph's first character through its paragraph mark.
		public Range Range
		{
			get
			{
				int start = Story.Start(this);
				return new Range(Story, start, Story.Text.ToString().IndexOf('\r', start) + 1);
			}
		}

		// A paragraph mark inserted inside this paragraph gives the new paragraph the same format.
		internal Paragraph Clone()
		{
			return (Paragraph)MemberwiseClone();
		}
	}

	public class Styles
	{
		private static readonly Dictionary<int, string> _BuiltinNames = new Dictionary<int, string>
		{
			{ -1, "Normal" }, { -20, "TOC 1" }, { -21, "TOC 2" }, { -22, "TOC 3" }, { -23, "TOC 4" }, { -24, "TOC 5" }
		};

		internal List<Style> All = new List<Style>();

		public Styles()
		{
			foreach (string name in _BuiltinNames.Values)
				Add(name, WdStyleType.wdStyleTypeParagraph);
		}

		// By name, or by a WdBuiltinStyle value.
		[IndexerName("Item")]
		public Style this[object Index]
		{
			get
			{
				string name = Index as string ?? _BuiltinNames[Convert.ToInt32(Index)];
				Style style = All.Find(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));
				if (style == null)
					throw new ArgumentException("The requested style does not exist: " + name);
				return style;
			}
		}

		public Style Add(string Name, WdStyleType Type)
		{
			Style style = new Style(Name);
			All.Add(style);
			return style;
		}
	}

	public class Style
	{
		internal Style(string name)
		{
			Name = name;
			Font = new Font();
			ParagraphFormat = new ParagraphFormat();
		}

		public string Name { get; private set; }
		public Font Font { get; private set; }
		public ParagraphFormat ParagraphFormat { get; private set; }
	}

	// Unset values (null, 0) leave the look to the Normal style.
	public class Font
	{
		public string Name { get; set; }
		public float Size { get; set; }
		public int Bold { get; set; }
		public int Italic { get; set; }
		public int Underline { get; set; }
	}

	public class ParagraphFormat
	{
		public WdParagraphAlignment Alignment { get; set; }
		public float SpaceBefore { get; set; }
		public float SpaceAfter { get; set; }
		public float LineSpacing { get; set; }
	}

	public class TablesOfContents
	{
		internal List<TableOfContents> All = new List<TableOfContents>();

		public int Count { get { return All.Count; } }

		// The table of contents takes its own paragraph at the range. Its entries are the paragraphs in
		// its heading styles when it is added or updated; they are written with their text at saving.
		public TableOfContents Add(Range Range, bool UseHeadingStyles, int UpperHeadingLevel, int LowerHeadingLevel, bool UseFields,
			string TableID, bool RightAlignPageNumbers, bool IncludePageNumbers, string AddedStyles, bool UseHyperlinks, bool HidePageNumbersInWeb)
		{
			TableOfContents toc = new TableOfContents(Range.Story, UpperHeadingLevel, LowerHeadingLevel);
			Range.Story.InsertObject(Range.Start, toc);
			Range.Story.Insert(Range.Start + 1, "\r");
			toc.Update();
			All.Add(toc);
			return toc;
		}
	}

	public class TableOfContents
	{
		private Story _Story;

		internal TableOfContents(Story story, int upper, int lower)
		{
			_Story = story;
			UpperHeadingLevel = upper;
			LowerHeadingLevel = lower;
			HeadingStyles = new HeadingStyles();
		}

		internal int UpperHeadingLevel { get; private set; }
		internal int LowerHeadingLevel { get; private set; }

		public HeadingStyles HeadingStyles { get; private set; }
		internal List<Paragraph> Entries { get; private set; }

		public void Update()
		{
			int level;
			Entries = _Story.Paragraphs.FindAll(p => HeadingStyles.Levels.TryGetValue(p.StyleName, out level)
				&& level >= UpperHeadingLevel && level <= LowerHeadingLevel);
		}
	}

	public class HeadingStyles
	{
		internal Dictionary<string, int> Levels = new Dictionary<string, int>();

		public void Add(string Style, short Level)
		{
			Levels[Style] = Level;
		}
	}

	public class Sections
	{
		private Document _Document;

		internal Sections(Document document)
		{
			_Document = document;
		}

		// The document has one section.
		[IndexerName("Item")]
		public Section this[int Index] { get { return new Section(_Document); } }
	}

	public class Section
	{
		private Document _Document;

		internal Section(Document document)
		{
			_Document = document;
		}

		public HeadersFooters Headers { get { return _Document.Headers; } }
		public HeadersFooters Footers { get { return _Document.Footers; } }
	}

	public class HeadersFooters
	{
		private Document _Document;
		internal Dictionary<WdHeaderFooterIndex, HeaderFooter> All = new Dictionary<WdHeaderFooterIndex, HeaderFooter>();

		internal HeadersFooters(Document document)
		{
			_Document = document;
		}

		[IndexerName("Item")]
		public HeaderFooter this[WdHeaderFooterIndex Index]
		{
			get
			{
				if (!All.ContainsKey(Index))
					All[Index] = new HeaderFooter(new Story(_Document));
				return All[Index];
			}
		}
	}

	public class HeaderFooter
	{
		internal HeaderFooter(Story story)
		{
			Story = story;
		}

		internal Story Story { get; private set; }

		// The header or footer text, without its final paragraph mark.
		public Range Range { get { return new Range(Story, 0, Story.Text.Length - 1); } }
	}
}
