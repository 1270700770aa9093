/*
 * A modal editor for one link target. Setting CurrentTarget runs LoadTarget, which lists the
 * containing document's pages depth-first in PageListBox, with _Pages aligned by index, and
 * chooses page or address mode from the hyperlink. Each radio, list or checkbox change calls
 * UpdateEnabled to keep the controls consistent. ButtonOK_Click then writes the choices back into
 * that same Target object.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;

namespace Quaratia.Ubiquity.Client.Common
{
	/// <summary>
	/// Edits one target of a link: a page of the document ("page://" and the page's identifier)
	/// or an address, and the text shown for it. The target is changed in place on OK.
	/// </summary>
	public class TargetEditor : System.Windows.Forms.Form
	{
		/// <summary>
		/// Must be set through CurrentTarget before the dialog is shown, because ButtonOK_Click
		/// dereferences it without a check.
		/// </summary>
		private Target _CurrentTarget;
		/// <summary>
		/// The pages in the order of PageListBox.
		/// </summary>
		private Page[] _Pages = new Page[0];
		private System.Windows.Forms.GroupBox TargetGroup;
		private System.Windows.Forms.RadioButton PageRadio;
		private System.Windows.Forms.ListBox PageListBox;
		private System.Windows.Forms.RadioButton AddressRadio;
		private System.Windows.Forms.TextBox AddressTextBox;
		private System.Windows.Forms.GroupBox TextGroup;
		private System.Windows.Forms.CheckBox PageNameCheckBox;
		private System.Windows.Forms.TextBox TextTextBox;
		private System.Windows.Forms.Button ButtonOK;
		private System.Windows.Forms.Button ButtonCancel;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public TargetEditor()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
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
			this.TargetGroup = new System.Windows.Forms.GroupBox();
			this.PageRadio = new System.Windows.Forms.RadioButton();
			this.PageListBox = new System.Windows.Forms.ListBox();
			this.AddressRadio = new System.Windows.Forms.RadioButton();
			this.AddressTextBox = new System.Windows.Forms.TextBox();
			this.TextGroup = new System.Windows.Forms.GroupBox();
			this.PageNameCheckBox = new System.Windows.Forms.CheckBox();
			this.TextTextBox = new System.Windows.Forms.TextBox();
			this.ButtonOK = new System.Windows.Forms.Button();
			this.ButtonCancel = new System.Windows.Forms.Button();
			this.TargetGroup.SuspendLayout();
			this.TextGroup.SuspendLayout();
			this.SuspendLayout();
			// 
			// TargetGroup
			// 
			this.TargetGroup.Controls.AddRange(new System.Windows.Forms.Control[] {
																					  this.PageRadio,
																					  this.PageListBox,
																					  this.AddressRadio,
																					  this.AddressTextBox});
			this.TargetGroup.Location = new System.Drawing.Point(8, 8);
			this.TargetGroup.Name = "TargetGroup";
			this.TargetGroup.Size = new System.Drawing.Size(288, 216);
			this.TargetGroup.TabIndex = 0;
			this.TargetGroup.TabStop = false;
			this.TargetGroup.Text = "Link to";
			// 
			// PageRadio
			// 
			this.PageRadio.Checked = true;
			this.PageRadio.Location = new System.Drawing.Point(8, 16);
			this.PageRadio.Name = "PageRadio";
			this.PageRadio.Size = new System.Drawing.Size(272, 24);
			this.PageRadio.TabIndex = 0;
			this.PageRadio.TabStop = true;
			this.PageRadio.Text = "A page in this document";
			this.PageRadio.CheckedChanged += new System.EventHandler(this.Radio_CheckedChanged);
			// 
			// PageListBox
			// 
			this.PageListBox.Location = new System.Drawing.Point(24, 40);
			this.PageListBox.Name = "PageListBox";
			this.PageListBox.Size = new System.Drawing.Size(256, 108);
			this.PageListBox.TabIndex = 1;
			this.PageListBox.SelectedIndexChanged += new System.EventHandler(this.Radio_CheckedChanged);
			// 
			// AddressRadio
			// 
			this.AddressRadio.Location = new System.Drawing.Point(8, 156);
			this.AddressRadio.Name = "AddressRadio";
			this.AddressRadio.Size = new System.Drawing.Size(272, 24);
			this.AddressRadio.TabIndex = 2;
			this.AddressRadio.Text = "An address";
			this.AddressRadio.CheckedChanged += new System.EventHandler(this.Radio_CheckedChanged);
			// 
			// AddressTextBox
			// 
			this.AddressTextBox.Enabled = false;
			this.AddressTextBox.Location = new System.Drawing.Point(24, 182);
			this.AddressTextBox.Name = "AddressTextBox";
			this.AddressTextBox.Size = new System.Drawing.Size(256, 20);
			this.AddressTextBox.TabIndex = 3;
			this.AddressTextBox.Text = "";
			// 
			// TextGroup
			// 
			this.TextGroup.Controls.AddRange(new System.Windows.Forms.Control[] {
																					this.PageNameCheckBox,
																					this.TextTextBox});
			this.TextGroup.Location = new System.Drawing.Point(8, 232);
			this.TextGroup.Name = "TextGroup";
			this.TextGroup.Size = new System.Drawing.Size(288, 80);
			this.TextGroup.TabIndex = 1;
			this.TextGroup.TabStop = false;
			this.TextGroup.Text = "Text";
			// 
			// PageNameCheckBox
			// 
			this.PageNameCheckBox.Location = new System.Drawing.Point(8, 16);
			this.PageNameCheckBox.Name = "PageNameCheckBox";
			this.PageNameCheckBox.Size = new System.Drawing.Size(272, 24);
			this.PageNameCheckBox.TabIndex = 0;
			this.PageNameCheckBox.Text = "Use the page name";
			this.PageNameCheckBox.CheckedChanged += new System.EventHandler(this.PageNameCheckBox_CheckedChanged);
			// 
			// TextTextBox
			// 
			this.TextTextBox.Location = new System.Drawing.Point(8, 44);
			this.TextTextBox.Name = "TextTextBox";
			this.TextTextBox.Size = new System.Drawing.Size(272, 20);
			this.TextTextBox.TabIndex = 1;
			this.TextTextBox.Text = "";
			// 
			// ButtonOK
			// 
			this.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.ButtonOK.Location = new System.Drawing.Point(140, 324);
			this.ButtonOK.Name = "ButtonOK";
			this.ButtonOK.TabIndex = 2;
			this.ButtonOK.Text = "OK";
			this.ButtonOK.Click += new System.EventHandler(this.ButtonOK_Click);
			// 
			// ButtonCancel
			// 
			this.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.ButtonCancel.Location = new System.Drawing.Point(220, 324);
			this.ButtonCancel.Name = "ButtonCancel";
			this.ButtonCancel.TabIndex = 3;
			this.ButtonCancel.Text = "Cancel";
			// 
			// TargetEditor
			// 
			this.AcceptButton = this.ButtonOK;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.CancelButton = this.ButtonCancel;
			this.ClientSize = new System.Drawing.Size(304, 356);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.TargetGroup,
																		  this.TextGroup,
																		  this.ButtonOK,
																		  this.ButtonCancel});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "TargetEditor";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Link Target";
			this.TargetGroup.ResumeLayout(false);
			this.TextGroup.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// Setting a target fills the controls from it and from the pages of its document.
		/// </summary>
		public Target CurrentTarget
		{
			get
			{
				return _CurrentTarget;
			}
			set
			{
				_CurrentTarget = value;
				// LoadTarget casts ContainingDocument to DesignDocument without a check, so the
				// target must belong to one.
				LoadTarget();
			}
		}

		private void LoadTarget()
		{
			// Entry i of the list box is _Pages[i]; UpdateEnabled and ButtonOK_Click index _Pages
			// by the list selection.
			_Pages = ((DesignDocument) _CurrentTarget.ContainingDocument).DepthFirstPageList;
			PageListBox.Items.Clear();
			foreach(Page page in _Pages)
				PageListBox.Items.Add(page.Name);

			string hyperlink = _CurrentTarget.Hyperlink;
			// A page target, or a new target with no hyperlink yet, selects its page (else the
			// first one); anything else is an address.
			if(hyperlink.StartsWith("page://") || hyperlink.Length == 0)
			{
				PageRadio.Checked = true;
				PageListBox.SelectedIndex = _Pages.Length > 0 ? 0 : -1;
				for(int i = 0; i < _Pages.Length; i ++)
				{
					if(hyperlink.Equals("page://" + _Pages[i].UniqueIdentifier.ToString()))
						PageListBox.SelectedIndex = i;
				}
			}
			else
			{
				AddressRadio.Checked = true;
				AddressTextBox.Text = hyperlink;
			}

			// Setting Checked already fires UpdateEnabled; the final call after the stored text is
			// loaded replaces that text with the page name if the box is checked and a page is
			// selected.
			PageNameCheckBox.Checked = _CurrentTarget.TextIsPageName;
			TextTextBox.Text = _CurrentTarget.Text;
			UpdateEnabled();
		}

		private void UpdateEnabled()
		{
			PageListBox.Enabled = PageRadio.Checked;
			AddressTextBox.Enabled = AddressRadio.Checked;
			// Only a page has a name to show; the box then shows it.
			PageNameCheckBox.Enabled = PageRadio.Checked;
			// In address mode the text stays editable even if the checkbox is checked, since the
			// checkbox is disabled then.
			TextTextBox.Enabled = !(PageRadio.Checked && PageNameCheckBox.Checked);
			// The list's SelectedIndexChanged also runs this, so a locked box follows the chosen
			// page's name.
			if(!TextTextBox.Enabled && PageListBox.SelectedIndex != -1)
				TextTextBox.Text = _Pages[PageListBox.SelectedIndex].Name;
		}

		private void Radio_CheckedChanged(object sender, System.EventArgs e)
		{
			UpdateEnabled();
		}

		private void PageNameCheckBox_CheckedChanged(object sender, System.EventArgs e)
		{
			UpdateEnabled();
		}

		/// <summary>
		/// Runs before ShowDialog returns OK, so the target is already changed when the caller
		/// refreshes its list.
		/// </summary>
		private void ButtonOK_Click(object sender, System.EventArgs e)
		{
			if(PageRadio.Checked)
			{
				// With no page selected, as in a document with no pages, the old hyperlink is
				// kept.
				if(PageListBox.SelectedIndex != -1)
					_CurrentTarget.Hyperlink = "page://" + _Pages[PageListBox.SelectedIndex].UniqueIdentifier.ToString();
				_CurrentTarget.TextIsPageName = PageNameCheckBox.Checked;
			}
			else
			{
				_CurrentTarget.Hyperlink = AddressTextBox.Text;
				_CurrentTarget.TextIsPageName = false;
			}

			// A locked box leaves Text unchanged.
			if(TextTextBox.Enabled)
				_CurrentTarget.Text = TextTextBox.Text;
		}
	}
}
