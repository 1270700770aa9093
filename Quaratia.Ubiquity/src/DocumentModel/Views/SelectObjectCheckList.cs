/*
 * A user control that edits an ArrayList of SelectObject options through a checked list box, with
 * row i always showing list item i. Setting SelectObjectArrayList rebuilds the rows from the list.
 * Ticking a row writes Selected back to that item. Add appends to both the list and the rows,
 * creating the option in Document. Remove deletes the highlighted index from both.
 */
using System;
using System.Collections;
using System.Windows.Forms;

namespace Quaratia.Ubiquity.DocumentModel.Views
{
	/// <summary>
	/// Edits a list of SelectObject options: each is a checked line, checked when Selected. Add
	/// appends the text typed in the box as a new option, Remove takes out the highlighted one.
	/// </summary>
	public class SelectObjectCheckList : UserControl
	{
		private PersistableDocument _Document;
		private ArrayList _SelectObjectArrayList;

		private CheckedListBox _OptionList;
		private System.Windows.Forms.TextBox _NewOptionBox;
		private System.Windows.Forms.Button _AddButton;
		private System.Windows.Forms.Button _RemoveButton;

		public SelectObjectCheckList()
		{
			_OptionList = new CheckedListBox();
			_OptionList.CheckOnClick = true;
			_OptionList.Dock = DockStyle.Fill;
			// ItemCheck is raised before the check state changes, so the handler reads e.NewValue
			// rather than the row's current state.
			_OptionList.ItemCheck += new ItemCheckEventHandler(OptionList_ItemCheck);

			_NewOptionBox = new System.Windows.Forms.TextBox();
			_NewOptionBox.Dock = DockStyle.Fill;

			_AddButton = new System.Windows.Forms.Button();
			_AddButton.Text = "Add";
			_AddButton.FlatStyle = FlatStyle.Flat;
			_AddButton.Dock = DockStyle.Right;
			_AddButton.Click += new EventHandler(AddButton_Click);

			_RemoveButton = new System.Windows.Forms.Button();
			_RemoveButton.Text = "Remove";
			_RemoveButton.FlatStyle = FlatStyle.Flat;
			_RemoveButton.Dock = DockStyle.Right;
			_RemoveButton.Click += new EventHandler(RemoveButton_Click);

			Panel bottom = new Panel();
			bottom.Height = 24;
			bottom.Dock = DockStyle.Bottom;
			// The Fill text box is added before the right-docked buttons, so it takes only the
			// width they leave.
			bottom.Controls.Add(_NewOptionBox);
			bottom.Controls.Add(_AddButton);
			bottom.Controls.Add(_RemoveButton);

			Controls.Add(_OptionList);
			Controls.Add(bottom);
		}

		/// <summary>
		/// The document new options are created in.
		/// </summary>
		public PersistableDocument Document
		{
			get { return _Document; }
			set { _Document = value; }
		}

		/// <summary>
		/// The options being edited; the list is changed in place.
		/// </summary>
		public ArrayList SelectObjectArrayList
		{
			get { return _SelectObjectArrayList; }
			set
			{
				_SelectObjectArrayList = value;
				// Rows are rebuilt in list order, because the other handlers match rows to list
				// items by index.
				_OptionList.Items.Clear();
				if (value == null)
					return;
				foreach (SelectObject option in value)
					_OptionList.Items.Add(option.TextValue, option.Selected);
			}
		}

		public bool ShowAdd
		{
			get { return _AddButton.Visible; }
			set
			{
				_AddButton.Visible = value;
				_NewOptionBox.Visible = value;
			}
		}

		public bool ShowRemove
		{
			get { return _RemoveButton.Visible; }
			set { _RemoveButton.Visible = value; }
		}

		private void OptionList_ItemCheck(object sender, ItemCheckEventArgs e)
		{
			if (_SelectObjectArrayList != null)
				((SelectObject) _SelectObjectArrayList[e.Index]).Selected = (e.NewValue == CheckState.Checked);
		}

		private void AddButton_Click(object sender, EventArgs e)
		{
			// Text is trimmed, so "  red " adds "red". Blank text, or no list, makes Add do
			// nothing.
			string text = _NewOptionBox.Text.Trim();
			if (text.Length == 0 || _SelectObjectArrayList == null)
				return;
			_SelectObjectArrayList.Add(new SelectObject(_Document, text, false));
			_OptionList.Items.Add(text, false);
			_NewOptionBox.Text = "";
		}

		private void RemoveButton_Click(object sender, EventArgs e)
		{
			int index = _OptionList.SelectedIndex;
			// SelectedIndex is -1 when no row is highlighted.
			if (index < 0)
				return;
			// The list and the rows lose the same index, so they stay aligned.
			_SelectObjectArrayList.RemoveAt(index);
			_OptionList.Items.RemoveAt(index);
		}
	}
}
