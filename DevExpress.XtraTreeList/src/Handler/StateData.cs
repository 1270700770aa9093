/*
 * Holds the tree list's mouse and drag interaction state: the last down hit test and point, column
 * sizing line positions, column drag rectangle, menus, selection anchor and drag and hover
 * helpers. It renders off-screen bitmaps of a dragged column or node through the tree list's
 * painter. During a node drag, the RefreshDragArrow overloads act only when the target row or the
 * insert-before flag changes. They then recompute the arrow image index through
 * CalcNodeDragImageIndexEventArgs and invalidate the arrow.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using DevExpress.XtraTreeList.ViewInfo;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.Scrolling;
using DevExpress.XtraTreeList.Dragging;
using DevExpress.XtraTreeList.Indicator;
using DevExpress.XtraTreeList.Menu;
using DevExpress.XtraTreeList.Drawing;
using DevExpress.XtraTreeList.Printing;
using DevExpress.Data;

namespace DevExpress.XtraTreeList.Handler {
	public class StateData {
		public TreeListHitTest downHitTest;
		internal DragMaster dragMaster;
		internal DragScrollInfo dragInfo;
		internal MouseHover mouseHover;
		public int sizingLineX, sizingLineY;
		public Rectangle dragColumnRect;
		public Point lastDownPoint;
		public TreeListFooterMenu footerMenu;
		public TreeListColumnMenu columnMenu;
		public TreeListNode anchorNode;
		public bool canChangeAnchor;
		public TreeList treeList;

		public StateData(TreeList treeList) {
			this.downHitTest = new TreeListHitTest();
			this.sizingLineX = sizingLineY = -1;
			this.dragColumnRect = Rectangle.Empty;
			this.lastDownPoint = Point.Empty;
			this.dragMaster = new DragMaster();
			this.dragInfo = new DragScrollInfo();
			this.treeList = treeList;
			this.mouseHover = new MouseHover(treeList);
			this.footerMenu = null;
			this.columnMenu = null;
			this.anchorNode = null;
			this.canChangeAnchor = true;
		}

		/// <summary>
		/// The caller owns and must dispose the returned bitmap.
		/// </summary>
		public Bitmap GetColumnDragBitmap(ColumnInfo ci) { 
			Bitmap b = null;
			Graphics g = null;
			try {
				b = new Bitmap(ci.Bounds.Width, ci.Bounds.Height);
				g = Graphics.FromImage(b);
				treeList.Painter.DrawDragColumn(new DrawDragColumnEventArgs(g, treeList.ViewInfo.CloneDragInfo(ci)));
			}
			catch {
			}
			finally {
				if(g != null)
					g.Dispose();
			}
			return b;
		}
        public Bitmap GetNodeDragBitmap(TreeListNode node, int absIndex, int indentWidth) {
			Bitmap b = null;
			Graphics g = null;
			// Row info is computed outside the try, so exceptions from it reach the caller, unlike
			// those from drawing below.
			RowInfo ri = treeList.ViewInfo.GetDragNodeRowInfo(node, absIndex, indentWidth);
            try {
                b = new Bitmap(ri.RowRect.Width, ri.RowRect.Height);
                g = Graphics.FromImage(b);
                treeList.Painter.DrawDragNode(new DrawDragNodeEventArgs(g, ri));
            }
            catch {
            }
            finally {
                if(g != null)
                    g.Dispose();
            }
			return b;
		}

		public void RefreshDragArrow(RowInfo ri, Point p) {
			// Compares by reference, so the index is recalculated and the arrow repainted only
			// when a different row object becomes the target.
			if(dragInfo.RowInfo != ri) {
				dragInfo.RowInfo = ri;
				RefreshNodeDragImageIndex(p);
				treeList.InvalidateDragArrow();
			}
		}
		public void RefreshDragArrow(bool insertBefore, Point p) {
			// The row is left unchanged here; only the insert-before side is compared and updated.
			if(insertBefore != dragInfo.insertBefore) {
				dragInfo.insertBefore = insertBefore;
				RefreshNodeDragImageIndex(p);
				treeList.InvalidateDragArrow();
			}
		}
		private void RefreshNodeDragImageIndex(Point p) {
			CalcNodeDragImageIndexEventArgs e = GetCalcNodeDragImageIndexEventArgs(p);
			// With no target row the args are null, and the previous imageIndex is kept.
			if(e != null) dragInfo.imageIndex = treeList.InternalCalcNodeDragImageIndex(e);
		}
		private CalcNodeDragImageIndexEventArgs GetCalcNodeDragImageIndexEventArgs(Point p) {
			if(dragInfo.RowInfo == null) return null;
			// The incoming point is in screen coordinates, and the handler receives client
			// coordinates.
			Point ptClient = treeList.PointToClient(p);
			return new CalcNodeDragImageIndexEventArgs(dragInfo.RowInfo.Node, dragInfo.insertBefore ? 1 : 0, ptClient);
		}
	}
}
