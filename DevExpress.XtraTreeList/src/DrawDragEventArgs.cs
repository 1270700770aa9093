/*
 * Event arguments for drawing a dragged node or a dragged column. Each carries the Graphics to
 * draw on and the row or column view info, both fixed at construction and exposed read-only.
 */
using System;
using System.Drawing;
using DevExpress.XtraTreeList.ViewInfo;
namespace DevExpress.XtraTreeList {
	internal class DrawDragNodeEventArgs : EventArgs {
		protected Graphics graphics;
		protected RowInfo rowInfo;
		internal DrawDragNodeEventArgs(Graphics g, RowInfo ri) {
			graphics = g;
			rowInfo = ri;
		}
		internal Graphics Graphics { get { return graphics; } }
		internal RowInfo RowInfo { get { return rowInfo; } }
	}
	internal class DrawDragColumnEventArgs : EventArgs {
		protected Graphics graphics;
		protected ColumnInfo columnInfo;
		internal DrawDragColumnEventArgs(Graphics g, ColumnInfo ci) {
			graphics = g;
			columnInfo = ci;
		}
		internal Graphics Graphics { get { return graphics; } }
		internal ColumnInfo ColumnInfo { get { return columnInfo; } }
	}
}
