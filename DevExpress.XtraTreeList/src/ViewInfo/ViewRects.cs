/*
 * Holds computed layout widths and rectangles as public fields.
 */
using System;
using System.Drawing;
namespace DevExpress.XtraTreeList.ViewInfo {
	public class ViewRects {
		public int ColumnTotalWidth, IndicatorWidth, LevelWidth, RowsTotalHeight, MaxIndents;
		public Rectangle ClipRectangle, Window, Client, ColumnPanel, Rows, Footer, NewItem, EmptyRows, EmptyBehindColumn, BeyondScrollSquare;
		public Size SortShapeSize;
		public bool IsColumnRectVisible(Rectangle bounds) {
			// Uses the column panel minus its left indicator strip. The bounds must lie fully
			// inside it, so a partly hidden header returns false.
			Rectangle rect = new Rectangle(ColumnPanel.Left + IndicatorWidth, ColumnPanel.Top, ColumnPanel.Width - IndicatorWidth, ColumnPanel.Height);
			return rect.Contains(bounds);
		}
	}
}
