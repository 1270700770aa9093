/*
 * Edits how a specification report is generated: the path of the Word document to save, optional
 * preface and postscript documents, and the columns of the element table. Setting CurrentReport
 * fills the controls. The OK button's click writes the path and the column choices back to the
 * report, and copies or deletes the preface and postscript files at the report's own paths. The
 * browse buttons change only the text boxes, so nothing is written before OK.
 */
using System;
using System.IO;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;

namespace Quaratia.Ubiquity.Component.Dialogs
{
	/// <summary>
	/// Shows the path and the options of a report, and writes them back to it on OK.
	/// </summary>
	public class ReportDialog : System.Windows.Forms.Form
	{
		private Report _CurrentReport;
		private System.Windows.Forms.TabControl ReportTab;
		private System.Windows.Forms.TabPage GeneralPage;
		private System.Windows.Forms.TabPage FieldsPage;
		private System.Windows.Forms.Label PathLabel;
		private System.Windows.Forms.TextBox PathTextBox;
		private System.Windows.Forms.Button BrowseButton;
		private System.Windows.Forms.Label PrefaceLabel;
		private System.Windows.Forms.TextBox PrefaceTextBox;
		private System.Windows.Forms.Button PrefaceButton;
		private System.Windows.Forms.Label PostscriptLabel;
		private System.Windows.Forms.TextBox PostscriptTextBox;
		private System.Windows.Forms.Button PostscriptButton;
		private System.Windows.Forms.Label FieldsLabel;
		private System.Windows.Forms.CheckedListBox FieldsListBox;
		private System.Windows.Forms.Button ButtonOK;
		private System.Windows.Forms.Button ButtonCancel;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public ReportDialog()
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
			this.ReportTab = new System.Windows.Forms.TabControl();
			this.GeneralPage = new System.Windows.Forms.TabPage();
			this.FieldsPage = new System.Windows.Forms.TabPage();
			this.PathLabel = new System.Windows.Forms.Label();
			this.PathTextBox = new System.Windows.Forms.TextBox();
			this.BrowseButton = new System.Windows.Forms.Button();
			this.PrefaceLabel = new System.Windows.Forms.Label();
			this.PrefaceTextBox = new System.Windows.Forms.TextBox();
			this.PrefaceButton = new System.Windows.Forms.Button();
			this.PostscriptLabel = new System.Windows.Forms.Label();
			this.PostscriptTextBox = new System.Windows.Forms.TextBox();
			this.PostscriptButton = new System.Windows.Forms.Button();
			this.FieldsLabel = new System.Windows.Forms.Label();
			this.FieldsListBox = new System.Windows.Forms.CheckedListBox();
			this.ButtonOK = new System.Windows.Forms.Button();
			this.ButtonCancel = new System.Windows.Forms.Button();
			this.ReportTab.SuspendLayout();
			this.GeneralPage.SuspendLayout();
			this.FieldsPage.SuspendLayout();
			this.SuspendLayout();
			// 
			// ReportTab
			// 
			this.ReportTab.Controls.AddRange(new System.Windows.Forms.Control[] {
																					this.GeneralPage,
																					this.FieldsPage});
			this.ReportTab.Location = new System.Drawing.Point(8, 8);
			this.ReportTab.Name = "ReportTab";
			this.ReportTab.SelectedIndex = 0;
			this.ReportTab.Size = new System.Drawing.Size(384, 224);
			this.ReportTab.TabIndex = 0;
			// 
			// GeneralPage
			// 
			this.GeneralPage.Controls.AddRange(new System.Windows.Forms.Control[] {
																					  this.PathLabel,
																					  this.PathTextBox,
																					  this.BrowseButton,
																					  this.PrefaceLabel,
																					  this.PrefaceTextBox,
																					  this.PrefaceButton,
																					  this.PostscriptLabel,
																					  this.PostscriptTextBox,
																					  this.PostscriptButton});
			this.GeneralPage.Location = new System.Drawing.Point(4, 22);
			this.GeneralPage.Name = "GeneralPage";
			this.GeneralPage.Size = new System.Drawing.Size(376, 198);
			this.GeneralPage.TabIndex = 0;
			this.GeneralPage.Text = "General";
			// 
			// PathLabel
			// 
			this.PathLabel.Location = new System.Drawing.Point(8, 12);
			this.PathLabel.Name = "PathLabel";
			this.PathLabel.Size = new System.Drawing.Size(360, 16);
			this.PathLabel.TabIndex = 0;
			this.PathLabel.Text = "Save the specification as:";
			// 
			// PathTextBox
			// 
			this.PathTextBox.Location = new System.Drawing.Point(8, 32);
			this.PathTextBox.Name = "PathTextBox";
			this.PathTextBox.Size = new System.Drawing.Size(280, 20);
			this.PathTextBox.TabIndex = 1;
			this.PathTextBox.Text = "";
			// 
			// BrowseButton
			// 
			this.BrowseButton.Location = new System.Drawing.Point(296, 31);
			this.BrowseButton.Name = "BrowseButton";
			this.BrowseButton.TabIndex = 2;
			this.BrowseButton.Text = "Browse...";
			this.BrowseButton.Click += new System.EventHandler(this.BrowseButton_Click);
			// 
			// PrefaceLabel
			// 
			this.PrefaceLabel.Location = new System.Drawing.Point(8, 68);
			this.PrefaceLabel.Name = "PrefaceLabel";
			this.PrefaceLabel.Size = new System.Drawing.Size(360, 16);
			this.PrefaceLabel.TabIndex = 3;
			this.PrefaceLabel.Text = "Preface document (optional):";
			// 
			// PrefaceTextBox
			// 
			this.PrefaceTextBox.Location = new System.Drawing.Point(8, 88);
			this.PrefaceTextBox.Name = "PrefaceTextBox";
			this.PrefaceTextBox.Size = new System.Drawing.Size(280, 20);
			this.PrefaceTextBox.TabIndex = 4;
			this.PrefaceTextBox.Text = "";
			// 
			// PrefaceButton
			// 
			this.PrefaceButton.Location = new System.Drawing.Point(296, 87);
			this.PrefaceButton.Name = "PrefaceButton";
			this.PrefaceButton.TabIndex = 5;
			this.PrefaceButton.Text = "Browse...";
			this.PrefaceButton.Click += new System.EventHandler(this.PrefaceButton_Click);
			// 
			// PostscriptLabel
			// 
			this.PostscriptLabel.Location = new System.Drawing.Point(8, 124);
			this.PostscriptLabel.Name = "PostscriptLabel";
			this.PostscriptLabel.Size = new System.Drawing.Size(360, 16);
			this.PostscriptLabel.TabIndex = 6;
			this.PostscriptLabel.Text = "Postscript document (optional):";
			// 
			// PostscriptTextBox
			// 
			this.PostscriptTextBox.Location = new System.Drawing.Point(8, 144);
			this.PostscriptTextBox.Name = "PostscriptTextBox";
			this.PostscriptTextBox.Size = new System.Drawing.Size(280, 20);
			this.PostscriptTextBox.TabIndex = 7;
			this.PostscriptTextBox.Text = "";
			// 
			// PostscriptButton
			// 
			this.PostscriptButton.Location = new System.Drawing.Point(296, 143);
			this.PostscriptButton.Name = "PostscriptButton";
			this.PostscriptButton.TabIndex = 8;
			this.PostscriptButton.Text = "Browse...";
			this.PostscriptButton.Click += new System.EventHandler(this.PostscriptButton_Click);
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
			this.FieldsPage.Text = "Element Table";
			// 
			// FieldsLabel
			// 
			this.FieldsLabel.Location = new System.Drawing.Point(8, 12);
			this.FieldsLabel.Name = "FieldsLabel";
			this.FieldsLabel.Size = new System.Drawing.Size(360, 16);
			this.FieldsLabel.TabIndex = 0;
			this.FieldsLabel.Text = "Columns of the element table:";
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
			// ReportDialog
			// 
			this.AcceptButton = this.ButtonOK;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.CancelButton = this.ButtonCancel;
			this.ClientSize = new System.Drawing.Size(400, 272);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.ReportTab,
																		  this.ButtonOK,
																		  this.ButtonCancel});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ReportDialog";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Generate Specification";
			this.ReportTab.ResumeLayout(false);
			this.GeneralPage.ResumeLayout(false);
			this.FieldsPage.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// Setting a report fills the controls; OK writes them back to it. The preface and
		/// postscript are the files at the report's fixed paths, shown when they exist.
		/// </summary>
		public Report CurrentReport
		{
			get
			{
				return _CurrentReport;
			}
			set
			{
				_CurrentReport = value;

				PathTextBox.Text = _CurrentReport.ReportPath;
				// A missing file shows as an empty box, which SetDocument later takes as no
				// document.
				PrefaceTextBox.Text = File.Exists(_CurrentReport.PrefaceDocPath) ? _CurrentReport.PrefaceDocPath : "";
				PostscriptTextBox.Text = File.Exists(_CurrentReport.PostscriptDocPath) ? _CurrentReport.PostscriptDocPath : "";

				FieldsListBox.Items.Clear();
				// Item i mirrors field i of ElementTableFields, with that field's Selected state
				// as its check mark.
				foreach(SelectObject field in _CurrentReport.ElementTableFields)
					FieldsListBox.Items.Add(field.TextValue, field.Selected);
			}
		}

		private void BrowseButton_Click(object sender, System.EventArgs e)
		{
			SaveFileDialog fileDialog = new SaveFileDialog();
			// The dialog starts from the current path; on Cancel the box keeps its text.
			fileDialog.Filter = "Word documents (*.doc)|*.doc";
			fileDialog.FileName = PathTextBox.Text;
			if(fileDialog.ShowDialog(this) == DialogResult.OK)
				PathTextBox.Text = fileDialog.FileName;
		}

		private void PrefaceButton_Click(object sender, System.EventArgs e)
		{
			PrefaceTextBox.Text = OpenWordDocument(PrefaceTextBox.Text);
		}

		private void PostscriptButton_Click(object sender, System.EventArgs e)
		{
			PostscriptTextBox.Text = OpenWordDocument(PostscriptTextBox.Text);
		}

		/// <summary>
		/// Returns the chosen file, or the given path when the user cancels, so a cancelled browse
		/// leaves the box unchanged. Unlike the save dialog, it does not start from that path.
		/// </summary>
		private string OpenWordDocument(string path)
		{
			OpenFileDialog fileDialog = new OpenFileDialog();
			fileDialog.Filter = "Word documents (*.doc)|*.doc";
			if(fileDialog.ShowDialog(this) == DialogResult.OK)
				return fileDialog.FileName;
			return path;
		}

		private void ButtonOK_Click(object sender, System.EventArgs e)
		{
			_CurrentReport.ReportPath = PathTextBox.Text;
			// Each call compares its box with the report's fixed path for that document.
			SetDocument(PrefaceTextBox.Text, _CurrentReport.PrefaceDocPath);
			SetDocument(PostscriptTextBox.Text, _CurrentReport.PostscriptDocPath);

			// The property keys cannot change while the dialog is open, so the list read again
			// holds the fields in the order of the items.
			System.Collections.ArrayList fields = _CurrentReport.ElementTableFields;
			// The check state of item i is written to field i, bounded by the number of items.
			for(int i = 0; i < FieldsListBox.Items.Count; i ++)
				((SelectObject) fields[i]).Selected = FieldsListBox.GetItemChecked(i);
		}

		/// <summary>
		/// The report reads (and saves into the document) the file at its fixed path, so a chosen
		/// file is copied there and an emptied box removes it.
		/// </summary>
		private void SetDocument(string chosenPath, string reportPath)
		{
			// There are three cases. An empty box deletes any file at reportPath. A box equal to
			// reportPath, shown because that file already exists, copies nothing, since a file
			// cannot be copied onto itself. Any other path overwrites reportPath with a copy of
			// the chosen file.
			if(chosenPath.Length == 0)
			{
				if(File.Exists(reportPath))
					File.Delete(reportPath);
			}
			else if(chosenPath != reportPath)
				File.Copy(chosenPath, reportPath, true);
		}
	}
}
