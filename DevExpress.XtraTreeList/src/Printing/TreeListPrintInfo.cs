/*
 * Holds the pixel heights of the printed tree-list sections: column panel, rows, preview, row
 * footers and footer. These heights are filled either from an existing view info or by measuring
 * text in the view styles. When AutoRowHeight is off, both paths raise the row and column-panel
 * heights to at least the on-screen values. NeedsRecalc starts as true.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using DevExpress.Utils;
using DevExpress.Utils.Paint;
using DevExpress.XtraTreeList.ViewInfo;
namespace DevExpress.XtraTreeList.Printing {
	// TreeListPrintInfo
	internal class TreeListPrintInfo {
		public int ColumnPanelHeight, RowHeight, PreviewHeight, RowFooterHeight, FooterHeight;
		public bool NeedsRecalc;
		TreeList treeList;
		internal TreeListPrintInfo(TreeList treeList) {
			this.ColumnPanelHeight = this.RowHeight = this.PreviewHeight = this.RowFooterHeight = this.FooterHeight = 0;
			this.NeedsRecalc = true;
			this.treeList = treeList;
		}
		internal void InitFrom(TreeListViewInfo vi) {
			this.ColumnPanelHeight = vi.GetMinColumnPanelHeight();
			this.RowHeight = vi.RC.minRowHeight;
			// Without AutoRowHeight, the current screen heights replace the minimums.
			if(!treeList.IsSetOption(PrintOptionsFlags.AutoRowHeight)) {
				this.RowHeight = vi.RowHeight;
				this.ColumnPanelHeight = vi.ColumnPanelHeight;
			}
			this.PreviewHeight = vi.RC.previewRowHeight;
			this.RowFooterHeight = vi.GetGroupFooterHeight();
			this.FooterHeight = vi.GetFooterPanelHeight();
		}
		internal void InitFrom(ViewStyleHashtable vs) {
			Graphics g = treeList.CreateGraphics();
			ViewStyle s = vs["HeaderPanel"];
			this.ColumnPanelHeight = GetMinHeight(g, s) + 6;
			s = vs["Row"];
			// For example, a text height of 13 with CellTextIndent 2 gives 13 + 4 + 2 = 19.
			this.RowHeight = GetMinHeight(g, s) + 4 + CellInfo.CellTextIndent;
			if(!treeList.IsSetOption(PrintOptionsFlags.AutoRowHeight)) {
				this.RowHeight = Math.Max(this.RowHeight, treeList.ViewInfo.RowHeight);
				this.ColumnPanelHeight = Math.Max(this.ColumnPanelHeight, treeList.ViewInfo.ColumnPanelHeight);
			}
			s = vs["Preview"];
			// For example, 2 preview lines with a line height of 13 give 2 × 13 + 4 = 30.
			this.PreviewHeight = treeList.PreviewLineCount * GetMinHeight(g, s) + 4;
			s = vs["GroupFooter"];
			this.RowFooterHeight = GetMinHeight(g, s) + 6;
			s = vs["FooterPanel"];
			this.FooterHeight = GetMinHeight(g, s) + 8;
			g.Dispose();
		}
		private int GetMinHeight(Graphics g, ViewStyle s) {
			// If a style is missing, this returns 0, so that section's height is only its fixed
			// padding.
			if(s == null) return 0;
			// "Wg" has both an ascender and a descender, so the measured height covers a full text
			// line.
			return Convert.ToInt32(s.CalcTextSize(g, "Wg", 0).Height);
		}
	}
}
