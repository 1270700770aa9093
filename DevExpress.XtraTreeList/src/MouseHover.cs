/*
 * Tracks which column header and which cell are under the mouse, so that only elements whose hot
 * state changed are redrawn. CheckMouseHotTrack takes a hit test, first updates the header
 * MouseOver flags, then recomputes the hovered cell's editor view info. Each change invalidates
 * the affected bounds on the tree list. The last column, cell and editor hit area are kept between
 * calls for comparison.
 */
using System.Windows.Forms;
using System.Drawing;
using DevExpress.XtraEditors.ViewInfo;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraTreeList.ViewInfo;
using DevExpress.Utils.Drawing;
namespace DevExpress.XtraTreeList {
	internal class MouseHover {
		private CellInfo cellInfo;
		private ColumnInfo columnInfo;
		private EditHitTest hitType;
		private TreeList treeList;
		internal MouseHover(TreeList treeList) {
			cellInfo = null;
			columnInfo = null;
			hitType = EditHitTest.None;
			this.treeList = treeList;
		}
		internal void CheckMouseHotTrack(TreeListHitTest ht) {
			CheckColumnHotTrack(ht);
			CheckCellHotTrack(ht);
		}

		private void CheckCellHotTrack(TreeListHitTest ht) {
			// Cell hot-tracking is skipped entirely when buttons show only in the active editor.
			if(treeList.ShowButtonMode == ShowButtonModeEnum.ShowOnlyInEditor) return;
			CellInfo newCell = null;
			EditHitTest newHitType = EditHitTest.None;
			Point pt = new Point(-1 ,-1);
			if(ht != null && ht.HitInfoType == HitInfoType.Cell) {
				newCell = ht.CellInfo;
				pt = ht.MousePoint;
				newHitType = newCell.ViewInfo.CalcHitInfo(pt).HitTest;
			}
			// On a change of cell, both the old and new cells are recalculated at the new point,
			// which is (-1,-1) when no cell is hit, so the old cell loses its hot state. Within
			// the same cell, a redraw happens only when the editor hit area changes.
			if(cellInfo != newCell) { 
				UpdateCell(cellInfo, pt);
				UpdateCell(newCell, pt); 
			}
			else if(hitType != newHitType) UpdateCell(newCell, pt);
			cellInfo = newCell;
			hitType = newHitType;
		}
		private void UpdateCell(CellInfo cell, Point pt) {
			if(cell == null) return;
			cell.ViewInfo.CalcViewInfo(null, MouseButtons.None, pt, cell.CellValueRect);
			treeList.Invalidate(cell.CellRect);
		}
		private void CheckColumnHotTrack(TreeListHitTest ht) {
			ColumnInfo newColInfo = null;
			if(ht != null)
				if(ht.HitInfoType == HitInfoType.Column || 
					ht.HitInfoType == HitInfoType.ColumnEdge)
					if(ht.ColumnInfo.Column != null)
						newColInfo = ht.ColumnInfo;
			// The previous header loses MouseOver and the new one gains it; a null on either side
			// is skipped.
			if(columnInfo != newColInfo) {
				UpdateColumn(columnInfo, false);
				UpdateColumn(newColInfo, true);
				columnInfo = newColInfo;
			}
		}
		private void UpdateColumn(ColumnInfo col, bool mouseOver) {
			if(col == null) return;
			col.MouseOver = mouseOver;
			treeList.Invalidate(col.Bounds);
		}
	}
}
