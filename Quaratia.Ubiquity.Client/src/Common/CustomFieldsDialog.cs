/*
 * A modal dialog that edits the custom property keys a DesignDocument holds for one object type:
 * it can add a typed field, remove, rename and reorder fields, and edit a select list's choices.
 * The constructor builds one hidden tab whose Tag is the object type string, then sets
 * _CurrentDocumentObjectType and fills the list view from _Document.GetPropertyKey. Each edit
 * handler fetches that DocumentPropertyKey again, calls its changing method, and then either
 * rebuilds the list with ResetListView or patches the selected row.
 * KeysListView_SelectedIndexChanged enables or disables Rename and Edit SelectList by reading the
 * selected row's Type column. Edits reach the document as each button is pressed, and Done only
 * closes the dialog with OK.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;

namespace Quaratia.Ubiquity.Client.Common
{
	/// <summary>
	/// Summary description for CustomFieldsDialog.
	/// </summary>
	public class CustomFieldsDialog : System.Windows.Forms.Form
	{
		/// <summary>
		/// The document whose property keys every handler reads and changes.
		/// </summary>
		private DesignDocument _Document;
		/// <summary>
		/// Maps an object type string to its TabPage. InitTab looks up startKey here, and a key
		/// that was never added gives null.
		/// </summary>
		private Hashtable _TabPages = new Hashtable();
		/// <summary>
		/// Object type whose keys the list shows, and which every handler passes to GetPropertyKey.
		/// It is set only through SetDocumentObjectType, so the list is refreshed whenever it
		/// changes.
		/// </summary>
		private string _CurrentDocumentObjectType;
		private System.Windows.Forms.ComboBox DataTypeComboBox;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ListView KeysListView;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.TabControl CustomFieldsTab;
		private System.Windows.Forms.TextBox FieldNameTextBox;
		private System.Windows.Forms.Button DeleteButton;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.Button AddButton;
		private System.Windows.Forms.Button DoneButton;
		private System.Windows.Forms.Button MoveUpButton;
		private System.Windows.Forms.Button MoveDownButton;
		private System.Windows.Forms.Button EditSelectListButton;
		private System.Windows.Forms.Button renameButton;

		/// <summary>
		/// The order matters: the tab table must exist before InitTab looks up startKey, and
		/// _Document must be set before anything reaches ResetListView. startKey is expected to be
		/// a key added by InitializeTabPages.
		/// </summary>
		public CustomFieldsDialog(DesignDocument document, string startKey)
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			InitializeTabPages();

			_Document = document;
			InitTab(startKey);
			// Called directly rather than through the tab's SelectedIndexChanged event, which does
			// not fire when the only tab is already selected.
			SetDocumentObjectType(startKey);
			// Index 0 is "Text", so the type matches the default branch in AddButton_Click.
			DataTypeComboBox.SelectedIndex=0;
		}

		private void InitializeTabPages()
		{
				// This string is both the table key and the tab Tag.
				// CustomFieldsTab_SelectedIndexChanged passes the Tag to the document as the
				// object type.
				string objectType = "Quaratia::DiagramObject";
				TabPage tp = new TabPage(objectType);
				_TabPages.Add(objectType, tp);

				// CustomFieldsTab is hidden (Visible is false in InitializeComponent), so this
				// page serves only to carry the Tag.
				tp.Size = new Size(400, 0);
				tp.Tag = objectType;
				CustomFieldsTab.Controls.Add(tp);
		}

		private void InitTab(string startKey)
		{
			CustomFieldsTab.SelectedTab = (TabPage) _TabPages[startKey];
		}

		private void SetDocumentObjectType(string pkType)
		{
			_CurrentDocumentObjectType = pkType;
			ResetListView();
		}

		private void ResetListView()
		{
			// The rows follow the order of KeyNames, so after MoveProperty the list comes out in
			// the new order.
			DocumentPropertyKey pk = _Document.GetPropertyKey(_CurrentDocumentObjectType);

			// Clearing removes every row and with it any selection, so handlers that keep a
			// selection must set it again afterwards.
			KeysListView.Items.Clear();
			foreach(string key in pk.KeyNames)
			{
				ListViewItem item = KeysListView.Items.Add(key);
				// The Type column holds the enum's ToString text. EditSelectListButton_Click and
				// KeysListView_SelectedIndexChanged compare it to "SelectList".
				item.SubItems.Add(pk.GetPropertyDataType(key).ToString());
			}
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.DataTypeComboBox = new System.Windows.Forms.ComboBox();
			this.label1 = new System.Windows.Forms.Label();
			this.AddButton = new System.Windows.Forms.Button();
			this.KeysListView = new System.Windows.Forms.ListView();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.DoneButton = new System.Windows.Forms.Button();
			this.CustomFieldsTab = new System.Windows.Forms.TabControl();
			this.DeleteButton = new System.Windows.Forms.Button();
			this.FieldNameTextBox = new System.Windows.Forms.TextBox();
			this.MoveUpButton = new System.Windows.Forms.Button();
			this.MoveDownButton = new System.Windows.Forms.Button();
			this.EditSelectListButton = new System.Windows.Forms.Button();
			this.renameButton = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// DataTypeComboBox
			// 
			this.DataTypeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.DataTypeComboBox.Items.AddRange(new object[] {
																  "Text",
																  "Number",
																  "Date",
																  "SelectList"});
			this.DataTypeComboBox.Location = new System.Drawing.Point(64, 8);
			this.DataTypeComboBox.Name = "DataTypeComboBox";
			this.DataTypeComboBox.Size = new System.Drawing.Size(104, 21);
			this.DataTypeComboBox.TabIndex = 1;
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(8, 8);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(48, 23);
			this.label1.TabIndex = 2;
			this.label1.Text = "Add new";
			this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// AddButton
			// 
			this.AddButton.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.AddButton.Location = new System.Drawing.Point(344, 8);
			this.AddButton.Name = "AddButton";
			this.AddButton.Size = new System.Drawing.Size(80, 23);
			this.AddButton.TabIndex = 3;
			this.AddButton.Text = "Add";
			this.AddButton.Click += new System.EventHandler(this.AddButton_Click);
			// 
			// KeysListView
			// 
			this.KeysListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
																						   this.columnHeader1,
																						   this.columnHeader2});
			this.KeysListView.FullRowSelect = true;
			this.KeysListView.Location = new System.Drawing.Point(8, 40);
			this.KeysListView.MultiSelect = false;
			this.KeysListView.Name = "KeysListView";
			this.KeysListView.Size = new System.Drawing.Size(328, 200);
			this.KeysListView.TabIndex = 4;
			this.KeysListView.View = System.Windows.Forms.View.Details;
			this.KeysListView.SelectedIndexChanged += new System.EventHandler(this.KeysListView_SelectedIndexChanged);
			// 
			// columnHeader1
			// 
			this.columnHeader1.Text = "Field";
			this.columnHeader1.Width = 170;
			// 
			// columnHeader2
			// 
			this.columnHeader2.Text = "Type";
			this.columnHeader2.Width = 154;
			// 
			// DoneButton
			// 
			this.DoneButton.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.DoneButton.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.DoneButton.Location = new System.Drawing.Point(344, 216);
			this.DoneButton.Name = "DoneButton";
			this.DoneButton.Size = new System.Drawing.Size(80, 23);
			this.DoneButton.TabIndex = 5;
			this.DoneButton.Text = "Done";
			// 
			// CustomFieldsTab
			// 
			this.CustomFieldsTab.Appearance = System.Windows.Forms.TabAppearance.Buttons;
			this.CustomFieldsTab.ItemSize = new System.Drawing.Size(61, 18);
			this.CustomFieldsTab.Location = new System.Drawing.Point(8, 8);
			this.CustomFieldsTab.Name = "CustomFieldsTab";
			this.CustomFieldsTab.SelectedIndex = 0;
			this.CustomFieldsTab.Size = new System.Drawing.Size(424, 24);
			this.CustomFieldsTab.TabIndex = 7;
			this.CustomFieldsTab.Visible = false;
			this.CustomFieldsTab.SelectedIndexChanged += new System.EventHandler(this.CustomFieldsTab_SelectedIndexChanged);
			// 
			// DeleteButton
			// 
			this.DeleteButton.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.DeleteButton.Location = new System.Drawing.Point(344, 40);
			this.DeleteButton.Name = "DeleteButton";
			this.DeleteButton.Size = new System.Drawing.Size(80, 23);
			this.DeleteButton.TabIndex = 6;
			this.DeleteButton.Text = "Remove";
			this.DeleteButton.Click += new System.EventHandler(this.DeleteButton_Click);
			// 
			// FieldNameTextBox
			// 
			this.FieldNameTextBox.Location = new System.Drawing.Point(176, 8);
			this.FieldNameTextBox.Name = "FieldNameTextBox";
			this.FieldNameTextBox.Size = new System.Drawing.Size(160, 20);
			this.FieldNameTextBox.TabIndex = 5;
			this.FieldNameTextBox.Text = "";
			// 
			// MoveUpButton
			// 
			this.MoveUpButton.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.MoveUpButton.Location = new System.Drawing.Point(344, 104);
			this.MoveUpButton.Name = "MoveUpButton";
			this.MoveUpButton.Size = new System.Drawing.Size(80, 23);
			this.MoveUpButton.TabIndex = 8;
			this.MoveUpButton.Text = "Move Up";
			this.MoveUpButton.Click += new System.EventHandler(this.MoveUpButton_Click);
			// 
			// MoveDownButton
			// 
			this.MoveDownButton.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.MoveDownButton.Location = new System.Drawing.Point(344, 136);
			this.MoveDownButton.Name = "MoveDownButton";
			this.MoveDownButton.Size = new System.Drawing.Size(80, 23);
			this.MoveDownButton.TabIndex = 9;
			this.MoveDownButton.Text = "Move Down";
			this.MoveDownButton.Click += new System.EventHandler(this.MoveDownButton_Click);
			// 
			// EditSelectListButton
			// 
			this.EditSelectListButton.Enabled = false;
			this.EditSelectListButton.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.EditSelectListButton.Location = new System.Drawing.Point(344, 168);
			this.EditSelectListButton.Name = "EditSelectListButton";
			this.EditSelectListButton.Size = new System.Drawing.Size(80, 40);
			this.EditSelectListButton.TabIndex = 10;
			this.EditSelectListButton.Text = "Edit SelectList";
			this.EditSelectListButton.Click += new System.EventHandler(this.EditSelectListButton_Click);
			// 
			// renameButton
			// 
			this.renameButton.Enabled = false;
			this.renameButton.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.renameButton.Location = new System.Drawing.Point(344, 72);
			this.renameButton.Name = "renameButton";
			this.renameButton.Size = new System.Drawing.Size(80, 23);
			this.renameButton.TabIndex = 11;
			this.renameButton.Text = "Rename";
			this.renameButton.Click += new System.EventHandler(this.renameButton_Click);
			// 
			// CustomFieldsDialog
			// 
			this.AcceptButton = this.DoneButton;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(434, 248);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.renameButton,
																		  this.EditSelectListButton,
																		  this.MoveDownButton,
																		  this.MoveUpButton,
																		  this.DoneButton,
																		  this.DeleteButton,
																		  this.AddButton,
																		  this.DataTypeComboBox,
																		  this.FieldNameTextBox,
																		  this.KeysListView,
																		  this.label1,
																		  this.CustomFieldsTab});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "CustomFieldsDialog";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Customize Fields";
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// On a rejected name nothing is added and the text box keeps its contents for another try.
		/// A successful add also leaves the name in the box.
		/// </summary>
		private void AddButton_Click(object sender, System.EventArgs e)
		{
			DocumentDataType ddt;
			// These cases must match the combo items exactly. Any other text falls through to
			// Text.
			switch (DataTypeComboBox.Text)
			{
				case "Number":
					ddt = DocumentDataType.Number;
					break;
				case "Date":
					ddt = DocumentDataType.Date;
					break;
				case "SelectList":
					ddt = DocumentDataType.SelectList;
					break;
				default:
					ddt = DocumentDataType.Text;
					break;
			}

			// The length check is needed because IsValidFieldName accepts an empty string.
			if(FieldNameTextBox.Text.Length>0 && IsValidFieldName(FieldNameTextBox.Text))
			{
				_Document.GetPropertyKey(_CurrentDocumentObjectType)
						  .AddProperty(FieldNameTextBox.Text, ddt);
				ResetListView();
			}
			else
				MessageBox.Show("The field name is invalid. Please try again.");
		}

		/// <summary>
		/// Worked example: "Label" becomes "LABEL", which matches, so the method returns false,
		/// while "Labels" passes. A name of a single space passes both this check and the length
		/// check in the callers.
		/// </summary>
		private bool IsValidFieldName(string field)
		{
			// Rejects any name containing a double quote, and the names ID, LABEL and LINK in any
			// letter case.
			if ( field.IndexOf("\"") != -1 )
				return false;
			else if (field.ToUpper().Equals("ID") || field.ToUpper().Equals("LABEL") || field.ToUpper().Equals("LINK"))
				return false;
			return true;
		}
		
		private void CustomFieldsTab_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// The Tag holds the same string as the table key, so this selects the same object type
			// that the constructor passed in.
			SetDocumentObjectType((string) CustomFieldsTab.SelectedTab.Tag);
		}

		private void DeleteButton_Click(object sender, System.EventArgs e)
		{
			if (KeysListView.SelectedItems.Count > 0 &&
				MessageBox.Show("Are you sure you want to delete this field?\nIt cannot be undone.", 
				"Warning", MessageBoxButtons.YesNo) == DialogResult.Yes)
			{
				// The first column holds the key name that ResetListView wrote, and that name is
				// what DeleteProperty receives.
				string key = KeysListView.SelectedItems[0].Text;
				if (key.Length>0)
				{
					_Document.GetPropertyKey(_CurrentDocumentObjectType)
							 .DeleteProperty(key);
					ResetListView();
				}
			}
		}

		private void MoveUpButton_Click(object sender, System.EventArgs e)
		{	
			int i = -1;
			if (KeysListView.SelectedIndices.Count > 0 )
				i = KeysListView.SelectedIndices[0];

			// The first row cannot move up.
			if ( i != -1 && i > 0 )
			{
				string propName = KeysListView.Items[i].Text;
				DocumentPropertyKey pk = _Document.GetPropertyKey(_CurrentDocumentObjectType);
				// Worked example: with row 2 selected, the field moves one place up, the list is
				// rebuilt, and row 1 is selected.
				pk.MoveProperty(propName,-1);
				// Rebuilding the list clears the selection, so the moved row is selected again at
				// its new index.
				ResetListView();
				KeysListView.Items[i-1].Selected = true;
			}
			// Focus returns to the list even when nothing was moved.
			KeysListView.Focus();
		}

		private void MoveDownButton_Click(object sender, System.EventArgs e)
		{			
			int i = -1;
			if (KeysListView.SelectedIndices.Count > 0 )
				i = KeysListView.SelectedIndices[0];

			// The last row cannot move down.
			if ( i != -1 && i < KeysListView.Items.Count - 1 )
			{
				string propName = KeysListView.Items[i].Text;
				DocumentPropertyKey pk = _Document.GetPropertyKey(_CurrentDocumentObjectType);
				// Worked example: with three rows, row 2 fails the check and stays put, while row
				// 0 moves to index 1 and is selected again there.
				pk.MoveProperty(propName,1);
				ResetListView();
				KeysListView.Items[i+1].Selected = true;
			}
			KeysListView.Focus();
		}

		private void EditSelectListButton_Click(object sender, System.EventArgs e)
		{
			int i = -1;
			if (KeysListView.SelectedIndices.Count > 0 )
				i = KeysListView.SelectedIndices[0];

			if ( i != -1 && KeysListView.Items[i].SubItems[1].Text.Equals("SelectList") )
			{
				string propName = KeysListView.Items[i].Text;
				DocumentPropertyKey pk = _Document.GetPropertyKey(_CurrentDocumentObjectType);
				// The editor starts from the field's current choice text. Any result other than OK
				// leaves the key unchanged.
				SelectListEditor editor = new SelectListEditor(pk.GetPropertySelectListText(propName));
				if ( editor.ShowDialog() == DialogResult.OK )
				{
					// Only the choices change, so the list view needs no refresh.
					pk.SetPropertySelectListText(propName, editor.ListText );
				}
			}
			KeysListView.Focus();
		}

		private void KeysListView_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// This handler runs on every selection change. Rename is enabled for any selected row,
			// and Edit SelectList only when that row's Type column reads "SelectList".
			int i = -1;
			if (KeysListView.SelectedIndices.Count > 0 )
				i = KeysListView.SelectedIndices[0];

			if ( i != -1 && KeysListView.Items[i].SubItems[1].Text.Equals("SelectList") )
				EditSelectListButton.Enabled = true;
			else
				EditSelectListButton.Enabled = false;

			if ( i != -1 )
			{
				renameButton.Enabled = true;
			}
			else
				renameButton.Enabled = false;
		}

		private void renameButton_Click(object sender, System.EventArgs e)
		{
			DocumentPropertyKey pk = _Document.GetPropertyKey(_CurrentDocumentObjectType);
			NameChangeDialog keyNameDlg = new NameChangeDialog();
			// The button is enabled only while a row is selected, so SelectedItems[0] exists here.
			string currName = KeysListView.SelectedItems[0].Text;
			keyNameDlg.NameValue = currName;
			// Keeping the same name skips both validation and the rename.
			if (keyNameDlg.ShowDialog()==DialogResult.OK && (!keyNameDlg.NameValue.Equals(currName)) )
			{
				// An invalid new name leaves both the key and the row untouched. The dialog only
				// shows the message and does not reopen.
				if(keyNameDlg.NameValue.Length>0 && IsValidFieldName(keyNameDlg.NameValue))
				{
					// The key is renamed before the row text changes, so if this call throws, the
					// row still shows the old name.
					pk.RenameProperty(currName, keyNameDlg.NameValue);
					// Updating the item in place keeps the current selection, which a
					// ResetListView would clear.
					KeysListView.SelectedItems[0].Text = keyNameDlg.NameValue;
				}
				else
					MessageBox.Show("The field name is invalid. Please try again.");

			}

		}
	}
}
