/*
 * Lets the user choose a grid style from every GridStyle value, a grid width and height in two
 * decimal boxes, and whether to snap, then closes through OK or Cancel, the form's accept and
 * cancel buttons. A caller sets GridStyle, GridSize and Snap, shows the dialog, and reads the same
 * properties back. Each property reads or writes its control directly, so the controls hold all
 * the dialog's state.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;

namespace Quaratia.Ubiquity.Component.Dialogs
{
	/// <summary>
	/// Edits the grid of the wireframe editor: its style, its size in inches and snapping.
	/// </summary>
	public class WireframeEditorGridDialog : System.Windows.Forms.Form
	{
		private System.Windows.Forms.GroupBox GridGroup;
		private System.Windows.Forms.Label StyleLabel;
		private System.Windows.Forms.ComboBox StyleComboBox;
		private System.Windows.Forms.Label WidthLabel;
		private System.Windows.Forms.NumericUpDown WidthUpDown;
		private System.Windows.Forms.Label HeightLabel;
		private System.Windows.Forms.NumericUpDown HeightUpDown;
		private System.Windows.Forms.CheckBox SnapCheckBox;
		private System.Windows.Forms.Button ButtonOK;
		private System.Windows.Forms.Button ButtonCancel;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public WireframeEditorGridDialog()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			// Must follow InitializeComponent, which creates the combo; the items are the boxed
			// enum values themselves, in the order Enum.GetValues returns them.
			foreach(GridStyle style in Enum.GetValues(typeof(GridStyle)))
				StyleComboBox.Items.Add(style);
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
			this.GridGroup = new System.Windows.Forms.GroupBox();
			this.StyleLabel = new System.Windows.Forms.Label();
			this.StyleComboBox = new System.Windows.Forms.ComboBox();
			this.WidthLabel = new System.Windows.Forms.Label();
			this.WidthUpDown = new System.Windows.Forms.NumericUpDown();
			this.HeightLabel = new System.Windows.Forms.Label();
			this.HeightUpDown = new System.Windows.Forms.NumericUpDown();
			this.SnapCheckBox = new System.Windows.Forms.CheckBox();
			this.ButtonOK = new System.Windows.Forms.Button();
			this.ButtonCancel = new System.Windows.Forms.Button();
			this.GridGroup.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.WidthUpDown)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.HeightUpDown)).BeginInit();
			this.SuspendLayout();
			// 
			// GridGroup
			// 
			this.GridGroup.Controls.AddRange(new System.Windows.Forms.Control[] {
																					this.StyleLabel,
																					this.StyleComboBox,
																					this.WidthLabel,
																					this.WidthUpDown,
																					this.HeightLabel,
																					this.HeightUpDown,
																					this.SnapCheckBox});
			this.GridGroup.Location = new System.Drawing.Point(8, 0);
			this.GridGroup.Name = "GridGroup";
			this.GridGroup.Size = new System.Drawing.Size(200, 136);
			this.GridGroup.TabIndex = 0;
			this.GridGroup.TabStop = false;
			// 
			// StyleLabel
			// 
			this.StyleLabel.Location = new System.Drawing.Point(8, 20);
			this.StyleLabel.Name = "StyleLabel";
			this.StyleLabel.Size = new System.Drawing.Size(80, 16);
			this.StyleLabel.TabIndex = 0;
			this.StyleLabel.Text = "Style:";
			// 
			// StyleComboBox
			// 
			this.StyleComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.StyleComboBox.Location = new System.Drawing.Point(96, 16);
			this.StyleComboBox.Name = "StyleComboBox";
			this.StyleComboBox.Size = new System.Drawing.Size(96, 21);
			this.StyleComboBox.TabIndex = 1;
			// 
			// WidthLabel
			// 
			this.WidthLabel.Location = new System.Drawing.Point(8, 48);
			this.WidthLabel.Name = "WidthLabel";
			this.WidthLabel.Size = new System.Drawing.Size(80, 16);
			this.WidthLabel.TabIndex = 2;
			this.WidthLabel.Text = "Width (in):";
			// 
			// WidthUpDown
			// 
			this.WidthUpDown.DecimalPlaces = 3;
			this.WidthUpDown.Increment = new System.Decimal(new int[] {125, 0, 0, 196608});
			this.WidthUpDown.Location = new System.Drawing.Point(96, 44);
			this.WidthUpDown.Maximum = new System.Decimal(new int[] {10, 0, 0, 0});
			this.WidthUpDown.Minimum = new System.Decimal(new int[] {1, 0, 0, 131072});
			this.WidthUpDown.Name = "WidthUpDown";
			this.WidthUpDown.Size = new System.Drawing.Size(96, 20);
			this.WidthUpDown.TabIndex = 3;
			this.WidthUpDown.Value = new System.Decimal(new int[] {125, 0, 0, 196608});
			// 
			// HeightLabel
			// 
			this.HeightLabel.Location = new System.Drawing.Point(8, 76);
			this.HeightLabel.Name = "HeightLabel";
			this.HeightLabel.Size = new System.Drawing.Size(80, 16);
			this.HeightLabel.TabIndex = 4;
			this.HeightLabel.Text = "Height (in):";
			// 
			// HeightUpDown
			// 
			this.HeightUpDown.DecimalPlaces = 3;
			this.HeightUpDown.Increment = new System.Decimal(new int[] {125, 0, 0, 196608});
			this.HeightUpDown.Location = new System.Drawing.Point(96, 72);
			this.HeightUpDown.Maximum = new System.Decimal(new int[] {10, 0, 0, 0});
			this.HeightUpDown.Minimum = new System.Decimal(new int[] {1, 0, 0, 131072});
			this.HeightUpDown.Name = "HeightUpDown";
			this.HeightUpDown.Size = new System.Drawing.Size(96, 20);
			this.HeightUpDown.TabIndex = 5;
			this.HeightUpDown.Value = new System.Decimal(new int[] {125, 0, 0, 196608});
			// 
			// SnapCheckBox
			// 
			this.SnapCheckBox.Location = new System.Drawing.Point(8, 104);
			this.SnapCheckBox.Name = "SnapCheckBox";
			this.SnapCheckBox.Size = new System.Drawing.Size(184, 24);
			this.SnapCheckBox.TabIndex = 6;
			this.SnapCheckBox.Text = "Snap to grid";
			// 
			// ButtonOK
			// 
			this.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.ButtonOK.Location = new System.Drawing.Point(52, 144);
			this.ButtonOK.Name = "ButtonOK";
			this.ButtonOK.TabIndex = 1;
			this.ButtonOK.Text = "OK";
			// 
			// ButtonCancel
			// 
			this.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.ButtonCancel.Location = new System.Drawing.Point(132, 144);
			this.ButtonCancel.Name = "ButtonCancel";
			this.ButtonCancel.TabIndex = 2;
			this.ButtonCancel.Text = "Cancel";
			// 
			// WireframeEditorGridDialog
			// 
			this.AcceptButton = this.ButtonOK;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.CancelButton = this.ButtonCancel;
			this.ClientSize = new System.Drawing.Size(216, 176);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.GridGroup,
																		  this.ButtonOK,
																		  this.ButtonCancel});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "WireframeEditorGridDialog";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Grid";
			this.GridGroup.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.WidthUpDown)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.HeightUpDown)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion

		public GridStyle GridStyle
		{
			get
			{
				// The items are boxed GridStyle values, so the selected item unboxes straight to
				// the enum.
				return (GridStyle) StyleComboBox.SelectedItem;
			}
			set
			{
				// The boxed value equals the matching item added in the constructor, so that item
				// becomes selected.
				StyleComboBox.SelectedItem = value;
			}
		}

		/// <summary>
		/// In inches. A size outside the boxes' range is brought into it.
		/// </summary>
		public SizeF GridSize
		{
			get
			{
				// The boxes hold decimals; each is narrowed to float for the returned size.
				return new SizeF((float) WidthUpDown.Value, (float) HeightUpDown.Value);
			}
			set
			{
				// NumericUpDown rejects a Value outside Minimum..Maximum, so each side is clamped
				// first: a width above Maximum becomes Maximum, one below Minimum becomes Minimum.
				WidthUpDown.Value = System.Math.Max(WidthUpDown.Minimum, System.Math.Min(WidthUpDown.Maximum, (decimal) value.Width));
				HeightUpDown.Value = System.Math.Max(HeightUpDown.Minimum, System.Math.Min(HeightUpDown.Maximum, (decimal) value.Height));
			}
		}

		public bool Snap
		{
			get
			{
				return SnapCheckBox.Checked;
			}
			set
			{
				SnapCheckBox.Checked = value;
			}
		}
	}
}
