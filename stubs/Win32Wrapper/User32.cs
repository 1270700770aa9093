// Stand-in for user32 through Quaratia.Win32Wrapper. There is no user32 under Mono, so each call
// does its work on the Windows Forms control that the handle names (Control.FromHandle) and keeps
// system and window values in memory.
using System;
using System.Collections;
using System.Drawing;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Quaratia.Win32Wrapper
{
	public class User32
	{
		public enum User32Messages
		{
			EM_FORMATRANGE = 0x0439,
		}

		const uint SPI_SETFONTSMOOTHING = 0x004B;
		const uint SPI_GETFONTSMOOTHINGTYPE = 0x200A;

		static bool _FONT_SMOOTHING = true;
		static Hashtable _WINDOW_LONGS = new Hashtable();

		/// <summary>
		/// The formatting of each character is read from a copy, through the copy's selection, so
		/// the box's own selection and its selection events are left alone.
		/// </summary>
		static RichTextBox _RUNS_BOX = new RichTextBox();

		public static uint SendMessage(IntPtr hWnd, int msg, int wParam, IntPtr lParam)
		{
			RichTextBox box = (RichTextBox)Control.FromHandle(hWnd);
			switch (msg)
			{
				case (int)EditMessages.EM_GETCHARFORMAT:
				{
					CHARFORMAT2 cf = (CHARFORMAT2)Marshal.PtrToStructure(lParam, typeof(CHARFORMAT2));
					Font font = box.SelectionFont != null ? box.SelectionFont : box.Font;
					cf.szFaceName = font.Name;
					cf.yHeight = (int)Math.Round(font.SizeInPoints * 20);
					cf.dwEffects = (font.Bold ? (int)CharFormatEffects.BOLD : 0)
						| (font.Italic ? (int)CharFormatEffects.ITALIC : 0)
						| (font.Underline ? (int)CharFormatEffects.UNDERLINE : 0);
					Marshal.StructureToPtr(cf, lParam, false);
					return (uint)cf.dwMask;
				}
				case (int)EditMessages.EM_SETCHARFORMAT:
				{
					CHARFORMAT2 cf = (CHARFORMAT2)Marshal.PtrToStructure(lParam, typeof(CHARFORMAT2));
					SetSelectionCharFormat(box, cf);
					return 1;
				}
				case (int)EditMessages.EM_SETSCROLLPOS:
				{
					POINT p = (POINT)Marshal.PtrToStructure(lParam, typeof(POINT));
					// Mono keeps a text box's scroll bars internal; moving them scrolls the text
					// and leaves the selection alone, as the message does.
					SetScrollBar(box, "UIAHScrollBar", p.x);
					SetScrollBar(box, "UIAVScrollBar", p.y);
					return 1;
				}
			}
			return 0;
		}

		public static uint SendMessage(IntPtr hWnd, User32Messages msg, uint wParam, uint lParam)
		{
			// Only the clean-up call (a null range) comes this way: nothing to free.
			return 0;
		}

		public static uint SendMessage(IntPtr hWnd, User32Messages msg, uint wParam, IntPtr lParam)
		{
			RichTextBox box = (RichTextBox)Control.FromHandle(hWnd);
			if (msg != User32Messages.EM_FORMATRANGE || lParam == IntPtr.Zero)
				return 0;
			return FormatRange(box, wParam != 0, lParam);
		}

		public static int GetWindowLong(IntPtr hWnd, int nIndex)
		{
			object value = _WINDOW_LONGS[hWnd.ToString() + "/" + nIndex];
			return value == null ? 0 : (int)value;
		}

		public static int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong)
		{
			int old = GetWindowLong(hWnd, nIndex);
			_WINDOW_LONGS[hWnd.ToString() + "/" + nIndex] = dwNewLong;
			return old;
		}

		public static bool SystemParametersInfo(uint uiAction, uint uiParam, ref int pvParam, uint fWinIni)
		{
			switch (uiAction)
			{
				case SPI_GETFONTSMOOTHINGTYPE:
					// ClearType while smoothing is on, as SPI_SETFONTSMOOTHING last left it
					pvParam = _FONT_SMOOTHING ? 2 : 0; // FE_FONTSMOOTHINGCLEARTYPE
					return true;
				case SPI_SETFONTSMOOTHING:
					_FONT_SMOOTHING = uiParam != 0;
					return true;
			}
			return false;
		}

		public static bool ScrollWindow(IntPtr hWnd, int XAmount, int YAmount, ref RECT lpRect, ref RECT lpClipRect)
		{
			Control.FromHandle(hWnd).Invalidate(Rectangle.FromLTRB(lpRect.left, lpRect.top, lpRect.right, lpRect.bottom));
			return true;
		}

		static void SetScrollBar(RichTextBox box, string name, int value)
		{
			ScrollBar bar = (ScrollBar)typeof(TextBoxBase).GetProperty(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(box, null);
			bar.Value = Math.Max(bar.Minimum, Math.Min(bar.Maximum, value));
		}

		/// <summary>
		/// Applies the attributes named in dwMask to each run of the selection (or to the caret's
		/// font when nothing is selected), keeping the others of each run.
		/// </summary>
		static void SetSelectionCharFormat(RichTextBox box, CHARFORMAT2 cf)
		{
			int start = box.SelectionStart;
			int length = box.SelectionLength;
			if (length == 0)
			{
				box.SelectionFont = ApplyCharFormat(box.SelectionFont != null ? box.SelectionFont : box.Font, cf);
				return;
			}
			_RUNS_BOX.Rtf = box.Rtf;
			Font[] fonts = new Font[length];
			for (int i = 0; i < length; i++)
			{
				_RUNS_BOX.Select(start + i, 1);
				fonts[i] = _RUNS_BOX.SelectionFont;
			}
			int runStart = 0;
			for (int i = 1; i <= length; i++)
			{
				if (i < length && fonts[i].Equals(fonts[runStart]))
					continue;
				box.Select(start + runStart, i - runStart);
				box.SelectionFont = ApplyCharFormat(fonts[runStart], cf);
				runStart = i;
			}
			box.Select(start, length);
		}

		static Font ApplyCharFormat(Font font, CHARFORMAT2 cf)
		{
			string name = (cf.dwMask & (int)CharFormatMasks.FaceName) != 0 ? cf.szFaceName : font.Name;
			float size = (cf.dwMask & (int)CharFormatMasks.Size) != 0 ? cf.yHeight / 20f : font.SizeInPoints;
			FontStyle style = font.Style;
			style = ApplyEffect(style, cf, CharFormatMasks.Bold, CharFormatEffects.BOLD, FontStyle.Bold);
			style = ApplyEffect(style, cf, CharFormatMasks.Italic, CharFormatEffects.ITALIC, FontStyle.Italic);
			style = ApplyEffect(style, cf, CharFormatMasks.Underline, CharFormatEffects.UNDERLINE, FontStyle.Underline);
			return new Font(name, size, style, GraphicsUnit.Point);
		}

		static FontStyle ApplyEffect(FontStyle style, CHARFORMAT2 cf, CharFormatMasks mask, CharFormatEffects effect, FontStyle fontStyle)
		{
			if ((cf.dwMask & (int)mask) == 0)
				return style;
			return (cf.dwEffects & (int)effect) != 0 ? style | fontStyle : style & ~fontStyle;
		}

		/// <summary>
		/// EM_FORMATRANGE: lays out the box's text from chrg.cpMin in rc (twips on the HDC),
		/// wrapping words, one line after another while they fit; draws it when draw is set.
		/// rc.bottom is set to the bottom of the text laid out, and the index of the first
		/// character that did not fit is returned.
		/// </summary>
		static uint FormatRange(RichTextBox box, bool draw, IntPtr lParam)
		{
			FORMATRANGE fr = (FORMATRANGE)Marshal.PtrToStructure(lParam, typeof(FORMATRANGE));
			_RUNS_BOX.Rtf = box.Rtf;
			string text = box.Text;
			int first = fr.chrg.cpMin;
			int end = fr.chrg.cpMax < 0 || fr.chrg.cpMax > text.Length ? text.Length : fr.chrg.cpMax;

			Font[] fonts = new Font[end];
			Color[] colors = new Color[end];
			HorizontalAlignment[] aligns = new HorizontalAlignment[end];
			for (int i = first; i < end; i++)
			{
				_RUNS_BOX.Select(i, 1);
				fonts[i] = _RUNS_BOX.SelectionFont;
				colors[i] = _RUNS_BOX.SelectionColor;
			}
			// Mono's Rtf leaves out the alignment, so it is read from the box itself, at each
			// paragraph's start (Mono fails to read it on a wrapped line).
			int selStart = box.SelectionStart;
			int selLength = box.SelectionLength;
			for (int i = first; i < end; i++)
			{
				if (i == 0 || text[i - 1] == '\n')
				{
					box.Select(i, 0);
					aligns[i] = box.SelectionAlignment;
				}
			}
			box.Select(selStart, selLength);

			Graphics gfx = Graphics.FromHdc(fr.hdc);
			StringFormat format = (StringFormat)StringFormat.GenericTypographic.Clone();
			format.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces;
			float pixelsPerTwipX = gfx.DpiX / 1440f;
			float pixelsPerTwipY = gfx.DpiY / 1440f;
			RectangleF rc = RectangleF.FromLTRB(fr.rc.left * pixelsPerTwipX, fr.rc.top * pixelsPerTwipY, fr.rc.right * pixelsPerTwipX, fr.rc.bottom * pixelsPerTwipY);

			float y = rc.Top;
			int pos = first;
			HorizontalAlignment align = HorizontalAlignment.Left;
			while (pos < end)
			{
				// One line: whole words (with the spaces after them) while they fit its width.
				int lineStart = pos;
				if (pos == 0 || text[pos - 1] == '\n')
					align = aligns[pos];
				ArrayList pieces = new ArrayList();
				float x = 0;
				float lineInk = 0;
				float height = fonts[pos].GetHeight(gfx);
				while (pos < end && text[pos] != '\n')
				{
					int wordEnd = pos;
					while (wordEnd < end && text[wordEnd] != ' ' && text[wordEnd] != '\n')
						wordEnd++;
					int inkEnd = wordEnd;
					while (wordEnd < end && text[wordEnd] == ' ')
						wordEnd++;
					ArrayList word = new ArrayList();
					float wordX = x;
					float inkWidth = 0;
					for (int runStart = pos; runStart < wordEnd; )
					{
						int runEnd = runStart + 1;
						while (runEnd < wordEnd && fonts[runEnd].Equals(fonts[runStart]) && colors[runEnd] == colors[runStart])
							runEnd++;
						string s = text.Substring(runStart, runEnd - runStart);
						float width = gfx.MeasureString(s, fonts[runStart], PointF.Empty, format).Width;
						if (runStart < inkEnd)
							inkWidth = wordX - x + gfx.MeasureString(text.Substring(runStart, Math.Min(runEnd, inkEnd) - runStart), fonts[runStart], PointF.Empty, format).Width;
						word.Add(new object[] { s, runStart, wordX });
						wordX += width;
						runStart = runEnd;
					}
					if (pieces.Count > 0 && x + inkWidth > rc.Width)
						break;
					foreach (object[] piece in word)
						height = Math.Max(height, fonts[(int)piece[1]].GetHeight(gfx));
					pieces.AddRange(word);
					lineInk = x + inkWidth;
					x = wordX;
					pos = wordEnd;
				}
				if (y + height > rc.Bottom)
				{
					pos = lineStart;
					break;
				}
				if (draw)
				{
					float offset = 0;
					if (align == HorizontalAlignment.Center)
						offset = (rc.Width - lineInk) / 2;
					else if (align == HorizontalAlignment.Right)
						offset = rc.Width - lineInk;
					foreach (object[] piece in pieces)
					{
						int index = (int)piece[1];
						using (Brush brush = new SolidBrush(colors[index]))
							gfx.DrawString((string)piece[0], fonts[index], brush, rc.Left + offset + (float)piece[2], y, format);
					}
				}
				y += height;
				if (pos < end && text[pos] == '\n')
					pos++;
			}
			format.Dispose();
			gfx.Dispose();

			fr.rc.bottom = fr.rc.top + (int)Math.Ceiling((y - rc.Top) / pixelsPerTwipY);
			Marshal.StructureToPtr(fr, lParam, false);
			return (uint)pos;
		}
	}
}
