/*
 * A RichTextBox that reads and writes the selection's character formatting through
 * EM_GETCHARFORMAT and EM_SETCHARFORMAT. It marshals a CHARFORMAT2 structure into unmanaged memory
 * for each message. Face name, size in points, bold, italic and underline are exposed as
 * properties. The box also sets the scroll position through EM_SETSCROLLPOS, keeps a FillColor
 * that shows Transparent as a white background, and replaces Ctrl+V with a plain-text paste that
 * widens tabs.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing;

using Quaratia.Win32Wrapper;
using Quaratia.Ubiquity.Drawing;

namespace Quaratia.Ubiquity
{
	/// <summary>
	/// Summary description for EnhancedRichTextBox.
	/// </summary>
	public class EnhancedRichTextBox : RichTextBox
	{
		private Color _FillColor;

		public EnhancedRichTextBox()
		{
			CHARFORMAT2 cf = new CHARFORMAT2();
			// The mask names only the underline type, so this message changes no other formatting.
			// Reading Handle here creates the window handle during construction.
			cf.dwMask = (int)CharFormatMasks.UnderlineType;
			cf.bUnderlineType = 0x01;
			SetCharFormat(cf);

			FillColor = Color.Transparent;
		}

		public void SetScrollPosition(int x, int y)
		{
			POINT p;
			p.x = x;
			p.y = y;

			//Allocate Memory
			IntPtr lparam = Marshal.AllocCoTaskMem(Marshal.SizeOf(p));

			//COPY Struct to memory area
			Marshal.StructureToPtr(p, lparam, false);
			User32.SendMessage(this.Handle, (int)EditMessages.EM_SETSCROLLPOS, 0, lparam);
			Marshal.FreeCoTaskMem(lparam);
		}

		public void SetScrollPosition(Point p)
		{
			SetScrollPosition(p.X, p.Y);
		}

		public Color FillColor
		{
			get { return _FillColor; }
			set
			{
				// The stored value stays Transparent, so the getter returns what was set, while
				// the background shows white.
				_FillColor = value;
				if (value != Color.Transparent)
					BackColor = value;
				else
					BackColor = Color.White;
			}
		}

		protected override bool ProcessCmdKey(ref System.Windows.Forms.Message msg, System.Windows.Forms.Keys keyData)
		{
			// The caret offset before the paste marks where the pasted text starts. For example,
			// start 10 and caret 25 after the paste select 15 characters, and each tab in them
			// becomes five spaces. Returning true stops the default paste.
			if (keyData == (Keys.Control | Keys.V))
			{
				// intercept this to paste raw text
				int start = SelectionStart;
				Paste(DataFormats.GetFormat(DataFormats.Text));

				// Replace the tabs manually, in the pasted text alone
				Select(start, SelectionStart - start);
				SelectedText = SelectedText.Replace("\t", "     ");

				return true;
			}

			return base.ProcessCmdKey (ref msg, keyData);
		}

		private CHARFORMAT2 GetCharFormat(CharFormatMasks masks)
		{
			CHARFORMAT2 cf = new CHARFORMAT2();
			cf.dwMask = (int)masks;
			// cbSize must be filled in before marshalling, because the control reads the
			// structure's size from it. Only the fields named in masks are meaningful in the
			// result.
			cf.cbSize = (short)Marshal.SizeOf(typeof(CHARFORMAT2));
			IntPtr cfPtr = Marshal.AllocCoTaskMem(cf.cbSize);
			Marshal.StructureToPtr(cf, cfPtr, false);
			uint retVal = User32.SendMessage(Handle, ((int)EditMessages.EM_GETCHARFORMAT), 1, cfPtr);
			cf = (CHARFORMAT2)Marshal.PtrToStructure(cfPtr, typeof(CHARFORMAT2));
			
			Marshal.DestroyStructure(cfPtr, typeof(CHARFORMAT2));
			Marshal.FreeCoTaskMem(cfPtr);
			return cf;
		}

		private void SetCharFormat(CHARFORMAT2 cfm)
		{
			int cfmSize = Marshal.SizeOf(typeof(CHARFORMAT2));
			// cbSize is set here, so callers fill in only dwMask and the fields they change; the
			// control leaves fields outside the mask alone.
			cfm.cbSize = (short)cfmSize;
			IntPtr cfptr = Marshal.AllocCoTaskMem(cfmSize);
			Marshal.StructureToPtr(cfm, cfptr, false);
			uint retVal = User32.SendMessage(Handle, ((int)EditMessages.EM_SETCHARFORMAT), 1, cfptr);
			Marshal.DestroyStructure(cfptr, typeof(CHARFORMAT2));
			Marshal.FreeCoTaskMem(cfptr);
		}
		#region Proporties

		public string SelectionFontFamilyName
		{
			get
			{
				CHARFORMAT2 cf = GetCharFormat(CharFormatMasks.FaceName);
				return cf.szFaceName;
			}
			set
			{
				// Reading the current face name first means an unchanged name sends no set
				// message.
				if (!SelectionFontFamilyName.Equals(value))
				{
					CHARFORMAT2 cf = new CHARFORMAT2();
					cf.dwMask = (int)CharFormatMasks.FaceName;
					cf.szFaceName = value;
					SetCharFormat(cf);
				}
			}
		}

		public float SelectionFontSize
		{
			get
			{
				CHARFORMAT2 cf = GetCharFormat(CharFormatMasks.Size);
				// The control stores height in twips; DrawingFunctions converts it, and the
				// setter's int cast drops any fractional twips.
				return DrawingFunctions.TwipsToPoints(cf.yHeight);
			}
			set
			{
				if (SelectionFontSize != value)
				{
					CHARFORMAT2 cf = new CHARFORMAT2();
					cf.dwMask = (int)CharFormatMasks.Size;
					cf.yHeight = (int)DrawingFunctions.PointsToTwips(value);
					SetCharFormat(cf);
				}
			}
		}

		public bool SelectionBold
		{
			get
			{
				CHARFORMAT2 cf = GetCharFormat(CharFormatMasks.Bold);
				return (cf.dwEffects & (int)CharFormatEffects.BOLD) > 0;
			}
			set
			{
				if (SelectionBold != value)
				{
					CHARFORMAT2 cf = new CHARFORMAT2();
					cf.dwMask = (int)CharFormatMasks.Bold;
					// dwMask picks the bold bit and dwEffects holds it set or 0, so false clears
					// bold and leaves the other effects alone. Italic and underline work the same
					// way.
					cf.dwEffects = value ? (int)CharFormatEffects.BOLD : 0;
					SetCharFormat(cf);
				}
			}
		}

		public bool SelectionItalic
		{
			get
			{
				CHARFORMAT2 cf = GetCharFormat(CharFormatMasks.Italic);
				return (cf.dwEffects & (int)CharFormatEffects.ITALIC) > 0;
			}
			set
			{
				if (SelectionItalic != value)
				{
					CHARFORMAT2 cf = new Win32Wrapper.CHARFORMAT2();
					cf.dwMask = (int)CharFormatMasks.Italic;
					cf.dwEffects = value ? (int)CharFormatEffects.ITALIC : 0;
					SetCharFormat(cf);
				}
			}
		}

		public bool SelectionUnderline
		{
			get
			{
				CHARFORMAT2 cf = GetCharFormat(CharFormatMasks.Underline);
				return (cf.dwEffects & (int)CharFormatEffects.UNDERLINE) > 0;
			}
			set
			{
				if (SelectionUnderline != value)
				{
					CHARFORMAT2 cf = new CHARFORMAT2();
					cf.dwMask = (int)CharFormatMasks.Underline;
					cf.dwEffects = value ? (int)CharFormatEffects.UNDERLINE : 0;
					SetCharFormat(cf);
				}
			}
		}
		#endregion
	}
}
