/*
 * Edits the generation settings of a prototype: its destination folder, annotations, rich text as
 * images, link style and which element fields are shown. Setting CurrentPrototype copies its
 * values into the controls, and the OK button's click copies them back, so Cancel leaves the
 * prototype as it was. CurrentPrototype must be set before the user can press OK, because the OK
 * handler writes to it without a null check.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;

namespace Quaratia.Ubiquity.Component.Dialogs
{
	/// <summary>
	/// Shows the destination folder and the options of a prototype, and writes them back to it on
	/// OK.
	/// </summary>
	public class PrototypeDialog : System.Windows.Forms.Form
	{
		private Prototype _CurrentPrototype;
		private System.Windows.Forms.TabControl PrototypeTab;
		private System.Windows.Forms.TabPage GeneralPage;
		private System.Windows.Forms.TabPage FieldsPage;
		private System.Windows.Forms.Label FolderLabel;
		private System.Windows.Forms.TextBox FolderTextBox;
		private System.Windows.Forms.Button BrowseButton;
		private System.Windows.Forms.CheckBox AnnotationsCheckBox;
		private System.Windows.Forms.CheckBox RichTextCheckBox;
		private System.Windows.Forms.Label LinkStyleLabel;
		private System.Windows.Forms.ComboBox LinkStyleComboBox;
		private System.Windows.Forms.Label FieldsLabel;
		private System.Windows.Forms.CheckedListBox FieldsListBox;
		private System.Windows.Forms.Button ButtonOK;
		private System.Windows.Forms.Button ButtonCancel;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public PrototypeDialog()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			// In the order of PrototypeLinkStyle, so the index is the value.
			LinkStyleComboBox.Items.AddRange(new object[] {
															  "Always display targets",
															  "Display multiple targets only",
															  "Never display targets"});
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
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
			this.PrototypeTab = new System.Windows.Forms.TabControl();
			this.GeneralPage = new System.Windows.Forms.TabPage();
			this.FieldsPage = new System.Windows.Forms.TabPage();
			this.FolderLabel = new System.Windows.Forms.Label();
			this.FolderTextBox = new System.Windows.Forms.TextBox();
			this.BrowseButton = new System.Windows.Forms.Button();
			this.AnnotationsCheckBox = new System.Windows.Forms.CheckBox();
			this.RichTextCheckBox = new System.Windows.Forms.CheckBox();
			this.LinkStyleLabel = new System.Windows.Forms.Label();
			this.LinkStyleComboBox = new System.Windows.Forms.ComboBox();
			this.FieldsLabel = new System.Windows.Forms.Label();
			this.FieldsListBox = new System.Windows.Forms.CheckedListBox();
			this.ButtonOK = new System.Windows.Forms.Button();
			this.ButtonCancel = new System.Windows.Forms.Button();
			this.PrototypeTab.SuspendLayout();
			this.GeneralPage.SuspendLayout();
			this.FieldsPage.SuspendLayout();
			this.SuspendLayout();
			// 
			// PrototypeTab
			// 
			this.PrototypeTab.Controls.AddRange(new System.Windows.Forms.Control[] {
																					   this.GeneralPage,
																					   this.FieldsPage});
			this.PrototypeTab.Location = new System.Drawing.Point(8, 8);
			this.PrototypeTab.Name = "PrototypeTab";
			this.PrototypeTab.SelectedIndex = 0;
			this.PrototypeTab.Size = new System.Drawing.Size(384, 224);
			this.PrototypeTab.TabIndex = 0;
			// 
			// GeneralPage
			// 
			this.GeneralPage.Controls.AddRange(new System.Windows.Forms.Control[] {
																					  this.FolderLabel,
																					  this.FolderTextBox,
																					  this.BrowseButton,
																					  this.AnnotationsCheckBox,
																					  this.RichTextCheckBox,
																					  this.LinkStyleLabel,
																					  this.LinkStyleComboBox});
			this.GeneralPage.Location = new System.Drawing.Point(4, 22);
			this.GeneralPage.Name = "GeneralPage";
			this.GeneralPage.Size = new System.Drawing.Size(376, 198);
			this.GeneralPage.TabIndex = 0;
			this.GeneralPage.Text = "General";
			// 
			// FolderLabel
			// 
			this.FolderLabel.Location = new System.Drawing.Point(8, 12);
			this.FolderLabel.Name = "FolderLabel";
			this.FolderLabel.Size = new System.Drawing.Size(360, 16);
			this.FolderLabel.TabIndex = 0;
			this.FolderLabel.Text = "Destination folder:";
			// 
			// FolderTextBox
			// 
			this.FolderTextBox.Location = new System.Drawing.Point(8, 32);
			this.FolderTextBox.Name = "FolderTextBox";
			this.FolderTextBox.Size = new System.Drawing.Size(280, 20);
			this.FolderTextBox.TabIndex = 1;
			this.FolderTextBox.Text = "";
			// 
			// BrowseButton
			// 
			this.BrowseButton.Location = new System.Drawing.Point(296, 31);
			this.BrowseButton.Name = "BrowseButton";
			this.BrowseButton.TabIndex = 2;
			this.BrowseButton.Text = "Browse...";
			this.BrowseButton.Click += new System.EventHandler(this.BrowseButton_Click);
			// 
			// AnnotationsCheckBox
			// 
			this.AnnotationsCheckBox.Location = new System.Drawing.Point(8, 68);
			this.AnnotationsCheckBox.Name = "AnnotationsCheckBox";
			this.AnnotationsCheckBox.Size = new System.Drawing.Size(360, 24);
			this.AnnotationsCheckBox.TabIndex = 3;
			this.AnnotationsCheckBox.Text = "Show annotations";
			// 
			// RichTextCheckBox
			// 
			this.RichTextCheckBox.Location = new System.Drawing.Point(8, 96);
			this.RichTextCheckBox.Name = "RichTextCheckBox";
			this.RichTextCheckBox.Size = new System.Drawing.Size(360, 24);
			this.RichTextCheckBox.TabIndex = 4;
			this.RichTextCheckBox.Text = "Render rich text as images";
			// 
			// LinkStyleLabel
			// 
			this.LinkStyleLabel.Location = new System.Drawing.Point(8, 132);
			this.LinkStyleLabel.Name = "LinkStyleLabel";
			this.LinkStyleLabel.Size = new System.Drawing.Size(360, 16);
			this.LinkStyleLabel.TabIndex = 5;
			this.LinkStyleLabel.Text = "Link targets:";
			// 
			// LinkStyleComboBox
			// 
			this.LinkStyleComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.LinkStyleComboBox.Location = new System.Drawing.Point(8, 152);
			this.LinkStyleComboBox.Name = "LinkStyleComboBox";
			this.LinkStyleComboBox.Size = new System.Drawing.Size(280, 21);
			this.LinkStyleComboBox.TabIndex = 6;
			// 
			// FieldsPage
			// 
			this.FieldsPage.Controls.AddRange(new System.Windows.Forms.Control[] {
																					 this.FieldsLabel,
																					 this.FieldsListBox});
			this.FieldsPage.Location = new System.Drawing.Point(4, 22);
			this.FieldsPage.Name = "FieldsPage";
			this.FieldsPage.Size = new System.Drawing.Size(376, 198);
			this.FieldsPage.TabIndex = 1;
			this.FieldsPage.Text = "Element Fields";
			// 
			// FieldsLabel
			// 
			this.FieldsLabel.Location = new System.Drawing.Point(8, 12);
			this.FieldsLabel.Name = "FieldsLabel";
			this.FieldsLabel.Size = new System.Drawing.Size(360, 16);
			this.FieldsLabel.TabIndex = 0;
			this.FieldsLabel.Text = "Fields shown in the element notes:";
			// 
			// FieldsListBox
			// 
			this.FieldsListBox.CheckOnClick = true;
			this.FieldsListBox.Location = new System.Drawing.Point(8, 32);
			this.FieldsListBox.Name = "FieldsListBox";
			this.FieldsListBox.Size = new System.Drawing.Size(360, 154);
			this.FieldsListBox.TabIndex = 1;
			// 
			// ButtonOK
			// 
			this.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.ButtonOK.Location = new System.Drawing.Point(236, 240);
			this.ButtonOK.Name = "ButtonOK";
			this.ButtonOK.TabIndex = 1;
			this.ButtonOK.Text = "Generate";
			this.ButtonOK.Click += new System.EventHandler(this.ButtonOK_Click);
			// 
			// ButtonCancel
			// 
			this.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.ButtonCancel.Location = new System.Drawing.Point(316, 240);
			this.ButtonCancel.Name = "ButtonCancel";
			this.ButtonCancel.TabIndex = 2;
			this.ButtonCancel.Text = "Cancel";
			// 
			// PrototypeDialog
			// 
			this.AcceptButton = this.ButtonOK;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.CancelButton = this.ButtonCancel;
			this.ClientSize = new System.Drawing.Size(400, 272);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.PrototypeTab,
																		  this.ButtonOK,
																		  this.ButtonCancel});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "PrototypeDialog";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Generate Prototype";
			this.PrototypeTab.ResumeLayout(false);
			this.GeneralPage.ResumeLayout(false);
			this.FieldsPage.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// Setting a prototype fills the controls; OK writes them back to it.
		/// </summary>
		public Prototype CurrentPrototype
		{
			get
			{
				return _CurrentPrototype;
			}
			set
			{
				_CurrentPrototype = value;

				FolderTextBox.Text = _CurrentPrototype.DestinationFolder;
				AnnotationsCheckBox.Checked = _CurrentPrototype.ShowAnnotations;
				RichTextCheckBox.Checked = _CurrentPrototype.RichTextAsImage;
				// SelectedIndex throws for a value outside 0 to 2, since the list holds only three
				// items.
				LinkStyleComboBox.SelectedIndex = (int) _CurrentPrototype.LinkStyle;

				// The list is cleared first, so setting another prototype does not keep the fields
				// of the one before.
				FieldsListBox.Items.Clear();
				// Each field is added with its Selected state as its check mark, so item i stands
				// for field i of ElementFields.
				foreach(SelectObject field in _CurrentPrototype.ElementFields)
					FieldsListBox.Items.Add(field.TextValue, field.Selected);
			}
		}

		private void BrowseButton_Click(object sender, System.EventArgs e)
		{
			// The dialog starts at the folder in the box; on Cancel the box keeps its text.
			FolderBrowserDialog folderDialog = new FolderBrowserDialog();
			folderDialog.SelectedPath = FolderTextBox.Text;
			if(folderDialog.ShowDialog(this) == DialogResult.OK)
				FolderTextBox.Text = folderDialog.SelectedPath;
		}

		private void ButtonOK_Click(object sender, System.EventArgs e)
		{
			// This is the only place the prototype is changed. The button's DialogResult closes
			// the dialog after this handler returns.
			_CurrentPrototype.DestinationFolder = FolderTextBox.Text;
			_CurrentPrototype.ShowAnnotations = AnnotationsCheckBox.Checked;
			_CurrentPrototype.RichTextAsImage = RichTextCheckBox.Checked;
			_CurrentPrototype.LinkStyle = (PrototypeLinkStyle) LinkStyleComboBox.SelectedIndex;

			// The property keys cannot change while the dialog is open, so the list read again
			// holds the fields in the order of the items.
			System.Collections.ArrayList fields = _CurrentPrototype.ElementFields;
			// The loop runs over the items, not the fields, and the check state of item i becomes
			// Selected of field i.
			for(int i = 0; i < FieldsListBox.Items.Count; i ++)
				((SelectObject) fields[i]).Selected = FieldsListBox.GetItemChecked(i);
		}
	}
}
