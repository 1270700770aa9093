using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraTreeList.Handler;

namespace DevExpress.XtraTreeList.Columns {
	/// <summary>
	/// A tool window listing the hidden columns that may be shown in it; columns are dragged
	/// between it and the header panel through the tree list's handler.
	/// </summary>
	public class TreeListCustomizationForm : Form {
		TreeList treeList;
		TreeListHandler handler;
		TreeListCustomizationListBox listBox;
		TreeListColumn pressedColumn;
		public TreeListCustomizationForm(TreeList treeList, TreeListHandler handler) {
			this.treeList = treeList;
			this.handler = handler;
			Text = "Customization";
			FormBorderStyle = FormBorderStyle.SizableToolWindow;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.Manual;
			listBox = new TreeListCustomizationListBox(this);
			listBox.Dock = DockStyle.Fill;
			listBox.ItemHeight = Math.Max(1, treeList.ViewInfo.GetMinColumnPanelHeight());
			Controls.Add(listBox);
			FillListBox();
		}
		public TreeList TreeList { get { return treeList; } }
		public TreeListHandler Handler { get { return handler; } }
		public TreeListColumn PressedColumn {
			get { return pressedColumn; }
			set {
				if(pressedColumn == value) return;
				listBox.InvalidateItem(pressedColumn);
				pressedColumn = value;
				listBox.InvalidateItem(pressedColumn);
			}
		}
		public void FillListBox() {
			listBox.BeginUpdate();
			try {
				listBox.Items.Clear();
				foreach(TreeListColumn col in treeList.Columns)
					if(col.VisibleIndex == -1 && col.IsOption(ColumnOptions.ShowInCustomizationForm)) listBox.Items.Add(col);
			}
			finally {
				listBox.EndUpdate();
			}
		}
		/// <summary>
		/// (-1, -1) places the window at the tree list's bottom right corner.
		/// </summary>
		public void ShowCustomization(Point location) {
			ClientSize = new Size(160, listBox.ItemHeight * treeList.CustomizationRowCount);
			if(location.X == -1 && location.Y == -1)
				location = treeList.PointToScreen(new Point(treeList.Width - Width, treeList.Height - Height));
			Location = location;
			Show();
		}
	}
}
