using System;
using System.Drawing;
using System.Windows.Forms;
using Quaratia.Ubiquity.Component.Commands;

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
		private bool _Updating;

		public CommandComboBox(Command command)
		{
			_Command = command;
			_Info = (ListCommandInfo)command.Info;
			DropDownStyle = _Info.Style == ListCommandInfoStyle.DropDown ? ComboBoxStyle.DropDown : ComboBoxStyle.DropDownList;
			AutoSize = false;
			Width = _Info.Width;
			Items.AddRange(_Info.Items);
			_Info.ValueSet += new EventHandler(Info_ValueSet);
		}

		private void Info_ValueSet(object sender, EventArgs e)
		{
			_Updating = true;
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
			if (_Updating || SelectedIndex < 0)
				return;
			ListValueCommandInfo valueInfo = _Info as ListValueCommandInfo;
			_Info.Execute(valueInfo != null ? valueInfo.Values[SelectedIndex] : (string)SelectedItem);
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			base.OnKeyDown(e);
			if (e.KeyCode == Keys.Enter && _Info.Style == ListCommandInfoStyle.DropDown)
				_Info.Execute(Text);
		}
	}

	/// <summary>
	/// The toolbar button of a colour command: its drop-down offers
	/// the palette, "Auto" and "Other...".
	/// </summary>
	internal class CommandColorButton : ToolStripDropDownButton
	{
		private ColorSelectCommandInfo _Info;

		public CommandColorButton(Command command, string text) : base(text)
		{
			_Info = (ColorSelectCommandInfo)command.Info;
			if (_Info.AllowAuto)
				DropDownItems.Add(new ToolStripMenuItem("Auto", null, new EventHandler(Auto_Click)));
			foreach (Color color in _Info.Colors)
			{
				ToolStripMenuItem item = new ToolStripMenuItem(color.Name, SwatchImage(color), new EventHandler(Color_Click));
				item.Tag = color;
				DropDownItems.Add(item);
			}
			if (_Info.AllowOther)
				DropDownItems.Add(new ToolStripMenuItem("Other...", null, new EventHandler(Other_Click)));
		}

		private static Image SwatchImage(Color color)
		{
			Bitmap bitmap = new Bitmap(16, 16);
			using (Graphics g = Graphics.FromImage(bitmap))
			{
				g.Clear(color);
				g.DrawRectangle(Pens.Gray, 0, 0, 15, 15);
			}
			return bitmap;
		}

		private void Auto_Click(object sender, EventArgs e)
		{
			_Info.Execute(Color.Empty);
		}

		private void Color_Click(object sender, EventArgs e)
		{
			_Info.Execute((Color)((ToolStripItem)sender).Tag);
		}

		private void Other_Click(object sender, EventArgs e)
		{
			ColorDialog dialog = new ColorDialog();
			if (_Info.Value is Color)
				dialog.Color = (Color)_Info.Value;
			if (dialog.ShowDialog() == DialogResult.OK)
				_Info.Execute(dialog.Color);
		}
	}
}
