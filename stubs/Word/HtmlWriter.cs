// Stand-in for Microsoft Word: writes a document as one HTML file that a browser, Word or LibreOffice
// opens: styles as CSS, numbered headings, lists, page breaks as rules, the table of contents made
// from the headings, pictures embedded, tables, and the header above and the footer below the text.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace Word
{
	/// <summary>
	/// Word keeps nine outline numbering levels, and NumberHeadings counts all nine, but HTML has
	/// only six heading tags, so WriteStory renders levels 7 to 9 all as h6.
	/// </summary>
	internal class HtmlWriter
	{
		private Document _Document;
		private string _FileName;
		private StringBuilder _Html = new StringBuilder();
		// Number and anchor of each numbered heading of the main text, in order.
		private Dictionary<Paragraph, int> _Levels = new Dictionary<Paragraph, int>();
		private Dictionary<Paragraph, string> _Numbers = new Dictionary<Paragraph, string>();
		private Dictionary<Paragraph, string> _Texts = new Dictionary<Paragraph, string>();

		private HtmlWriter(Document document, string fileName)
		{
			_Document = document;
			_FileName = fileName;
		}

		internal static void Write(Document document, string fileName)
		{
			HtmlWriter writer = new HtmlWriter(document, fileName);
			writer.WriteDocument();
			File.WriteAllText(fileName, writer._Html.ToString(), new UTF8Encoding(false));
		}

		private void WriteDocument()
		{
			NumberHeadings();
			PageSetup page = _Document.PageSetup;
			_Html.Append("<!DOCTYPE html>\n<!-- Written by a stand-in for Microsoft Word: this is HTML, not a Word file. -->\n");
			_Html.Append("<html><head><meta charset=\"utf-8\"><title>").Append(Escape(Path.GetFileName(_FileName))).Append("</title>\n<style>\n");
			_Html.Append(string.Format(CultureInfo.InvariantCulture, "body {{ width: {0}pt; margin: {1}pt auto; }}\n", page.PageWidth - page.LeftMargin - page.RightMargin, page.TopMargin));
			_Html.Append("p, li, h1, h2, h3, h4, h5, h6 { margin: 0; font-size: inherit; }\nhr.page { border: 0; border-top: 1px dashed #999; margin: 12pt 0; page-break-after: always; }\n");
			_Html.Append(".header, .footer { color: #666; margin: 12pt 0; }\ntable { border-collapse: collapse; }\ntd { border: 1px solid #000; vertical-align: top; padding: 0 4pt; }\n");
			foreach (Style style in _Document.Styles.All)
				_Html.Append(StyleRule(style));
			_Html.Append("</style></head><body>\n");
			foreach (HeaderFooter header in _Document.Headers.All.Values)
				WriteBlock("header", header.Story);
			WriteStory(_Document.Main);
			foreach (HeaderFooter footer in _Document.Footers.All.Values)
				WriteBlock("footer", footer.Story);
			_Html.Append("</body></html>\n");
		}

		private static string ClassName(string style)
		{
			return "s-" + Regex.Replace(style, "[^A-Za-z0-9]", "-");
		}

		private static string StyleRule(Style style)
		{
			StringBuilder rule = new StringBuilder();
			Font font = style.Font;
			ParagraphFormat format = style.ParagraphFormat;
			if (font.Name != null)
				rule.Append(" font-family: ").Append(font.Name).Append(";");
			if (font.Size > 0)
				rule.Append(string.Format(CultureInfo.InvariantCulture, " font-size: {0}pt;", font.Size));
			rule.Append(font.Bold != 0 ? " font-weight: bold;" : " font-weight: normal;");
			if (font.Italic != 0)
				rule.Append(" font-style: italic;");
			if (font.Underline != 0)
				rule.Append(" text-decoration: underline;");
			if (format.Alignment == WdParagraphAlignment.wdAlignParagraphCenter)
				rule.Append(" text-align: center;");
			if (format.SpaceBefore > 0)
				rule.Append(string.Format(CultureInfo.InvariantCulture, " margin-top: {0}pt;", format.SpaceBefore));
			if (format.SpaceAfter > 0)
				rule.Append(string.Format(CultureInfo.InvariantCulture, " margin-bottom: {0}pt;", format.SpaceAfter));
			if (format.LineSpacing > 0)
				rule.Append(string.Format(CultureInfo.InvariantCulture, " line-height: {0}pt;", format.LineSpacing));
			string selector = "." + ClassName(style.Name);
			if (style.Name == "Normal")
				selector = "body, " + selector;
			return selector + " {" + rule + " }\n";
		}

		// Numbers the paragraphs whose styles are linked to the levels of the heading numbering:
		// 1, 1.1, 1.2, 2 and so on. An empty paragraph gets no number.
		private void NumberHeadings()
		{
			ListTemplate numbering = _Document.HeadingNumbering;
			int[] counters = new int[9];
			string text = _Document.Main.Text.ToString();
			int position = 0;
			foreach (Paragraph paragraph in _Document.Main.Paragraphs)
			{
				int end = text.IndexOf('\r', position);
				_Texts[paragraph] = text.Substring(position, end - position).Replace("\f", "").Replace(Story.ObjectMark.ToString(), "");
				position = end + 1;
				int level = numbering == null ? 0 : numbering.LevelOf(paragraph.StyleName);
				if (level == 0 || _Texts[paragraph].Length == 0)
					continue;
				counters[level - 1]++;
				for (int i = level; i < counters.Length; i++)
					counters[i] = 0;
				_Levels[paragraph] = level;
				_Numbers[paragraph] = string.Join(".", Array.ConvertAll(counters, c => c.ToString()), 0, level);
			}
		}

		private void WriteBlock(string cssClass, Story story)
		{
			_Html.Append("<div class=\"").Append(cssClass).Append("\">\n");
			WriteStory(story);
			_Html.Append("</div>\n");
		}

		// One element a paragraph; list items nest by their leading tabs.
		private void WriteStory(Story story)
		{
			string text = story.Text.ToString();
			int position = 0, next = 0, lists = 0;
			foreach (Paragraph paragraph in story.Paragraphs)
			{
				int end = text.IndexOf('\r', position);
				string content = text.Substring(position, end - position);
				position = end + 1;
				int depth = 0;
				if (paragraph.List != null)
				{
					depth = content.Length - content.TrimStart('\t').Length + 1;
					content = content.TrimStart('\t');
				}
				for (; lists > depth; lists--)
					_Html.Append("</ol>\n");
				for (int i = content.Length - content.Replace("\f", "").Length; i > 0; i--)
					_Html.Append("<hr class=\"page\">\n");
				for (; lists < depth; lists++)
					_Html.Append("<ol>\n");

				string tag = depth > 0 ? "li" : _Levels.ContainsKey(paragraph) ? "h" + Math.Min(_Levels[paragraph], 6) : "p";
				StringBuilder inline = new StringBuilder();
				bool blocks = false;
				foreach (char c in content.Replace("\f", ""))
				{
					if (c != Story.ObjectMark)
					{
						inline.Append(c == '\t' ? "&emsp;" : Escape(c.ToString()));
						continue;
					}
					object o = story.Objects[next++];
					if (o is InlineShape)
					{
						InlineShape shape = (InlineShape)o;
						inline.Append(string.Format(CultureInfo.InvariantCulture, "<img style=\"width: {0}pt; height: {1}pt\" alt=\"picture\" src=\"data:image/png;base64,{2}\">",
							shape.Width, shape.Height, Convert.ToBase64String(shape.Png)));
					}
					else if (o is AutoText)
					{
						string name = ((AutoText)o).Name;
						inline.Append(Escape(name.Equals("FileName", StringComparison.OrdinalIgnoreCase) ? Path.GetFileName(_FileName) : name));
					}
					else
					{
						blocks = true;
						if (o is Table)
							WriteTable((Table)o);
						else
							WriteTableOfContents((TableOfContents)o);
					}
				}
				if (blocks && inline.Length == 0)
					continue;
				_Html.Append("<").Append(tag).Append(" class=\"").Append(ClassName(paragraph.StyleName)).Append("\"");
				if (_Numbers.ContainsKey(paragraph))
				{
					_Html.Append(" id=\"h").Append(_Numbers[paragraph]).Append("\"");
					inline.Insert(0, _Numbers[paragraph] + " ");
				}
				if (paragraph.Alignment == WdParagraphAlignment.wdAlignParagraphCenter)
					_Html.Append(" style=\"text-align: center\"");
				_Html.Append(">").Append(inline.Length > 0 ? inline.ToString() : "&nbsp;").Append("</").Append(tag).Append(">\n");
			}
			for (; lists > 0; lists--)
				_Html.Append("</ol>\n");
		}

		private void WriteTable(Table table)
		{
			_Html.Append(table.FitWindow ? "<table style=\"width: 100%\">\n" : "<table>\n");
			for (int row = 0; row < table.Rows.All.Length; row++)
			{
				Shading shading = table.Rows.All[row].Shading;
				if (shading.IsSet)
				{
					int bgr = (int)shading.BackgroundPatternColor;
					_Html.Append(string.Format("<tr style=\"background: #{0:X2}{1:X2}{2:X2}\">\n", bgr & 0xFF, (bgr >> 8) & 0xFF, (bgr >> 16) & 0xFF));
				}
				else
					_Html.Append("<tr>\n");
				for (int column = 0; column < table.ColumnCount; column++)
				{
					_Html.Append("<td>\n");
					WriteStory(table.Cells[row * table.ColumnCount + column]);
					_Html.Append("</td>\n");
				}
				_Html.Append("</tr>\n");
			}
			_Html.Append("</table>\n");
		}

		// The entries found at the last update that are still in the document, are not empty and keep
		// their style.
		private void WriteTableOfContents(TableOfContents toc)
		{
			_Html.Append("<div class=\"toc\">\n");
			foreach (Paragraph paragraph in toc.Entries)
			{
				int level;
				if (!_Texts.ContainsKey(paragraph) || !toc.HeadingStyles.Levels.TryGetValue(paragraph.StyleName, out level) || _Texts[paragraph].Length == 0)
					continue;
				string number = _Numbers.ContainsKey(paragraph) ? _Numbers[paragraph] + " " : "";
				_Html.Append("<p class=\"").Append(ClassName("TOC " + level)).Append("\"><a href=\"#h").Append(_Numbers.ContainsKey(paragraph) ? _Numbers[paragraph] : "")
					.Append("\">").Append(Escape(number + _Texts[paragraph])).Append("</a></p>\n");
			}
			_Html.Append("</div>\n");
		}

		private static string Escape(string text)
		{
			return text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;");
		}
	}
}
