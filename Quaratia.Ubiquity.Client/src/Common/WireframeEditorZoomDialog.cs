/*
 * A modal zoom dialog offering presets of 400, 200 and 100 percent or a typed percentage.
 * PercentageTextBox is the single store of the value: a preset radio, once checked, writes its
 * digits there, and entering the box checks the percentage radio. Magnification converts between
 * that text and a factor, and SetMagnification checks the radio whose digits match the text.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace Quaratia.Ubiquity.Client.Common
{
	/// <summary>
	/// Summary description for WireframeEditorZoomDialog.
	/// </summary>
	public class WireframeEditorZoomDialog : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Button ButtonCancel;
		private System.Windows.Forms.Button ButtonOK;
		private System.Windows.Forms.GroupBox ZoomGroup;
		private System.Windows.Forms.RadioButton Radio400;
		private System.Windows.Forms.RadioButton Radio200;
		private System.Windows.Forms.RadioButton Radio100;
		private System.Windows.Forms.RadioButton RadioPercentage;
		private System.Windows.Forms.TextBox PercentageTextBox;
		private System.Windows.Forms.Label PercentageLabel;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public WireframeEditorZoomDialog()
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
			this.ButtonCancel = new System.Windows.Forms.Button();
			this.ButtonOK = new System.Windows.Forms.Button();
			this.ZoomGroup = new System.Windows.Forms.GroupBox();
			this.PercentageLabel = new System.Windows.Forms.Label();
			this.PercentageTextBox = new System.Windows.Forms.TextBox();
			this.RadioPercentage = new System.Windows.Forms.RadioButton();
			this.Radio100 = new System.Windows.Forms.RadioButton();
			this.Radio200 = new System.Windows.Forms.RadioButton();
			this.Radio400 = new System.Windows.Forms.RadioButton();
			this.ZoomGroup.SuspendLayout();
			this.SuspendLayout();
			// 
			// ButtonCancel
			// 
			this.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.ButtonCancel.Location = new System.Drawing.Point(88, 192);
			this.ButtonCancel.Name = "ButtonCancel";
			this.ButtonCancel.TabIndex = 5;
			this.ButtonCancel.Text = "Cancel";
			// 
			// ButtonOK
			// 
			this.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.ButtonOK.Location = new System.Drawing.Point(8, 192);
			this.ButtonOK.Name = "ButtonOK";
			this.ButtonOK.TabIndex = 4;
			this.ButtonOK.Text = "OK";
			// 
			// ZoomGroup
			// 
			this.ZoomGroup.Controls.AddRange(new System.Windows.Forms.Control[] {
																					this.PercentageLabel,
																					this.PercentageTextBox,
																					this.RadioPercentage,
																					this.Radio100,
																					this.Radio200,
																					this.Radio400});
			this.ZoomGroup.Location = new System.Drawing.Point(8, 0);
			this.ZoomGroup.Name = "ZoomGroup";
			this.ZoomGroup.Size = new System.Drawing.Size(160, 184);
			this.ZoomGroup.TabIndex = 6;
			this.ZoomGroup.TabStop = false;
			// 
			// PercentageLabel
			// 
			this.PercentageLabel.Location = new System.Drawing.Point(136, 152);
			this.PercentageLabel.Name = "PercentageLabel";
			this.PercentageLabel.Size = new System.Drawing.Size(16, 23);
			this.PercentageLabel.TabIndex = 5;
			this.PercentageLabel.Text = "%";
			this.PercentageLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// PercentageTextBox
			// 
			this.PercentageTextBox.Location = new System.Drawing.Point(88, 152);
			this.PercentageTextBox.Name = "PercentageTextBox";
			this.PercentageTextBox.Size = new System.Drawing.Size(48, 20);
			this.PercentageTextBox.TabIndex = 4;
			this.PercentageTextBox.Text = "";
			this.PercentageTextBox.Enter += new EventHandler(PercentageTextBox_Enter);
			// 
			// RadioPercentage
			// 
			this.RadioPercentage.Location = new System.Drawing.Point(8, 152);
			this.RadioPercentage.Name = "RadioPercentage";
			this.RadioPercentage.Size = new System.Drawing.Size(88, 24);
			this.RadioPercentage.TabIndex = 3;
			this.RadioPercentage.Text = "Percentage:";
			// 
			// Radio100
			// 
			this.Radio100.Location = new System.Drawing.Point(8, 64);
			this.Radio100.Name = "Radio100";
			this.Radio100.Size = new System.Drawing.Size(64, 24);
			this.Radio100.TabIndex = 2;
			this.Radio100.Text = "100%";
			this.Radio100.CheckedChanged += new EventHandler(Radio100_CheckedChanged);
			// 
			// Radio200
			// 
			this.Radio200.Location = new System.Drawing.Point(8, 40);
			this.Radio200.Name = "Radio200";
			this.Radio200.Size = new System.Drawing.Size(64, 24);
			this.Radio200.TabIndex = 1;
			this.Radio200.Text = "200%";
			this.Radio200.CheckedChanged += new EventHandler(Radio200_CheckedChanged);
			// 
			// Radio400
			// 
			this.Radio400.Location = new System.Drawing.Point(8, 16);
			this.Radio400.Name = "Radio400";
			this.Radio400.Size = new System.Drawing.Size(64, 24);
			this.Radio400.TabIndex = 0;
			this.Radio400.Text = "400%";
			this.Radio400.CheckedChanged += new EventHandler(Radio400_CheckedChanged);
			// 
			// WireframeEditorZoomDialog
			// 
			this.AcceptButton = this.ButtonOK;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.CancelButton = this.ButtonCancel;
			this.ClientSize = new System.Drawing.Size(178, 224);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.ZoomGroup,
																		  this.ButtonCancel,
																		  this.ButtonOK});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "WireframeEditorZoomDialog";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Zoom Dialog";
			this.ZoomGroup.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// A factor, where 1.0 is 100%.
		/// </summary>
		public float Magnification
		{
			get
			{
				// Each read parses the box again, so the result reflects the box as it is, also
				// after Cancel.
				return GetMagnification();
			} 
			set
			{
				SetMagnification(value);
			}
		}

		private float GetMagnification()
		{
			float mag;
			
			string magString = PercentageTextBox.Text;
			try
			{
				// The text box is the only source of the value, so the radio choice never reaches
				// this parse directly: "150" gives 1.5.
				mag = float.Parse(magString) / 100.0f;
			}
			catch
			{
				// Empty or non-numeric text, or anything else float.Parse rejects, falls back to
				// 1.0, which is 100%.
				mag = 1.0f;
			}
			return mag;

		}

		/// <summary>
		/// The factor is multiplied by 100 and formatted with ToString, so 2.0 gives "200" and
		/// checks Radio200, while 1.25 gives "125" and checks the percentage radio.
		/// </summary>
		private void SetMagnification(float val)
		{
			// The text is written before a radio is checked, so a checked preset's handler
			// rewrites it with the same digits.
			PercentageTextBox.Text = (val * 100).ToString();
			switch( PercentageTextBox.Text )
			{
				case "400" : Radio400.Checked = true; break;
				case "300" : break;
				case "200" : Radio200.Checked = true; break;
				case "100" : Radio100.Checked = true; break;
				default : RadioPercentage.Checked = true; break;
			}
		}

		private void Radio400_CheckedChanged(object sender, EventArgs e)
		{
			// CheckedChanged also fires on the button being cleared, so only the checked one
			// writes.
			if(Radio400.Checked)
				PercentageTextBox.Text = "400";
		}

		private void Radio200_CheckedChanged(object sender, EventArgs e)
		{
			if(Radio200.Checked)
				PercentageTextBox.Text = "200";
		}

		private void Radio100_CheckedChanged(object sender, EventArgs e)
		{
			if(Radio100.Checked)
				PercentageTextBox.Text = "100";
		}

		/// <summary>
		/// Clicking or tabbing into the box makes the typed value the choice; the text is left as
		/// it is.
		/// </summary>
		private void PercentageTextBox_Enter(object sender, EventArgs e)
		{
			RadioPercentage.Checked = true;
		}

	}
}
