namespace Quaratia.Ubiquity.Client.Common {
	partial class AnnLinkListEditor {
		#region 组件设计器生成的代码
		/// <summary> 
		/// 必需的设计器变量。
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary> 
		/// 清理所有正在使用的资源。
		/// </summary>
		protected override void Dispose(bool disposing) {
			if (disposing && (components != null)) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary> 
		/// 设计器支持所需的方法 - 不要使用代码编辑器 
		/// 修改此方法的内容
		/// </summary>
		private void InitializeComponent() {
			this.components = new System.ComponentModel.Container();
			this.AnnLinkListView = new System.Windows.Forms.ListView();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
			this.ToolbarToolTip = new System.Windows.Forms.ToolTip(this.components);
			this.panel1 = new System.Windows.Forms.Panel();
			this.MoveUpButton = new System.Windows.Forms.Button();
			this.MoveDownButton = new System.Windows.Forms.Button();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// AnnLinkListView
			// 
			this.AnnLinkListView.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.AnnLinkListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
                        this.columnHeader1,
                        this.columnHeader2,
                        this.columnHeader3});
			this.AnnLinkListView.Dock = System.Windows.Forms.DockStyle.Fill;
			this.AnnLinkListView.FullRowSelect = true;
			this.AnnLinkListView.GridLines = true;
			this.AnnLinkListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.AnnLinkListView.Location = new System.Drawing.Point(0, 24);
			this.AnnLinkListView.MultiSelect = false;
			this.AnnLinkListView.Name = "AnnLinkListView";
			this.AnnLinkListView.Size = new System.Drawing.Size(200, 248);
			this.AnnLinkListView.TabIndex = 16;
			this.AnnLinkListView.View = System.Windows.Forms.View.Details;
			this.AnnLinkListView.MouseDown += new System.Windows.Forms.MouseEventHandler(this.AnnLinkListView_MouseDown);
			this.AnnLinkListView.SelectedIndexChanged += new System.EventHandler(this.AnnLinkListView_SelectedIndexChanged);
			// 
			// columnHeader1
			// 
			this.columnHeader1.Text = "ID";
			this.columnHeader1.Width = 30;
			// 
			// 
			// columnHeader2
			// 
			this.columnHeader2.Text = "Label";
			this.columnHeader2.Width = 80;
			// 
            // columnHeader3
            // 
            this.columnHeader3.Text = "Link";
            this.columnHeader3.Width = 80;
            // 
			// panel1
			// 
			this.panel1.Controls.Add(this.MoveUpButton);
			this.panel1.Controls.Add(this.MoveDownButton);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.panel1.Location = new System.Drawing.Point(0, 0);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(200, 24);
			this.panel1.TabIndex = 17;
			// 
			// MoveUpButton
			// 
			this.MoveUpButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.MoveUpButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.MoveUpButton.ForeColor = System.Drawing.SystemColors.Control;
			this.MoveUpButton.Location = new System.Drawing.Point(24, 0);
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
			this.MoveDownButton.Location = new System.Drawing.Point(0, 0);
			this.MoveDownButton.Name = "MoveDownButton";
			this.MoveDownButton.Size = new System.Drawing.Size(24, 24);
			this.MoveDownButton.TabIndex = 14;
			this.MoveDownButton.Click += new System.EventHandler(this.MoveDownButton_Click);
			// 
			// AnnLinkListEditor
			// 
			this.Controls.Add(this.AnnLinkListView);
			this.Controls.Add(this.panel1);
			this.Name = "AnnLinkListEditor";
			this.Size = new System.Drawing.Size(200, 272);
			this.panel1.ResumeLayout(false);
			this.ResumeLayout(false);

		}

		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ToolTip ToolbarToolTip;
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.Button MoveUpButton;
		private System.Windows.Forms.Button MoveDownButton;
		private System.Windows.Forms.ListView AnnLinkListView;
        private System.Windows.Forms.ColumnHeader columnHeader3;


        #endregion
	}
}
