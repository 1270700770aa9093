/*
 * Lets the user pick an up/down and a left/right alignment for diagram objects through two groups
 * of radio buttons, each starting on None. Clicking OK converts the checked buttons into
 * ObjectAlignment values and stores them in private fields, and the OK button's DialogResult then
 * closes the dialog. Callers should read HorizontalAlignment and VerticalAlignment only after the
 * dialog returns OK, because the OK click handler is the only place that sets them.
 */
namespace Quaratia.Ubiquity.Client.Common
{
	using System;
	using System.Drawing;
	using System.ComponentModel;
	using System.Windows.Forms;

	public class AlignObjectsDialog : System.Windows.Forms.Form
	{
		/// <summary>
		/// Until OK is clicked, this holds the enum's default value, and a cancelled dialog leaves
		/// it that way.
		/// </summary>
		private Quaratia.Ubiquity.Client.Common.DiagramEditor.ObjectAlignment _VerticalAlignment;
		private Quaratia.Ubiquity.Client.Common.DiagramEditor.ObjectAlignment _HorizontalAlignment;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.RadioButton TopVertRadio;
        private System.Windows.Forms.RadioButton MiddleVertRadio;
        private System.Windows.Forms.RadioButton BottomVertRadio;
        private System.Windows.Forms.RadioButton NoneVertRadio;
        private System.Windows.Forms.RadioButton NoneHorzRadio;
        private System.Windows.Forms.RadioButton RightHorzRadio;
        private System.Windows.Forms.RadioButton MiddleHorzRadio;
        private System.Windows.Forms.RadioButton LeftHorzRadio;
        private System.Windows.Forms.Button OKButton;
        private System.Windows.Forms.Button cancelButton;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public AlignObjectsDialog()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// Components are released only on an explicit Dispose call, not from a finalizer.
			if(disposing)
			{
    			if (components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.NoneVertRadio = new System.Windows.Forms.RadioButton();
            this.MiddleVertRadio = new System.Windows.Forms.RadioButton();
            this.TopVertRadio = new System.Windows.Forms.RadioButton();
            this.BottomVertRadio = new System.Windows.Forms.RadioButton();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.NoneHorzRadio = new System.Windows.Forms.RadioButton();
            this.RightHorzRadio = new System.Windows.Forms.RadioButton();
            this.MiddleHorzRadio = new System.Windows.Forms.RadioButton();
            this.LeftHorzRadio = new System.Windows.Forms.RadioButton();
            this.OKButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.NoneVertRadio);
            this.groupBox1.Controls.Add(this.MiddleVertRadio);
            this.groupBox1.Controls.Add(this.TopVertRadio);
            this.groupBox1.Controls.Add(this.BottomVertRadio);
            this.groupBox1.Location = new System.Drawing.Point(8, 8);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(200, 96);
            this.groupBox1.TabIndex = 0;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Up/Down alignment";
            // 
            // NoneVertRadio
            // 
            this.NoneVertRadio.Checked = true;
            this.NoneVertRadio.Location = new System.Drawing.Point(112, 16);
            this.NoneVertRadio.Name = "NoneVertRadio";
            this.NoneVertRadio.Size = new System.Drawing.Size(72, 24);
            this.NoneVertRadio.TabIndex = 3;
            this.NoneVertRadio.TabStop = true;
            this.NoneVertRadio.Text = "None";
            // 
            // MiddleVertRadio
            // 
            this.MiddleVertRadio.Location = new System.Drawing.Point(8, 40);
            this.MiddleVertRadio.Name = "MiddleVertRadio";
            this.MiddleVertRadio.TabIndex = 1;
            this.MiddleVertRadio.Text = "Middle";
            // 
            // TopVertRadio
            // 
            this.TopVertRadio.Location = new System.Drawing.Point(8, 16);
            this.TopVertRadio.Name = "TopVertRadio";
            this.TopVertRadio.TabIndex = 0;
            this.TopVertRadio.Text = "Top";
            // 
            // BottomVertRadio
            // 
            this.BottomVertRadio.Location = new System.Drawing.Point(8, 64);
            this.BottomVertRadio.Name = "BottomVertRadio";
            this.BottomVertRadio.TabIndex = 2;
            this.BottomVertRadio.Text = "Bottom";
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.NoneHorzRadio);
            this.groupBox2.Controls.Add(this.RightHorzRadio);
            this.groupBox2.Controls.Add(this.MiddleHorzRadio);
            this.groupBox2.Controls.Add(this.LeftHorzRadio);
            this.groupBox2.Location = new System.Drawing.Point(8, 120);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(200, 96);
            this.groupBox2.TabIndex = 1;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Left/Right alignment";
            // 
            // NoneHorzRadio
            // 
            this.NoneHorzRadio.Checked = true;
            this.NoneHorzRadio.Location = new System.Drawing.Point(112, 16);
            this.NoneHorzRadio.Name = "NoneHorzRadio";
            this.NoneHorzRadio.Size = new System.Drawing.Size(64, 24);
            this.NoneHorzRadio.TabIndex = 7;
            this.NoneHorzRadio.TabStop = true;
            this.NoneHorzRadio.Text = "None";
            // 
            // RightHorzRadio
            // 
            this.RightHorzRadio.Location = new System.Drawing.Point(4, 62);
            this.RightHorzRadio.Name = "RightHorzRadio";
            this.RightHorzRadio.TabIndex = 6;
            this.RightHorzRadio.Text = "Right";
            // 
            // MiddleHorzRadio
            // 
            this.MiddleHorzRadio.Location = new System.Drawing.Point(4, 38);
            this.MiddleHorzRadio.Name = "MiddleHorzRadio";
            this.MiddleHorzRadio.TabIndex = 5;
            this.MiddleHorzRadio.Text = "Middle";
            // 
            // LeftHorzRadio
            // 
            this.LeftHorzRadio.Location = new System.Drawing.Point(4, 14);
            this.LeftHorzRadio.Name = "LeftHorzRadio";
            this.LeftHorzRadio.TabIndex = 4;
            this.LeftHorzRadio.Text = "Left";
            // 
            // OKButton
            // 
            this.OKButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.OKButton.Location = new System.Drawing.Point(48, 232);
            this.OKButton.Name = "OKButton";
            this.OKButton.TabIndex = 2;
            this.OKButton.Text = "OK";
            this.OKButton.Click += new System.EventHandler(this.OKButton_Click);
            // 
            // cancelButton
            // 
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Location = new System.Drawing.Point(128, 232);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.TabIndex = 3;
            this.cancelButton.Text = "Cancel";
            // 
            // AlignObjectsDialog
            // 
            this.AcceptButton = this.OKButton;
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.CancelButton = this.cancelButton;
            this.ClientSize = new System.Drawing.Size(216, 262);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.cancelButton);
            this.Controls.Add(this.OKButton);
            this.Controls.Add(this.groupBox2);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AlignObjectsDialog";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Align Objects";
            this.groupBox1.ResumeLayout(false);
            this.groupBox2.ResumeLayout(false);
            this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// The value is read-only and is set only by the OK click handler.
		/// </summary>
		public Quaratia.Ubiquity.Client.Common.DiagramEditor.ObjectAlignment HorizontalAlignment
		{
			get { return _HorizontalAlignment; }
		}

		public Quaratia.Ubiquity.Client.Common.DiagramEditor.ObjectAlignment VerticalAlignment
		{
			get { return _VerticalAlignment; }
		}

		/// <summary>
		/// Each chain falls through to None when no other button in its group is checked. Both
		/// groups map their Middle button to the same ObjectAlignment.Middle value.
		/// </summary>
		private void OKButton_Click(object sender, System.EventArgs e)
		{
			if (LeftHorzRadio.Checked)
				_HorizontalAlignment = DiagramEditor.ObjectAlignment.Left;
			else if (MiddleHorzRadio.Checked)
				_HorizontalAlignment = DiagramEditor.ObjectAlignment.Middle;
			else if (RightHorzRadio.Checked)
				_HorizontalAlignment = DiagramEditor.ObjectAlignment.Right;
			else
				_HorizontalAlignment = DiagramEditor.ObjectAlignment.None;

			if (TopVertRadio.Checked)
				_VerticalAlignment = DiagramEditor.ObjectAlignment.Top;
			else if (MiddleVertRadio.Checked)
				_VerticalAlignment = DiagramEditor.ObjectAlignment.Middle;
			else if (BottomVertRadio.Checked)
				_VerticalAlignment = DiagramEditor.ObjectAlignment.Bottom;
			else
				_VerticalAlignment = DiagramEditor.ObjectAlignment.None;
		}
	}
}
