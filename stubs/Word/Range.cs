// Stand-in for Microsoft Word: the text of a document, header, footer or table cell (a story) and
// the Range that reads and changes it, with lists, pictures, tables and AutoText.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Word
{
	// Characters as in Word: '\r' ends a paragraph, '\f' is a page break and ObjectMark holds the place
	// of a picture, table, table of contents or AutoText entry, kept in order in Objects.
	internal class Story
	{
		internal const char ObjectMark = '\uFFFC';

		internal Story(Document document)
		{
			Document = document;
			Text = new StringBuilder("\r");
			Paragraphs = new List<Paragraph> { new Paragraph(this) };
			Objects = new List<object>();
		}

		internal Document Document { get; private set; }
		internal StringBuilder Text { get; private set; }
		internal List<Paragraph> Paragraphs { get; private set; }
		internal List<object> Objects { get; private set; }

		internal int Count(char c, int start, int end)
		{
			int n = 0;
			for (int i = start; i < end; i++)
				if (Text[i] == c)
					n++;
			return n;
		}

		internal Paragraph ParagraphAt(int position)
		{
			return Paragraphs[Count('\r', 0, Math.Min(position, Text.Length - 1))];
		}

		internal int Start(Paragraph paragraph)
		{
			int start = 0;
			for (int i = Paragraphs.IndexOf(paragraph); i > 0; i--)
				start = Text.ToString().IndexOf('\r', start) + 1;
			return start;
		}

		// Nothing goes after the final paragraph mark: text for there goes before it. Returns where
		// the text went.
		internal int Insert(int position, string text)
		{
			position = Math.Min(position, Text.Length - 1);
			int p = Count('\r', 0, position);
			foreach (char c in text)
				if (c == '\r')
					Paragraphs.Insert(p, Paragraphs[p].Clone());
			Text.Insert(position, text);
			return position;
		}

		internal void InsertObject(int position, object o)
		{
			Objects.Insert(Count(ObjectMark, 0, position), o);
			Text.Insert(position, ObjectMark);
		}

		// The final paragraph mark stays, as in Word. A deleted mark joins its paragraph to the next.
		internal int Delete(int start, int end)
		{
			end = Math.Min(end, Text.Length - 1);
			if (end <= start)
				return 0;
			Paragraphs.RemoveRange(Count('\r', 0, start), Count('\r', start, end));
			Objects.RemoveRange(Count(ObjectMark, 0, start), Count(ObjectMark, start, end));
			Text.Remove(start, end - start);
			return end - start;
		}
	}

	public class Range
	{
		internal Range(Story story, int start, int end)
		{
			Story = story;
			Start = start;
			End = end;
		}

		internal Story Story { get; set; }
		// Set while the range is in a table cell; Cell counts the cells row by row from 0.
		internal Table Table { get; set; }
		internal int Cell { get; set; }

		public int Start { get; set; }
		public int End { get; set; }

		// The style name of the first paragraph; setting it styles every paragraph in the range and
		// takes them out of a list.
		public object Style
		{
			get { return Story.ParagraphAt(Start).StyleName; }
			set
			{
				int last = Story.Paragraphs.IndexOf(Story.ParagraphAt(Math.Max(Start, End - 1)));
				for (int i = Story.Paragraphs.IndexOf(Story.ParagraphAt(Start)); i <= last; i++)
				{
					Story.Paragraphs[i].StyleName = Convert.ToString(value);
					Story.Paragraphs[i].List = null;
				}
			}
		}

		public ListFormat ListFormat { get { return new ListFormat(this); } }
		public Sections Sections { get { return new Sections(Story.Document); } }
		public InlineShapes InlineShapes { get { return new InlineShapes(); } }
		public Tables Tables { get { return new Tables(); } }

		public void InsertAfter(string Text)
		{
			if (string.IsNullOrEmpty(Text))
				return;
			End = Story.Insert(End, Text) + Text.Length;
		}

		public void InsertBefore(string Text)
		{
			if (string.IsNullOrEmpty(Text))
				return;
			Story.Insert(Start, Text);
			End += Text.Length;
		}

		public void InsertParagraphAfter()
		{
			InsertAfter("\r");
		}

		// The range ends up collapsed after the break.
		public void InsertBreak(WdBreakType Type)
		{
			Story.Delete(Start, End);
			Story.Insert(Start, "\f");
			End = Start = Start + 1;
		}

		// The text of the range names the AutoText entry that replaces it.
		public void InsertAutoText()
		{
			string name = Story.Text.ToString(Start, End - Start);
			Story.Delete(Start, End);
			Story.InsertObject(Start, new AutoText(name));
			End = Start + 1;
		}

		// The text and the styles of its paragraphs.
		public void Copy()
		{
			Application application = Story.Document.Application;
			application.Clipboard = Story.Text.ToString(Start, End - Start).Replace(Story.ObjectMark.ToString(), "");
			application.ClipboardStyles.Clear();
			int first = Story.Paragraphs.IndexOf(Story.ParagraphAt(Start));
			for (int i = 0; i < Story.Count('\r', Start, End); i++)
				application.ClipboardStyles.Add(Story.Paragraphs[first + i].StyleName);
		}

		// Each pasted paragraph keeps the style it was copied with.
		public void Paste()
		{
			Application application = Story.Document.Application;
			Story.Delete(Start, End);
			Start = Story.Insert(Start, application.Clipboard);
			End = Start + application.Clipboard.Length;
			int first = Story.Paragraphs.IndexOf(Story.ParagraphAt(Start));
			for (int i = 0; i < application.ClipboardStyles.Count; i++)
			{
				Story.Paragraphs[first + i].StyleName = application.ClipboardStyles[i];
				Story.Paragraphs[first + i].List = null;
			}
		}

		// Only wdCell is moved by: to the start of the next cell, row by row. Returns the cells moved.
		public int Move(WdUnits Unit, int Count)
		{
			if (Unit != WdUnits.wdCell || Table == null)
				throw new NotSupportedException("The stand-in for Word moves a range only by table cells.");
			int moved = 0;
			while (moved < Count && Cell + 1 < Table.Cells.Length)
			{
				Cell++;
				moved++;
			}
			Story = Table.Cells[Cell];
			Start = End = 0;
			return moved;
		}

		// A collapsed range deletes Count characters after it, any other its own text.
		public int Delete(WdUnits Unit, int Count)
		{
			if (Unit != WdUnits.wdCharacter)
				throw new NotSupportedException("The stand-in for Word deletes only characters.");
			int deleted = Story.Delete(Start, Start == End ? Start + Count : End);
			End = Start;
			return deleted;
		}
	}

	internal class AutoText
	{
		internal AutoText(string name)
		{
			Name = name;
		}

		internal string Name { get; private set; }
	}

	public class ListFormat
	{
		private Range _Range;

		internal ListFormat(Range range)
		{
			_Range = range;
		}

		// A template with levels linked to styles numbers the paragraphs in those styles throughout the
		// document; any other makes the paragraphs of the range list items. Each list starts at 1.
		public void ApplyListTemplate(ListTemplate ListTemplate, bool ContinuePreviousList, WdListApplyTo ApplyTo, WdDefaultListBehavior DefaultListBehavior)
		{
			if (ListTemplate.ListLevels[1].LinkedStyle != null)
			{
				_Range.Story.Document.HeadingNumbering = ListTemplate;
				return;
			}
			Story story = _Range.Story;
			int last = story.Paragraphs.IndexOf(story.ParagraphAt(Math.Max(_Range.Start, _Range.End - 1)));
			for (int i = story.Paragraphs.IndexOf(story.ParagraphAt(_Range.Start)); i <= last; i++)
				story.Paragraphs[i].List = ListTemplate;
		}
	}

	public class InlineShapes
	{
		// The picture is kept in the document (as with SaveWithDocument) and measured in points.
		public InlineShape AddPicture(string FileName, bool LinkToFile, bool SaveWithDocument, Range Range)
		{
			InlineShape shape = new InlineShape(File.ReadAllBytes(FileName));
			Range.Story.InsertObject(Range.Start, shape);
			return shape;
		}
	}

	public class InlineShape
	{
		internal InlineShape(byte[] png)
		{
			Png = png;
			using (System.Drawing.Image image = System.Drawing.Image.FromStream(new MemoryStream(png)))
			{
				Width = image.Width * 72f / image.HorizontalResolution;
				Height = image.Height * 72f / image.VerticalResolution;
			}
		}

		internal byte[] Png { get; private set; }

		public float Width { get; set; }
		public float Height { get; set; }
	}

	public class Tables
	{
		// The table takes its own paragraph at the range, and the range moves into its first cell.
		public Table Add(Range Range, int NumRows, int NumColumns, object DefaultTableBehavior, WdAutoFitBehavior AutoFitBehavior)
		{
			Table table = new Table(Range.Story.Document, NumRows, NumColumns);
			table.FitWindow = AutoFitBehavior == WdAutoFitBehavior.wdAutoFitWindow;
			Range.Story.InsertObject(Range.Start, table);
			Range.Story.Insert(Range.Start + 1, "\r");
			Range.Table = table;
			Range.Cell = 0;
			Range.Story = table.Cells[0];
			Range.Start = Range.End = 0;
			return table;
		}
	}

	public class Table
	{
		internal Table(Document document, int rows, int columns)
		{
			ColumnCount = columns;
			Cells = new Story[rows * columns];
			for (int i = 0; i < Cells.Length; i++)
				Cells[i] = new Story(document);
			Rows = new Rows(rows);
			Columns = new Columns(this);
		}

		internal int ColumnCount { get; private set; }
		internal Story[] Cells { get; private set; }
		// True: as wide as the page; false: columns as wide as their content.
		internal bool FitWindow { get; set; }

		public Rows Rows { get; private set; }
		public Columns Columns { get; private set; }
	}

	public class Columns
	{
		private Table _Table;

		internal Columns(Table table)
		{
			_Table = table;
		}

		public void AutoFit()
		{
			_Table.FitWindow = false;
		}
	}

	public class Rows
	{
		internal Rows(int count)
		{
			All = new Row[count];
			for (int i = 0; i < count; i++)
				All[i] = new Row();
		}

		internal Row[] All { get; private set; }

		public Row First { get { return All[0]; } }
	}

	public class Row
	{
		public Row()
		{
			Shading = new Shading();
		}

		public Shading Shading { get; private set; }
	}

	public class Shading
	{
		private WdColor _BackgroundPatternColor;

		// Word's BGR colour; the row has none until it is set.
		internal bool IsSet { get; private set; }
		public WdColor BackgroundPatternColor
		{
			get { return _BackgroundPatternColor; }
			set { _BackgroundPatternColor = value; IsSet = true; }
		}
	}
}
