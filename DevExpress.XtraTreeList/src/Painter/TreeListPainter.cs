/*
 * Paints a tree list from its computed view info. DoDraw fills the empty area, then draws the
 * headers, the rows inside the clip rectangle, the row footers, the summary footer, a drop arrow
 * during node dragging and the square beyond the scroll bars. Each element is first offered to its
 * EventHelper draw method, and the painter's own drawing runs only when the args come back
 * unhandled. EventHelper must be set and UpdateElementPainters called before drawing, since
 * headers, indicators and footers take their painters from the factory it picks. Drag images reuse
 * DrawColumn and DrawCell.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.Utils.Drawing;
using DevExpress.XtraEditors.Drawing;
using DevExpress.XtraTreeList.ViewInfo;

namespace DevExpress.XtraTreeList.Painter {
	/// <summary>
	/// Paints a laid-out tree list: headers, rows with their cells through the editors'
	/// painters, tree lines, buttons, indicator and footer. Each element first goes to its
	/// CustomDraw event and is painted here only when no handler did it.
	/// </summary>
	public class TreeListPainter {
		/// <summary>
		/// Raises the custom draw events and supplies the look and feel, the alignment and the
		/// editor painters; the constructor leaves it null, so it is assigned from outside.
		/// </summary>
		internal EventHelper EventHelper;
		/// <summary>
		/// Non-null only while DrawCell is painting that cell, including while the editor painter
		/// runs.
		/// </summary>
		internal CellInfo drawnCell;
		/// <summary>
		/// Set from outside during node dragging; DoDraw paints the drop arrow only when it and its
		/// RowInfo are non-null.
		/// </summary>
		internal DragScrollInfo dragInfo;
		/// <summary>
		/// Null until UpdateElementPainters runs.
		/// </summary>
		PaintElementFactory elementFactory;
		TreeListPaintHelper paintHelper;
		ImageList indicatorImages, nodeDragImages;

		/// <summary>
		/// Both image lists are built once per painter, and the indicator list is shared with the
		/// paint helper.
		/// </summary>
		public TreeListPainter() {
			indicatorImages = CreateIndicatorImages();
			nodeDragImages = CreateNodeDragImages();
			paintHelper = new TreeListPaintHelper(indicatorImages);
		}
		/// <summary>
		/// Returns a fresh painter with its own image lists on each read.
		/// </summary>
		public static TreeListPainter NewInstance { get { return new TreeListPainter(); } }
		public ImageList NodeDragImages { get { return nodeDragImages; } }
		/// <summary>
		/// Indicator glyphs: 0 the focused row, 1 a modified row, 2 a row being edited.
		/// </summary>
		static ImageList CreateIndicatorImages() {
			ImageList il = new ImageList();
			il.ImageSize = new Size(9, 9);
			// Index 2 is drawn as a vertical bar capped top and bottom; 0 and 1 are drawn as a
			// right-pointing triangle, with 1 getting a small white block inside it.
			for(int i = 0; i < 3; i++) {
				Bitmap b = new Bitmap(9, 9);
				using(Graphics g = Graphics.FromImage(b)) {
					if(i == 2) {
						g.FillRectangle(Brushes.Black, 3, 0, 3, 1);
						g.FillRectangle(Brushes.Black, 4, 1, 1, 7);
						g.FillRectangle(Brushes.Black, 3, 8, 3, 1);
					}
					else {
						g.FillPolygon(Brushes.Black, new Point[] { new Point(2, 0), new Point(7, 4), new Point(2, 8) });
						if(i == 1) g.FillRectangle(Brushes.White, 3, 3, 2, 3);
					}
				}
				il.Images.Add(b);
			}
			return il;
		}
		/// <summary>
		/// Drop arrows: 0 into the row, 1 before it.
		/// </summary>
		static ImageList CreateNodeDragImages() {
			ImageList il = new ImageList();
			il.ImageSize = new Size(12, 12);
			for(int i = 0; i < 2; i++) {
				Bitmap b = new Bitmap(12, 12);
				using(Graphics g = Graphics.FromImage(b)) {
					// Image 0 is centred on y 6 of the 12-pixel bitmap; image 1 is raised to y 1,
					// so its triangle is cut off at the top edge.
					int y = i == 0 ? 6 : 1;
					g.FillPolygon(Brushes.Black, new Point[] { new Point(0, y - 4), new Point(6, y), new Point(0, y + 4) });
					// A bar 3 pixels high, from x 6 to the right edge, forms the arrow's shaft.
					g.FillRectangle(Brushes.Black, 6, y - 1, 6, 3);
				}
				il.Images.Add(b);
			}
			return il;
		}
		/// <summary>
		/// Flat and UltraFlat get their own factories and every other style uses the 3D one;
		/// nothing else in this class replaces the factory, so call this again after the look and
		/// feel changes.
		/// </summary>
		public void UpdateElementPainters() {
			UserLookAndFeel lf = EventHelper.LookAndFeel;
			switch(lf.ActiveStyle) {
				case ActiveLookAndFeelStyle.Flat: elementFactory = new FlatPaintElementFactory(lf); break;
				case ActiveLookAndFeelStyle.UltraFlat: elementFactory = new UltraFlatPaintElementFactory(lf); break;
				default: elementFactory = new Style3DPaintElementFactory(lf); break;
			}
		}
		/// <summary>
		/// Cells whose style leaves the alignment to the control align as their column does.
		/// </summary>
		public HorzAlignment OnGetDefaultHorzAlignment(ViewStyle style) {
			// Outside cell painting there is no column to follow, so the near edge is used.
			if(drawnCell == null) return HorzAlignment.Near;
			return EventHelper.GetDefaultHorzAlignment(drawnCell);
		}

		public void DoDraw(TreeListViewInfo vi, PaintEventArgs e) {
			// The cache wraps the paint graphics and is disposed in the finally block, even when
			// an event handler throws.
			GraphicsCache cache = new GraphicsCache(e.Graphics);
			try {
				ViewRects vr = vi.ViewRects;
				// The union covers the rows as well as the space below them, so the background is
				// laid first and rows paint over it.
				Rectangle empty = Rectangle.Union(vr.EmptyRows, vr.Rows);
				CustomDrawEmptyAreaEventArgs ea = new CustomDrawEmptyAreaEventArgs(cache, empty, vi.RC.EmptyStyle, vr.EmptyBehindColumn);
				EventHelper.DrawEmptyArea(ea);
				if(!ea.Handled) e.Graphics.FillRectangle(vi.RC.EmptyStyle.BackBrush, empty);
				// Headers are skipped when the panel is hidden or lies outside the invalidated
				// area.
				if(vr.ColumnPanel.Height > 0 && vr.ColumnPanel.IntersectsWith(e.ClipRectangle)) {
					foreach(ColumnInfo ci in vi.ColumnsInfo.Columns) DrawColumn(cache, ci);
				}
				// Rows outside the clip are skipped, while row footers and the summary footer are
				// painted on every call.
				foreach(RowInfo ri in vi.RowsInfo.Rows) {
					if(ri.Bounds.IntersectsWith(e.ClipRectangle)) DrawRow(cache, vi, ri);
				}
				foreach(RowFooterInfo rf in vi.RowsInfo.RowFooters) DrawRowFooter(cache, vi, rf);
				if(vr.Footer.Height > 0) DrawFooter(cache, vi);
				// Painted after the rows so the arrow lies on top of them.
				if(dragInfo != null && dragInfo.RowInfo != null) DrawDragArrow(e.Graphics, vi, dragInfo);
				// The corner between the two scroll bars, filled with the system control colour.
				if(!vr.BeyondScrollSquare.IsEmpty) e.Graphics.FillRectangle(SystemBrushes.Control, vr.BeyondScrollSquare);
			}
			finally {
				cache.Dispose();
			}
		}
		/// <summary>
		/// Public so that dragged column images are drawn the same way through DrawDragColumn.
		/// </summary>
		public void DrawColumn(GraphicsCache cache, ColumnInfo ci) {
			CustomDrawColumnHeaderEventArgs e = new CustomDrawColumnHeaderEventArgs(cache, ci.Bounds, ci.Style);
			e.Init(ci, elementFactory.HeaderPainter);
			EventHelper.DrawColumnHeader(e);
			if(!e.Handled) paintHelper.DrawColumn(e);
		}
		/// <summary>
		/// Draws in a fixed order, each step over the last: background, indent, indicator, tree
		/// lines, expand button, node images, cells, then preview.
		/// </summary>
		void DrawRow(GraphicsCache cache, TreeListViewInfo vi, RowInfo ri) {
			Graphics g = cache.Graphics;
			g.FillRectangle(ri.Style.BackBrush, ri.DataRect);
			if(ri.Indent > 0) g.FillRectangle(ri.IndentInfo.IndentBrush, ri.IndentInfo.Bounds);
			if(ri.IndicatorRect.Width > 0) {
				// True and the row's image index mark a node row; row footers pass false and -1 to
				// the same event.
				CustomDrawNodeIndicatorEventArgs ie = new CustomDrawNodeIndicatorEventArgs(cache, ri.IndicatorRect, vi.RC.HeaderStyle,
					true, ri.IndicatorImageIndex, ri.Node, elementFactory.HeaderPainter);
				EventHelper.DrawIndicator(ie);
				if(!ie.Handled) paintHelper.DrawIndicator(ie);
			}
			// Tree lines are plain filled rectangles and have no custom draw event.
			foreach(LineInfo li in ri.Lines) g.FillRectangle(li.Brush, li.Rect);
			if(!ri.ButtonRect.IsEmpty) {
				CustomDrawNodeButtonEventArgs be = new CustomDrawNodeButtonEventArgs(cache, ri.ButtonRect, ri.IndentInfo.Style, ri.Node,
					EventHelper.LookAndFeel.Painter.OpenCloseButton);
				EventHelper.DrawNodeButton(be);
				if(!be.Handled) paintHelper.DrawOpenCloseButton(be);
			}
			if(!ri.SelectImageRect.IsEmpty || !ri.StateImageRect.IsEmpty) {
				// One event covers both images with the union of their rectangles; when it is
				// unhandled, each image is drawn only if its own rectangle is non-empty.
				CustomDrawNodeImagesEventArgs ie = new CustomDrawNodeImagesEventArgs(cache, Rectangle.Union(ri.SelectImageRect, ri.StateImageRect),
					ri.Style, ri.Node, ri.SelectImageIndex, ri.StateImageIndex, ri.SelectImageRect, ri.StateImageRect,
					ri.SelectImageLocation, ri.StateImageLocation);
				EventHelper.DrawNodeImages(ie);
				if(!ie.Handled) {
					if(!ri.SelectImageRect.IsEmpty) paintHelper.DrawNodeSelectImage(ie);
					if(!ri.StateImageRect.IsEmpty) paintHelper.DrawNodeStateImage(ie);
				}
			}
			foreach(CellInfo cell in ri.Cells) DrawCell(cache, cell);
			if(!ri.PreviewRect.IsEmpty) {
				CustomDrawNodePreviewEventArgs pe = new CustomDrawNodePreviewEventArgs(cache, ri.PreviewRect, ri.PreviewStyle, ri.Node, ri.PreviewText);
				EventHelper.DrawNodePreview(pe);
				if(!pe.Handled) paintHelper.DrawNodePreview(pe);
			}
		}
		void DrawCell(GraphicsCache cache, CellInfo cell) {
			// Recorded before the event so that alignment requests made while this cell is painted
			// resolve against it.
			drawnCell = cell;
			try {
				CustomDrawNodeCellEventArgs e = new CustomDrawNodeCellEventArgs(cache, cell.CellRect, cell.Style,
					cell.ColumnInfo.Column, cell.RowInfo.Node, cell.ViewInfo.EditValue, cell.ViewInfo.DisplayText);
				EventHelper.DrawNodeCell(e);
				// A handled cell gets no background, no editor painting and no focus frame.
				if(e.Handled) return;
				cache.Graphics.FillRectangle(cell.Style.BackBrush, cell.CellRect);
				// The editor painter draws the value into the inner value rectangle, after the
				// whole cell has been filled with its back colour.
				EventHelper.GetPainter(cell.item).Draw(new ControlGraphicsInfoArgs(cell.ViewInfo, cache, cell.CellValueRect));
				// The focus frame needs both a focused cell and the ShowFocusedFrame view option.
				if(cell.Focused && cell.RowInfo.Node.TreeList.IsSetOption(ViewOptionsFlags.ShowFocusedFrame))
					ControlPaint.DrawFocusRectangle(cache.Graphics, cell.CellRect);
			}
			finally {
				// Cleared on every exit, including the early return above and any exception.
				drawnCell = null;
			}
		}
		void DrawRowFooter(GraphicsCache cache, TreeListViewInfo vi, RowFooterInfo rf) {
			Graphics g = cache.Graphics;
			if(rf.IndicatorRect.Width > 0) {
				CustomDrawNodeIndicatorEventArgs ie = new CustomDrawNodeIndicatorEventArgs(cache, rf.IndicatorRect, vi.RC.HeaderStyle,
					false, -1, rf.Node, elementFactory.HeaderPainter);
				EventHelper.DrawIndicator(ie);
				if(!ie.Handled) paintHelper.DrawIndicator(ie);
			}
			// Row footers have an indent band like rows, filled only when it has width.
			if(rf.IndentInfo.Bounds.Width > 0) g.FillRectangle(rf.IndentInfo.IndentBrush, rf.IndentInfo.Bounds);
			CustomDrawRowFooterEventArgs e = new CustomDrawRowFooterEventArgs(cache, rf.FooterRect, rf.Style, rf.Node);
			EventHelper.DrawRowFooter(e);
			// Handling the footer background does not skip its cells; each cell still gets its own
			// event.
			if(!e.Handled) g.FillRectangle(rf.Style.BackBrush, rf.FooterRect);
			foreach(FooterItem item in rf.FooterItems) {
				CustomDrawRowFooterCellEventArgs ce = new CustomDrawRowFooterCellEventArgs(cache, item.ItemRect, rf.Style,
					item.Column, rf.Node, item.ItemType, item.ItemText, elementFactory.FooterCellBorderPainter);
				EventHelper.DrawRowFooterCell(ce);
				if(!ce.Handled) paintHelper.DrawRowFooterCell(ce);
			}
		}
		void DrawFooter(GraphicsCache cache, TreeListViewInfo vi) {
			SummaryFooterInfo sf = vi.SummaryFooterInfo;
			CustomDrawEventArgs e = new CustomDrawEventArgs(cache, sf.FooterRect, vi.RC.FooterPanelStyle, elementFactory.FooterCellBorderPainter);
			EventHelper.DrawFooter(e);
			// The panel background and each footer cell go to separate events, so a handler may
			// take one and leave the others to the painter.
			if(!e.Handled) cache.Graphics.FillRectangle(vi.RC.FooterPanelStyle.BackBrush, sf.FooterRect);
			foreach(FooterItem item in sf.FooterItems) {
				CustomDrawFooterCellEventArgs ce = new CustomDrawFooterCellEventArgs(cache, item.ItemRect, vi.RC.FooterPanelStyle,
					item.Column, item.ItemType, item.ItemText, elementFactory.FooterCellBorderPainter);
				EventHelper.DrawFooterCell(ce);
				if(!ce.Handled) paintHelper.DrawFooterCell(ce);
			}
		}
		/// <summary>
		/// The arrow right of the indicator, at the row a dragged node would drop on.
		/// </summary>
		void DrawDragArrow(Graphics g, TreeListViewInfo vi, DragScrollInfo info) {
			// The row is looked up by node in the current view info; when the node has no row
			// info, nothing is drawn.
			RowInfo ri = vi.RowsInfo[info.RowInfo.Node];
			int index = info.imageIndex;
			// The index must be 0 or 1, one of the two drag images.
			if(ri == null || index < 0 || index >= nodeDragImages.Images.Count) return;
			// Before-row arrows sit at the row top and others are centred, so a 20-pixel row puts
			// the 12-pixel image 4 pixels down.
			int y = index == 1 ? ri.Bounds.Top : ri.Bounds.Top + (ri.Bounds.Height - nodeDragImages.ImageSize.Height) / 2;
			// Placed just right of the indicator column.
			nodeDragImages.Draw(g, vi.ViewRects.Rows.Left + vi.ViewRects.IndicatorWidth, y, index);
		}
		internal void DrawDragColumn(DrawDragColumnEventArgs e) {
			// Draws the header onto the drag event's graphics through a cache of its own, disposed
			// afterwards.
			GraphicsCache cache = new GraphicsCache(e.Graphics);
			try {
				DrawColumn(cache, e.ColumnInfo);
			}
			finally {
				cache.Dispose();
			}
		}
		internal void DrawDragNode(DrawDragNodeEventArgs e) {
			GraphicsCache cache = new GraphicsCache(e.Graphics);
			try {
				// Shifts drawing so the row's top-left corner lands at the origin: for a row at
				// (10, 200), a cell at (15, 200) is drawn at (5, 0).
				e.Graphics.TranslateTransform(-e.RowInfo.RowRect.Left, -e.RowInfo.RowRect.Top);
				// Only the cells are drawn, without indicator, indent, lines or buttons.
				foreach(CellInfo cell in e.RowInfo.Cells) DrawCell(cache, cell);
			}
			finally {
				cache.Dispose();
			}
		}
	}
	/// <summary>
	/// The triangle in a sorted column's header: pointing up for ascending, down otherwise.
	/// </summary>
	internal class SortShapePainter : ObjectPainter {
		bool ascending;
		public SortShapePainter(bool ascending) { this.ascending = ascending; }
		/// <summary>
		/// Ascending puts the apex at the top centre and the base along the bottom, so bounds (0,
		/// 0, 8, 4) give (4, 0), (8, 4) and (0, 4); descending flips the shape.
		/// </summary>
		public override void DrawObject(ObjectInfoArgs e) {
			Rectangle r = e.Bounds;
			Point[] pts = ascending ?
				new Point[] { new Point(r.Left + r.Width / 2, r.Top), new Point(r.Right, r.Bottom), new Point(r.Left, r.Bottom) } :
				new Point[] { new Point(r.Left, r.Top), new Point(r.Right, r.Top), new Point(r.Left + r.Width / 2, r.Bottom) };
			e.Graphics.FillPolygon(SystemBrushes.ControlDark, pts);
		}
	}
}
