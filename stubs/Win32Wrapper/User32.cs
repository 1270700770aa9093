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

		static bool _FontSmoothing = true;
		static int _FontSmoothingType = 2; // FE_FONTSMOOTHINGCLEARTYPE
		static Hashtable _WindowLongs = new Hashtable();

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
			RichTextBox box = (RichTextBox)Control.FromHandle(hWnd);
			if (msg != User32Messages.EM_FORMATRANGE || lParam == 0)
				return 0;
			return FormatRange(box, wParam != 0, FromLowHalf(lParam));
		}

		public static int GetWindowLong(IntPtr hWnd, int nIndex)
		{
			object value = _WindowLongs[hWnd.ToString() + "/" + nIndex];
			return value == null ? 0 : (int)value;
		}

		public static int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong)
		{
			int old = GetWindowLong(hWnd, nIndex);
			_WindowLongs[hWnd.ToString() + "/" + nIndex] = dwNewLong;
			return old;
		}

		public static bool SystemParametersInfo(uint uiAction, uint uiParam, ref int pvParam, uint fWinIni)
		{
			switch (uiAction)
			{
				case SPI_GETFONTSMOOTHINGTYPE:
					pvParam = _FontSmoothingType;
					return true;
				case SPI_SETFONTSMOOTHING:
					_FontSmoothing = uiParam != 0;
					return true;
			}
			return false;
		}

		public static bool ScrollWindow(IntPtr hWnd, int XAmount, int YAmount, ref RECT lpRect, ref RECT lpClipRect)
		{
			Control.FromHandle(hWnd).Invalidate(Rectangle.FromLTRB(lpRect.left, lpRect.top, lpRect.right, lpRect.bottom));
			return true;
		}

		/// <summary>
		/// The caller casts the FORMATRANGE pointer to uint, which keeps only its low half in a
		/// 64-bit process; a block taken from the same heap just now has the same high half.
		/// </summary>
		static IntPtr FromLowHalf(uint lParam)
		{
			if (IntPtr.Size == 4)
				return new IntPtr(unchecked((int)lParam));
			IntPtr near = Marshal.AllocCoTaskMem(Marshal.SizeOf(typeof(FORMATRANGE)));
			long high = near.ToInt64() & ~0xFFFFFFFFL;
			Marshal.FreeCoTaskMem(near);
			return new IntPtr(high | lParam);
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
			Font[] fonts = new Font[length];
			for (int i = 0; i < length; i++)
			{
				box.Select(start + i, 1);
				fonts[i] = box.SelectionFont;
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
			string text = box.Text;
			int first = fr.chrg.cpMin;
			int end = fr.chrg.cpMax < 0 || fr.chrg.cpMax > text.Length ? text.Length : fr.chrg.cpMax;

			// The formatting runs, read a character at a time through the selection.
			int selStart = box.SelectionStart;
			int selLength = box.SelectionLength;
			Font[] fonts = new Font[end];
			Color[] colors = new Color[end];
			HorizontalAlignment[] aligns = new HorizontalAlignment[end];
			for (int i = first; i < end; i++)
			{
				box.Select(i, 1);
				fonts[i] = box.SelectionFont != null ? box.SelectionFont : box.Font;
				colors[i] = box.SelectionColor;
				// Mono reads the alignment only at a paragraph's start, not on its wrapped lines.
				if (i == 0 || text[i - 1] == '\n')
					aligns[i] = box.SelectionAlignment;
			}
			box.Select(selStart, selLength);

			Graphics gfx = Graphics.FromHdc(fr.hdc);
			StringFormat format = (StringFormat)StringFormat.GenericTypographic.Clone();
			format.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces;
			float dpiX = gfx.DpiX / 1440f;
			float dpiY = gfx.DpiY / 1440f;
			RectangleF rc = RectangleF.FromLTRB(fr.rc.left * dpiX, fr.rc.top * dpiY, fr.rc.right * dpiX, fr.rc.bottom * dpiY);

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
						offset = (rc.Width - x) / 2;
					else if (align == HorizontalAlignment.Right)
						offset = rc.Width - x;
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
			gfx.Dispose();

			fr.rc.bottom = fr.rc.top + (int)Math.Ceiling((y - rc.Top) / dpiY);
			Marshal.StructureToPtr(fr, lParam, false);
			return (uint)pos;
		}
	}
}
