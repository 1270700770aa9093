/*
 * A list box inside a tree list's customization form that shows columns as tree-list-style
 * headers. Mouse input is converted into the tree list's client coordinates and passed to the
 * form's handler, and the column being pressed is kept on the form so it is drawn pressed. The
 * painter asks GetColumnInfo for each item's header layout and style. The list box registers with
 * the tree list's tooltip controller when built, unregisters on dispose, and answers tooltip
 * queries through the tree list.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Design;
using System.ComponentModel;

using DevExpress.Utils;
using DevExpress.Utils.Drawing;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.ViewInfo;
using DevExpress.XtraEditors.Drawing;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.Handler;
using DevExpress.XtraTreeList.ViewInfo;
using DevExpress.XtraTreeList.Painter;

namespace DevExpress.XtraTreeList.Columns {
	[ToolboxItem(false)]
	public class TreeListCustomizationListBox : ListBoxControl, IToolTipControlClient {
		TreeListCustomizationForm form;
		public TreeListCustomizationListBox(TreeListCustomizationForm form) {
			this.form = form;
			// Registration here pairs with the removal in Dispose, so the tooltip controller never
			// keeps a disposed list box.
			this.TreeList.ToolTipController.AddClientControl(this);
		}
		
		protected override void Dispose(bool disposing) {
			if(disposing) {
				this.TreeList.ToolTipController.RemoveClientControl(this);
			}
			base.Dispose (disposing);
		}

		protected override BaseControlPainter CreatePainter() {
			return new TreeListCustomizationListBoxPainter(this);
		}

		protected override void OnMouseDown(MouseEventArgs e) {
			base.OnMouseDown (e);
			// Any button press closes an open cell editor in the tree list. Only a left press on
			// an item goes on to start a press or drag.
			this.TreeList.CloseEditor();
			if((e.Button & MouseButtons.Left) == 0) return;
			ColumnInfo info = GetColumnInfoByPoint(new Point(e.X, e.Y));
			if(info != null) {
				// PressedColumn is set before the handler runs, so the handler can already see
				// which column is being dragged.
				this.PressedColumn = info.Column;
				this.TreeHandler.OnMouseDown(GetTreeListMouseArgs(e));
			}
		}

		protected override void OnMouseMove(MouseEventArgs e) {
			base.OnMouseMove (e);
			// Moves and releases are forwarded even when the press was not on an item, so the
			// handler sees every move of a drag that started here.
			TreeHandler.OnMouseMove(GetTreeListMouseArgs(e));
		}

		protected override void OnMouseUp(MouseEventArgs e) {
			base.OnMouseUp (e);
			TreeHandler.OnMouseUp(GetTreeListMouseArgs(e));
			this.PressedColumn = null;
		}
		
		protected override void OnKeyDown(KeyEventArgs e) {
			base.OnKeyDown(e);
			if(e.KeyData == Keys.Escape) {
				// Escape goes to the handler first, then the editor is closed.
				this.TreeHandler.OnKeyDown(e);
				this.TreeList.CloseEditor();
			}
		}

		/// <summary>
		/// index is an absolute Items index, but VisibleItems holds only the rows on screen, so it
		/// is offset by TopIndex. The index must therefore be visible. MouseOver reflects the
		/// selected item, and the pressed column gets the "PressedColumn" style.
		/// </summary>
		public ColumnInfo GetColumnInfo(int index) {
			TreeListColumn column = Items[index] as TreeListColumn;
			ColumnInfo info = new ColumnInfo(column);
			info.Bounds = ((BaseListBoxViewInfo.ItemInfo)ViewInfo.VisibleItems[index - this.TopIndex]).Bounds;
			info.MouseOver = this.SelectedIndex == index;
			int x = info.Bounds.Left;
			this.TreeList.ViewInfo.CalcColumnInfo(info, ref x);
			if(column == this.PressedColumn) {
				info.Style = this.TreeList.GetStyleByName("PressedColumn");
			}
			return info;
		}

		public ColumnInfo GetColumnInfoByPoint(Point pt) {
			int index = IndexFromPoint(pt);
			if(index == -1) return null;
			return GetColumnInfo(index);
		}

		internal void InvalidateItem(TreeListColumn col) {
			 if(col == null) return;
			 // GetColumnVisibleIndex returns a row offset, not an Items index. For example, with
			 // TopIndex 3 and the column at Items[5] it returns 2, and the rectangle starts at
			 // ContentRect.Top + 2 * ItemHeight.
			 int index = GetColumnVisibleIndex(col);
			 if(index == -1) return;
			 Rectangle rect = new Rectangle(ViewInfo.ContentRect.Left, ViewInfo.ContentRect.Top + index * this.ItemHeight, 
			 ViewInfo.ContentRect.Width, this.ItemHeight);
			 Invalidate(rect);
		}
		
		private int GetColumnVisibleIndex(TreeListColumn col) {
			if(Items.Count > 0) {
				// The scan starts at TopIndex and stops after CustomizationRowCount rows, so a
				// column scrolled out of view yields -1 and nothing is invalidated.
				for(int i = this.TopIndex; i < Items.Count; i ++) {
					if(i - this.TopIndex >= TreeList.CustomizationRowCount) break;
					TreeListColumn c = (TreeListColumn)Items[i];
					if(c == col) return i - this.TopIndex;
				}
			}
			return -1;
		}
		
		#region helpers

		private System.Drawing.Point ToTreeListPoint(System.Drawing.Point pt) {
			// Converts through screen coordinates because the list box and the tree list are
			// separate controls.
			return TreeList.PointToClient(PointToScreen(pt));
		}		
		private MouseEventArgs GetTreeListMouseArgs(MouseEventArgs e) {
			Point pt = this.ToTreeListPoint(new Point(e.X, e.Y));
			return new System.Windows.Forms.MouseEventArgs(e.Button, e.Clicks, pt.X, pt.Y, e.Delta);
		}		
		bool IToolTipControlClient.ShowToolTips {
			get { return ((IToolTipControlClient)TreeList).ShowToolTips; } 
		}

		ToolTipControlInfo IToolTipControlClient.GetObjectInfo(Point point) {
			return ((IToolTipControlClient)TreeList).GetObjectInfo(ToTreeListPoint(point));
		}

		public bool ContainsPoint(Point p) {
			return ViewInfo.ContentRect.Contains(p);
		}

		TreeList TreeList {
			get { return form.TreeList; }
		}
		
		TreeListHandler TreeHandler {
			get { return form.Handler; }
		}
		
		public TreeListPainter TreePainter {
			get { return TreeList.Painter; }
		}
		
		TreeListColumn PressedColumn {
			get { return form.PressedColumn; }
			set { form.PressedColumn = value; }
		}
		#endregion helpers
	}
}
