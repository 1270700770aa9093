using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace Quaratia.Ubiquity.Client.Common
{
	/// <summary>
	/// Edits the choices of a select-list field, one choice a line.
	/// </summary>
	public class SelectListEditor : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label ListLabel;
		private System.Windows.Forms.TextBox ListTextBox;
		private System.Windows.Forms.Button ButtonOK;
		private System.Windows.Forms.Button ButtonCancel;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public SelectListEditor(string listText)
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			ListTextBox.Text = listText;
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
			this.ListLabel = new System.Windows.Forms.Label();
			this.ListTextBox = new System.Windows.Forms.TextBox();
			this.ButtonOK = new System.Windows.Forms.Button();
			this.ButtonCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// ListLabel
			// 
			this.ListLabel.Location = new System.Drawing.Point(8, 8);
			this.ListLabel.Name = "ListLabel";
			this.ListLabel.Size = new System.Drawing.Size(224, 16);
			this.ListLabel.TabIndex = 0;
			this.ListLabel.Text = "Choices (one per line):";
			// 
			// ListTextBox
			// 
			this.ListTextBox.AcceptsReturn = true;
			this.ListTextBox.Location = new System.Drawing.Point(8, 28);
			this.ListTextBox.Multiline = true;
			this.ListTextBox.Name = "ListTextBox";
			this.ListTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.ListTextBox.Size = new System.Drawing.Size(224, 176);
			this.ListTextBox.TabIndex = 1;
			this.ListTextBox.Text = "";
			// 
			// ButtonOK
			// 
			this.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.ButtonOK.Location = new System.Drawing.Point(76, 216);
			this.ButtonOK.Name = "ButtonOK";
			this.ButtonOK.TabIndex = 2;
			this.ButtonOK.Text = "OK";
			// 
			// ButtonCancel
			// 
			this.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.ButtonCancel.Location = new System.Drawing.Point(156, 216);
			this.ButtonCancel.Name = "ButtonCancel";
			this.ButtonCancel.TabIndex = 3;
			this.ButtonCancel.Text = "Cancel";
			// 
			// SelectListEditor
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.CancelButton = this.ButtonCancel;
			this.ClientSize = new System.Drawing.Size(240, 248);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.ListLabel,
																		  this.ListTextBox,
																		  this.ButtonOK,
																		  this.ButtonCancel});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "SelectListEditor";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Select List";
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// The lines as typed; DocumentPropertyKeyItem drops the empty ones when it splits them.
		/// </summary>
		public string ListText
		{
			get
			{
				return ListTextBox.Text;
			}
		}
	}
}
