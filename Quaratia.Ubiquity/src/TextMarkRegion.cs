/*
 * Tracks a region of text in a RichTextBox and follows that control's selection. BindTo attaches
 * the region to one control at a time by subscribing to its text, keypress and selection events.
 * Each selection change records the control's selection start and length. FirstCharIndex and
 * Length are plain values set by callers and are not adjusted by this code.
 */
using System;

using System.Windows.Forms;

namespace Quaratia.Ubiquity
{
	public class TextMarkRegion
	{
		RichTextBox _Editor;
		int _FirstCharIndex;

		public int FirstCharIndex
		{
			get { return _FirstCharIndex; }
			set { _FirstCharIndex = value; }
		}

		int _Length;

		public int Length
		{
			get { return _Length; }
			set { _Length = value; }
		}

		#region Events
		int _LastSelectionStart;

		int _LastSelectionLength;
		#endregion

		public TextMarkRegion()
		{
		}

		/// <summary>
		/// Rebinding to the control already bound returns early, so its handlers are not subscribed
		/// twice; otherwise the old control is detached first, and passing null leaves the region
		/// unbound.
		/// </summary>
		public void BindTo(RichTextBox rtb)
		{
			if (_Editor != null)
			{
				if (rtb == _Editor)
					return;

				UnBindEvents();
			}

			_Editor = rtb;

			if (rtb != null)
				BindEvents();
		}

		/// <summary>
		/// Needs _Editor to be set, and each call adds another subscription, so it is normally
		/// reached through BindTo.
		/// </summary>
		public void BindEvents()
		{
			_Editor.TextChanged += new EventHandler(this.Editor_TextChanged);

			_Editor.KeyPress += new KeyPressEventHandler(Editor_KeyPress);

			_Editor.SelectionChanged += new EventHandler(Editor_SelectionChanged);
		}

		/// <summary>
		/// Removing with new delegate instances works because delegates compare equal when their
		/// target and method match.
		/// </summary>
		public void UnBindEvents()
		{
			_Editor.TextChanged -= new EventHandler(this.Editor_TextChanged);

			_Editor.KeyPress -= new KeyPressEventHandler(Editor_KeyPress);

			_Editor.SelectionChanged -= new EventHandler(Editor_SelectionChanged);
		}

		public void Editor_TextChanged(object sender, EventArgs ea)
		{
		}

		public void Editor_KeyPress(object sender, KeyPressEventArgs ea)
		{
		}

		/// <summary>
		/// Keeps the latest selection so it is still available after the control moves on.
		/// </summary>
		public void Editor_SelectionChanged(object sender, EventArgs e)
		{
			_LastSelectionStart = _Editor.SelectionStart;
			_LastSelectionLength = _Editor.SelectionLength;
		}
	}
}
