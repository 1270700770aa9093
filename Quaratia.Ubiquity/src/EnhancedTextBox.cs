/*
 * A TextBox with a FillColor that shows Transparent as white, and a HorizontalAlignment in
 * StringAlignment terms. AlignmentFunctions converts that value to and from TextAlign.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

using Quaratia.Ubiquity.Drawing;

namespace Quaratia.Ubiquity
{
	/// <summary>
	/// Summary description for EnhancedTexBox.
	/// </summary>
	public class EnhancedTextBox : TextBox
	{
		private Color _FillColor;

		public event EventHandler HorizontalAlignmentChanged = null;
		public void OnHorizontalAlignmentChanged(EventArgs e)
		{
			if (HorizontalAlignmentChanged != null)
				HorizontalAlignmentChanged(this, e);
		}

		public EnhancedTextBox()
		{

		}

		#region Overrides
		protected override void OnTextAlignChanged(EventArgs e)
		{
			// Any TextAlign change, direct or through HorizontalAlignment, raises
			// HorizontalAlignmentChanged before the base TextAlignChanged.
			OnHorizontalAlignmentChanged(e);
			base.OnTextAlignChanged (e);
		}

		#endregion

		public Color FillColor
		{
			get { return _FillColor; }
			set
			{
				_FillColor = value;
				// Transparent is stored as it is but shown as a white background, as in
				// EnhancedRichTextBox.
				if (value != Color.Transparent)
					BackColor = value;
				else
					BackColor = Color.White;
			}
		}

		public StringAlignment HorizontalAlignment
		{
			get
			{
				return AlignmentFunctions.GetStringAlignment(this.TextAlign);
			}
			set
			{
				this.TextAlign = AlignmentFunctions.GetHorizontalAlignment(value);
			}
		}

	}
}
