/*
 * Keeps a rich text box and a TextEditController in step in both directions. When the selection
 * changes, its formatting is written into the controller. When a controller property changes, that
 * value is applied to the selection. Setting Controller moves the event subscriptions from the old
 * controller to the new one. Alignment on a wrapped line of the first paragraph is read and set
 * from the start of the text. The _MovingToFirstLine flag stops that temporary selection from
 * being pushed back to the controller.
 */
using System.Windows.Forms;
using System;
using System.Drawing;

using Quaratia.Ubiquity.Drawing;

namespace Quaratia.Ubiquity
{
	public class ControlledRichTextBox : EnhancedRichTextBox, IControlledEditor
	{
		TextEditController _Controller;
		/// <summary>
		/// True only while Controller_HorizontalAlignmentChanged has moved the selection to the
		/// first line; OnSelectionChanged skips the controller while it is set.
		/// </summary>
		bool _MovingToFirstLine;
		public event EventHandler CapabilitiesChanged = null;

		public ControlledRichTextBox()
		{

		}

		public void OnCapabilitiesChanged(object sender, EventArgs e)
		{
			if (CapabilitiesChanged != null)
				CapabilitiesChanged(this, e);
		}

		public TextEditController Controller
		{
			get { return _Controller; }
			set
			{
				// Detaching before the swap means the old controller no longer drives this box. A
				// null value detaches without attaching anything.
				if (_Controller != null)
					this.DetachEvents(_Controller);

				_Controller = value;

				if (value != null)
					this.AttachEvents(_Controller);
			}
		}
		public TextEditCapabilities Capabilities
		{
			// Always All, so inside a ControlledPanel this box never narrows the shared
			// capabilities.
			get { return TextEditCapabilities.All; }
		}

		#region Lost Focus/Got Focus
		protected override void OnLostFocus(EventArgs e)
		{

		}

		/// <summary>
		/// Pushing the selection's formatting on focus makes a shared controller show this box's
		/// formatting when focus moves between editors.
		/// </summary>
		protected override void OnGotFocus(EventArgs e)
		{
			// Redundant, but someone may have overridden the selection events
			OnSelectionChanged(e);

			base.OnGotFocus (e);
		}
		#endregion

		#region OnSelectionChanged

		protected override void OnSelectionChanged(EventArgs e)
		{
			// Each assignment below can raise a controller change event that comes back to a
			// handler in this class. The handlers, or the base setters, compare values before
			// writing, so the round trip leaves the text unchanged.
			if (this.Controller != null && !_MovingToFirstLine)
			{
				this.Controller.BulletedList = this.SelectionBullet;
				this.Controller.FontFamilyName = this.SelectionFontFamilyName;
				this.Controller.FontSize = this.SelectionFontSize;
				this.Controller.Bold = this.SelectionBold;
				this.Controller.Italic = this.SelectionItalic;
				this.Controller.Underline = this.SelectionUnderline;
				
				this.Controller.FillColor = this.FillColor;
				// SelectionAlignment is a HorizontalAlignment, while the controller uses
				// StringAlignment. On a wrapped line of the first paragraph the alignment shown is kept.
				if (!this.StartsOnWrappedFirstParagraphLine())
					this.Controller.HorizontalAlignment = GetAlignment(this.SelectionAlignment);
				
				this.Controller.FontColor = this.SelectionColor;
			}

			base.OnSelectionChanged (e);
		}

		#endregion

		#region Events / ControllerEventHandlers
		/// <summary>
		/// Attach and Detach name the same eleven events. A handler added to one must also be added
		/// to the other, or the old controller stays connected after a switch.
		/// </summary>
		private void AttachEvents(TextEditController c)
		{
			if (c != null)
			{
				c.BulletedListChanged += new EventHandler(this.Controller_BulletedListChanged);
				c.FontFamilyNameChanged += new EventHandler(this.Controller_FontFamilyNameChanged);
				c.FontSizeChanged += new EventHandler(this.Controller_FontSizeChanged);
				c.BoldChanged += new EventHandler(this.Controller_BoldChanged);
				c.ItalicChanged += new EventHandler(this.Controller_ItalicChanged);
				c.UnderlineChanged += new EventHandler(this.Controller_UnderlineChanged);
				c.FillColorChanged += new EventHandler(this.Controller_FillColorChanged);
				c.HorizontalAlignmentChanged += new EventHandler(this.Controller_HorizontalAlignmentChanged);
				c.NumberedListChanged += new EventHandler(this.Controller_NumberedListChanged);
				c.FontColorChanged += new EventHandler(this.Controller_FontColorChanged);
				c.VerticalAlignmentChanged += new EventHandler(this.Controller_VerticalAlignmentChanged);
			}
		}

		private void DetachEvents(TextEditController c)
		{
			if (c != null)
			{
				c.BulletedListChanged -= new EventHandler(this.Controller_BulletedListChanged);
				c.FontFamilyNameChanged -= new EventHandler(this.Controller_FontFamilyNameChanged);
				c.FontSizeChanged -= new EventHandler(this.Controller_FontSizeChanged);
				c.BoldChanged -= new EventHandler(this.Controller_BoldChanged);
				c.ItalicChanged -= new EventHandler(this.Controller_ItalicChanged);
				c.UnderlineChanged -= new EventHandler(this.Controller_UnderlineChanged);
				c.FillColorChanged -= new EventHandler(this.Controller_FillColorChanged);
				c.HorizontalAlignmentChanged -= new EventHandler(this.Controller_HorizontalAlignmentChanged);
				c.NumberedListChanged -= new EventHandler(this.Controller_NumberedListChanged);
				c.FontColorChanged -= new EventHandler(this.Controller_FontColorChanged);
				c.VerticalAlignmentChanged -= new EventHandler(this.Controller_VerticalAlignmentChanged);
			}
		}

		#region Alignment Mapping
		/// <summary>
		/// Left, Center and Right map to Near, Center and Far; any other value throws.
		/// </summary>
		StringAlignment GetAlignment(HorizontalAlignment h)
		{
			switch (h)
			{
				case HorizontalAlignment.Left:
					return StringAlignment.Near;
				case HorizontalAlignment.Center:
					return StringAlignment.Center;
				case HorizontalAlignment.Right:
					return StringAlignment.Far;
				default:
					throw new InvalidOperationException("We will never get here");
			}
		}

		/// <summary>
		/// The reverse of the mapping above: Near, Center and Far map back to Left, Center and
		/// Right.
		/// </summary>
		HorizontalAlignment GetAlignment(StringAlignment a)
		{
			switch (a)
			{
				case StringAlignment.Center:
					return HorizontalAlignment.Center;
				case StringAlignment.Near:
					return HorizontalAlignment.Left;
				case StringAlignment.Far:
					return HorizontalAlignment.Right;
				default:
					throw new InvalidOperationException("We will never get here");
			}
		}
		#endregion

		#region Events Handlers
		private void Controller_BulletedListChanged(object sender, EventArgs e)
		{
			// This might be flashy, but no harm will result from it
			if (this.SelectionBullet != this.Controller.BulletedList)
				this.SelectionBullet = this.Controller.BulletedList;
		}

		private void Controller_FontFamilyNameChanged(object sender, EventArgs e)
		{
			// The base setter skips the message when the face name already matches.
			this.SelectionFontFamilyName = this.Controller.FontFamilyName;
		}

		private void Controller_FontSizeChanged(object sender, EventArgs e)
		{
			this.SelectionFontSize = this.Controller.FontSize;
		}

		private void Controller_BoldChanged(object sender, EventArgs e)
		{
			this.SelectionBold = this.Controller.Bold;
		}

		private void Controller_ItalicChanged(object sender, EventArgs e)
		{
			this.SelectionItalic = this.Controller.Italic;
		}

		private void Controller_UnderlineChanged(object sender, EventArgs e)
		{
			this.SelectionUnderline = this.Controller.Underline;
		}

		private void Controller_FillColorChanged(object sender, EventArgs e)
		{
			this.FillColor = this.Controller.FillColor;
		}

		/// <summary>
		/// Mono's SelectionAlignment throws, read or set, when the selection starts on a wrapped
		/// line of the first paragraph (it walks back past the first line).
		/// </summary>
		bool StartsOnWrappedFirstParagraphLine()
		{
			// Example: one paragraph with no newline wraps onto three lines, and the selection
			// starts on the second line. The line index is 1 and firstBreak is -1, so this returns
			// true. A selection in a later paragraph has a newline before its start, so it returns
			// false.
			int firstBreak = this.Text.IndexOf('\n');
			return this.GetLineFromCharIndex(this.SelectionStart) > 0 && (firstBreak < 0 || firstBreak >= this.SelectionStart);
		}

		private void Controller_HorizontalAlignmentChanged(object sender, EventArgs e)
		{
			// Alignment belongs to the paragraph, so on a wrapped line of the first paragraph it is
			// read and set from the first line, and the selection is put back; the move pushes nothing.
			int start = this.SelectionStart, length = this.SelectionLength;
			// The flag is set before Select, so the selection changes made here push nothing to
			// the controller.
			bool wrapped = this.StartsOnWrappedFirstParagraphLine();
			_MovingToFirstLine = wrapped;
			if (wrapped)
				this.Select(0, start + length);
			// Comparing in StringAlignment terms avoids rewriting an alignment that already
			// matches.
			if (this.GetAlignment(this.SelectionAlignment) != this.Controller.HorizontalAlignment)
				this.SelectionAlignment = this.GetAlignment(this.Controller.HorizontalAlignment);
			// Restores the caller's selection while the flag is still set; the flag is cleared
			// only after that.
			if (wrapped)
				this.Select(start, length);
			_MovingToFirstLine = false;
		}

		private void Controller_NumberedListChanged(object sender, EventArgs e)
		{

		}

		private void Controller_FontColorChanged(object sender, EventArgs e)
		{
			// Comparing before setting avoids a redundant format change.
			if (this.SelectionColor != this.Controller.FontColor)
				this.SelectionColor = this.Controller.FontColor;
		}

		private void Controller_VerticalAlignmentChanged(object sender, EventArgs e)
		{

		}
		#endregion
		#endregion
	}
}
