/*
 * Toolbar items for commands whose Info is a list or a colour selector. Each constructor casts the
 * command's Info to the expected type, and each user choice goes to Info.Execute. The combo box
 * also listens for ValueSet so it shows values set elsewhere, and the colour button hosts a
 * ColorSelectorPanel in a popup.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Quaratia.Ubiquity.Component.Commands;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Client.Common.ColorSelector;

namespace Quaratia.Ubiquity.Component
{
	/// <summary>
	/// The toolbar list of a list command: choosing an entry, or typing one and pressing Enter,
	/// sets the command's value (the entry's value for a ListValueCommandInfo).
	/// </summary>
	internal class CommandComboBox : ToolStripComboBox
	{
		private Command _Command;
		private ListCommandInfo _Info;
		/// <summary>
		/// True while Info_ValueSet changes the selection, so the OnSelectedIndexChanged it
		/// triggers does not execute the command again.
		/// </summary>
		private bool _Updating;

		public CommandComboBox(Command command)
		{
			_Command = command;
			_Info = (ListCommandInfo)command.Info;
			DropDownStyle = ComboBoxStyle.DropDown;
			AutoSize = false;
			Width = _Info.Width;
			Items.AddRange(_Info.Items);
			_Info.ValueSet += new EventHandler(Info_ValueSet);
		}

		private void Info_ValueSet(object sender, EventArgs e)
		{
			_Updating = true;
			// A null value shows as empty text. With Values {"8","10","12"} and value 10, index 1
			// is selected; a value not in Values, or a plain ListCommandInfo, goes straight into
			// Text.
			string text = _Info.Value == null ? "" : _Info.Value.ToString();
			ListValueCommandInfo valueInfo = _Info as ListValueCommandInfo;
			if (valueInfo != null && Array.IndexOf(valueInfo.Values, text) >= 0)
				SelectedIndex = Array.IndexOf(valueInfo.Values, text);
			else
				Text = text;
			_Updating = false;
		}

		protected override void OnSelectedIndexChanged(EventArgs e)
		{
			base.OnSelectedIndexChanged(e);
			// A cleared selection (index -1) executes nothing.
			if (_Updating || SelectedIndex < 0)
				return;
			ListValueCommandInfo valueInfo = _Info as ListValueCommandInfo;
			// Values is read at the same index as Items, so it needs at least as many entries.
			_Info.Execute(valueInfo != null ? valueInfo.Values[SelectedIndex] : (string)SelectedItem);
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			base.OnKeyDown(e);
			// Enter sends the raw typed text, not a Values entry, even for a ListValueCommandInfo.
			if (e.KeyCode == Keys.Enter)
				_Info.Execute(Text);
		}
	}

	/// <summary>
	/// The toolbar button of a colour command: a click opens the colour palette beneath it,
	/// whose "Auto" (when allowed) gives Color.Empty and "Other" (when allowed) a colour dialog.
	/// </summary>
	internal class CommandColorButton : ToolStripButton
	{
		private ColorSelectCommandInfo _Info;
		private NonFocusingPopupControlContainer _Popup = new NonFocusingPopupControlContainer();
		private ColorSelectorPanel _Panel = new ColorSelectorPanel();

		public CommandColorButton(Command command, string text) : base(text)
		{
			_Info = (ColorSelectCommandInfo)command.Info;
			_Popup.Size = _Panel.Size;
			_Popup.Controls.Add(_Panel);
			_Panel.ColorSelected += new ColorSelectedEventHandler(Panel_ColorSelected);
			_Panel.AutoSelected += new EventHandler(Panel_AutoSelected);
			_Panel.OtherSelected += new EventHandler(Panel_OtherSelected);
		}

		protected override void OnClick(EventArgs e)
		{
			base.OnClick(e);
			// Bounds is relative to the owning strip, so its bottom-left corner is converted to
			// screen coordinates, which opens the palette right below the button.
			_Popup.ShowPopup(Parent.PointToScreen(new Point(Bounds.Left, Bounds.Bottom)));
		}

		private void Panel_ColorSelected(object sender, ColorSelectedEventArgs e)
		{
			_Popup.HidePopup();
			_Info.Execute(e.Color);
		}

		private void Panel_AutoSelected(object sender, EventArgs e)
		{
			_Popup.HidePopup();
			// If Auto is not allowed, the choice is dropped once the popup is closed.
			if (_Info.AllowAuto)
				_Info.Execute(Color.Empty);
		}

		private void Panel_OtherSelected(object sender, EventArgs e)
		{
			_Popup.HidePopup();
			if (!_Info.AllowOther)
				return;
			ColorDialog dialog = new ColorDialog();
			// The dialog starts on the current colour only when the value is a Color.
			if (_Info.Value is Color)
				dialog.Color = (Color)_Info.Value;
			if (dialog.ShowDialog() == DialogResult.OK)
				_Info.Execute(dialog.Color);
		}
	}
}
