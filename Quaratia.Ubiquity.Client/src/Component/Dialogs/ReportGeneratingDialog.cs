using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace Quaratia.Ubiquity.Component.Dialogs
{
	/// <summary>
	/// Shown modeless while the specification is built; the generator's steps move its bar.
	/// </summary>
	public class ReportGeneratingDialog : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label GeneratingLabel;
		private System.Windows.Forms.ProgressBar GeneratingProgressBar;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public ReportGeneratingDialog()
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
			this.GeneratingLabel = new System.Windows.Forms.Label();
			this.GeneratingProgressBar = new System.Windows.Forms.ProgressBar();
			this.SuspendLayout();
			// 
			// GeneratingLabel
			// 
			this.GeneratingLabel.Location = new System.Drawing.Point(8, 12);
			this.GeneratingLabel.Name = "GeneratingLabel";
			this.GeneratingLabel.Size = new System.Drawing.Size(284, 16);
			this.GeneratingLabel.TabIndex = 0;
			this.GeneratingLabel.Text = "Generating the specification, please wait...";
			// 
			// GeneratingProgressBar
			// 
			this.GeneratingProgressBar.Location = new System.Drawing.Point(8, 36);
			this.GeneratingProgressBar.Maximum = 100;
			this.GeneratingProgressBar.Name = "GeneratingProgressBar";
			this.GeneratingProgressBar.Size = new System.Drawing.Size(284, 20);
			this.GeneratingProgressBar.TabIndex = 1;
			// 
			// ReportGeneratingDialog
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(300, 68);
			this.ControlBox = false;
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.GeneratingLabel,
																		  this.GeneratingProgressBar});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ReportGeneratingDialog";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
			this.Text = "Generating Specification";
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// Moves the bar by step out of 100. The message loop is held by the generator, so the bar
		/// is painted here.
		/// </summary>
		public void StepProgressBar(int step)
		{
			GeneratingProgressBar.Step = step;
			GeneratingProgressBar.PerformStep();
			GeneratingProgressBar.Update();
		}
	}
}
