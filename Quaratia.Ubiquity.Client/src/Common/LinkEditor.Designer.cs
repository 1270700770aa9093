using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
namespace Quaratia.Ubiquity.Client.Common
{
	public partial class LinkEditor : System.Windows.Forms.UserControl
	{
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.RemoveTargetButton = new System.Windows.Forms.Button();
            this.EditTargetButton = new System.Windows.Forms.Button();
            this.AddTargetButton = new System.Windows.Forms.Button();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.TargetListView = new System.Windows.Forms.ListView();
            this.MoveUpButton = new System.Windows.Forms.Button();
            this.MoveDownButton = new System.Windows.Forms.Button();
            this.panel1 = new System.Windows.Forms.Panel();
            this.ToolbarToolTip = new System.Windows.Forms.ToolTip(this.components);
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // columnHeader2
            // 
            this.columnHeader2.Text = "Hyperlink";
            this.columnHeader2.Width = 100;
            // 
            // RemoveTargetButton
            // 
            this.RemoveTargetButton.Dock = System.Windows.Forms.DockStyle.Left;
            this.RemoveTargetButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.RemoveTargetButton.ForeColor = System.Drawing.SystemColors.Control;
            this.RemoveTargetButton.Location = new System.Drawing.Point(72, 0);
            this.RemoveTargetButton.Name = "RemoveTargetButton";
            this.RemoveTargetButton.Size = new System.Drawing.Size(24, 24);
            this.RemoveTargetButton.TabIndex = 12;
            this.RemoveTargetButton.Click += new System.EventHandler(this.RemoveTargetButton_Click);
            // 
            // EditTargetButton
            // 
            this.EditTargetButton.Dock = System.Windows.Forms.DockStyle.Left;
            this.EditTargetButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.EditTargetButton.ForeColor = System.Drawing.SystemColors.Control;
            this.EditTargetButton.Location = new System.Drawing.Point(96, 0);
            this.EditTargetButton.Name = "EditTargetButton";
            this.EditTargetButton.Size = new System.Drawing.Size(24, 24);
            this.EditTargetButton.TabIndex = 11;
            this.EditTargetButton.Click += new System.EventHandler(this.EditTargetButton_Click);
            // 
            // AddTargetButton
            // 
            this.AddTargetButton.Dock = System.Windows.Forms.DockStyle.Left;
            this.AddTargetButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.AddTargetButton.ForeColor = System.Drawing.SystemColors.Control;
            this.AddTargetButton.Location = new System.Drawing.Point(0, 0);
            this.AddTargetButton.Name = "AddTargetButton";
            this.AddTargetButton.Size = new System.Drawing.Size(24, 24);
            this.AddTargetButton.TabIndex = 10;
            this.AddTargetButton.Click += new System.EventHandler(this.AddTargetButton_Click);
            // 
            // columnHeader1
            // 
            this.columnHeader1.Text = "Description";
            this.columnHeader1.Width = 105;
            // 
            // TargetListView
            // 
            this.TargetListView.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.TargetListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2});
            this.TargetListView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.TargetListView.FullRowSelect = true;
            this.TargetListView.GridLines = true;
            this.TargetListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.TargetListView.Location = new System.Drawing.Point(0, 24);
            this.TargetListView.MultiSelect = false;
            this.TargetListView.Name = "TargetListView";
            this.TargetListView.Size = new System.Drawing.Size(208, 224);
            this.TargetListView.TabIndex = 9;
            this.TargetListView.View = System.Windows.Forms.View.Details;
            this.TargetListView.MouseDown += new System.Windows.Forms.MouseEventHandler(this.TargetListView_MouseDown);
            this.TargetListView.SelectedIndexChanged += new System.EventHandler(this.TargetListView_SelectedIndexChanged);
            // 
            // MoveUpButton
            // 
            this.MoveUpButton.Dock = System.Windows.Forms.DockStyle.Left;
            this.MoveUpButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.MoveUpButton.ForeColor = System.Drawing.SystemColors.Control;
            this.MoveUpButton.Location = new System.Drawing.Point(48, 0);
            this.MoveUpButton.Name = "MoveUpButton";
            this.MoveUpButton.Size = new System.Drawing.Size(24, 24);
            this.MoveUpButton.TabIndex = 13;
            this.MoveUpButton.Click += new System.EventHandler(this.MoveUpButton_Click);
            // 
            // MoveDownButton
            // 
            this.MoveDownButton.Dock = System.Windows.Forms.DockStyle.Left;
            this.MoveDownButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.MoveDownButton.ForeColor = System.Drawing.SystemColors.Control;
            this.MoveDownButton.Location = new System.Drawing.Point(24, 0);
            this.MoveDownButton.Name = "MoveDownButton";
            this.MoveDownButton.Size = new System.Drawing.Size(24, 24);
            this.MoveDownButton.TabIndex = 14;
            this.MoveDownButton.Click += new System.EventHandler(this.MoveDownButton_Click);
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.EditTargetButton);
            this.panel1.Controls.Add(this.RemoveTargetButton);
            this.panel1.Controls.Add(this.MoveUpButton);
            this.panel1.Controls.Add(this.MoveDownButton);
            this.panel1.Controls.Add(this.AddTargetButton);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(208, 24);
            this.panel1.TabIndex = 15;
            // 
            // LinkEditor
            // 
            this.Controls.Add(this.TargetListView);
            this.Controls.Add(this.panel1);
            this.Name = "LinkEditor";
            this.Size = new System.Drawing.Size(208, 248);
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);

		}
		#region Data members
        private Quaratia.Ubiquity.DocumentModel.Link _CurrentLink = null;
        private Quaratia.Ubiquity.DocumentModel.Target _CurrentTarget = null;
        public event System.Windows.Forms.MouseEventHandler ListViewRightMouseDown;
        public event System.Windows.Forms.MouseEventHandler ListViewItemRightMouseDown;
        private System.Windows.Forms.ColumnHeader columnHeader2;
        private Button RemoveTargetButton;
        private Button EditTargetButton;
        private Button AddTargetButton;
        private ColumnHeader columnHeader1;
        private System.Windows.Forms.ListView TargetListView;
        private Button MoveUpButton;
        private Button MoveDownButton;
        private Panel panel1;
        private ToolTip ToolbarToolTip;
        private IContainer components;
    }
    #endregion
}
