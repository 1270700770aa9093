/*
 * Draws each customization list item as a tree list column header by handing the owner's
 * ColumnInfo to the tree list painter.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using DevExpress.Utils;
using DevExpress.Utils.Paint;
using DevExpress.Utils.Drawing;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.ViewInfo;
using DevExpress.XtraEditors.Drawing;
using DevExpress.XtraTreeList.Frames; 
using DevExpress.XtraTreeList.ViewInfo;
using DevExpress.XtraTreeList.Drawing; 
using DevExpress.XtraTreeList.Painter;
using DevExpress.XtraTreeList.Columns;

namespace DevExpress.XtraTreeList.Columns {
	public class TreeListCustomizationListBoxPainter : BasePainterListBox {
		TreeListCustomizationListBox owner;
		public TreeListCustomizationListBoxPainter(TreeListCustomizationListBox owner) {
			this.owner = owner;
		}
		protected override void DrawItemCore(ControlGraphicsInfoArgs info, BaseListBoxViewInfo.ItemInfo itemInfo, ListBoxDrawItemEventArgs e) {
			// A negative index means there is no item to draw.
			if(e.Index < 0) return;
			ColumnInfo ci = owner.GetColumnInfo(e.Index);
			DrawColumn(e.Graphics, ci);
		}
		
		public void DrawColumn(Graphics g, ColumnInfo ci) {
			// A fresh XPaint replaces the shared XPaint.Graphics while the header is drawn. The
			// finally block restores the saved one and disposes the cache even if drawing throws.
			XPaint savedXPaint = XPaint.Graphics;
			XPaint.Graphics = new XPaint();
			XPaint.Graphics.BeginPaint(g);
			GraphicsCache cache = new GraphicsCache(g);
			try {
				owner.TreePainter.DrawColumn(cache, ci);
			}
			finally {
				XPaint.Graphics.EndPaint(g);
				XPaint.Graphics = savedXPaint;
				cache.Dispose();
			}
		}
	}
}
