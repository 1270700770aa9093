/*
 * Lays out the tree list in pixels and keeps the result in ViewRects, ColumnsInfo, RowsInfo and
 * SummaryFooterInfo for painting and hit testing. CheckResources fills RC with styles, brushes and
 * heights measured from the style fonts, but only while RC.NeedsRestore is set; every size getter
 * calls it first. CalcViewInfo runs the steps in a fixed order. Panel rectangles come first, then
 * column headers, which supply the bounds and widths the rows need. Rows come next, walked depth
 * first from the top visible node until the rows area is full, with group footers added under
 * groups that end. The summary footer is last. After a focus or selection change, RecalcRow
 * rebuilds a single row in place at its old top.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Drawing;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.Painter;

namespace DevExpress.XtraTreeList.ViewInfo {
	/// <summary>
	/// The layout of the tree list: the rectangles of the panels, the column headers, the visible
	/// rows with their cells and lines, and the summary footer, measured with the styles' fonts.
	/// </summary>
	public class TreeListViewInfo {
		TreeList treeList;
		/// <summary>
		/// Measuring surface owned by this object: the setter disposes the previous one, so a
		/// Graphics assigned here must not be disposed or reused by the caller.
		/// </summary>
		Graphics graphics;
		public ViewRects ViewRects;
		public RowsInfo RowsInfo;
		public ColumnsInfo ColumnsInfo;
		public SummaryFooterInfo SummaryFooterInfo;
		public ResourceInfo RC;
		/// <summary>
		/// Static, so every instance shares one painter per sort direction; CalcColumnInfo only
		/// refers to them and never creates new ones.
		/// </summary>
		static SortShapePainter ascendingShape = new SortShapePainter(true), descendingShape = new SortShapePainter(false);

		public TreeListViewInfo(TreeList treeList) {
			this.treeList = treeList;
			ViewRects = new ViewRects();
			// Pixel width of one indent level; indents, tree-line slots, expand buttons and
			// FirstColumnIndent are all multiples of it.
			ViewRects.LevelWidth = 18;
			ViewRects.SortShapeSize = new Size(9, 8);
			RowsInfo = new RowsInfo();
			ColumnsInfo = new ColumnsInfo();
			SummaryFooterInfo = new SummaryFooterInfo();
			RC = new ResourceInfo();
		}
		/// <summary>
		/// The surface text is measured on: the control's once it is loaded, a bitmap's before.
		/// </summary>
		public Graphics Graphics {
			get {
				if(graphics == null) graphics = Graphics.FromImage(new Bitmap(1, 1));
				return graphics;
			}
			set {
				if(graphics != null) graphics.Dispose();
				graphics = value;
			}
		}

		#region sizes
		public int RowHeight { get { CheckResources(); return RC.rowHeight; } }
		public int TotalRowHeight {
			get {
				int h = RowHeight + RC.horzLineWidth;
				if(treeList.IsSetOption(ViewOptionsFlags.ShowPreview)) h += RC.previewRowHeight;
				return h;
			}
		}
		public int ColumnPanelHeight {
			get { return treeList.IsSetOption(ViewOptionsFlags.ShowColumns) ? GetMinColumnPanelHeight() : 0; }
		}
		public int FooterPanelHeight {
			get { return treeList.IsSetOption(ViewOptionsFlags.ShowSummaryFooter) ? GetFooterPanelHeight() : 0; }
		}
		public int GetMinColumnPanelHeight() { CheckResources(); return RC.columnPanelHeight; }
		public int GetFooterPanelHeight() { CheckResources(); return RC.footerPanelHeight; }
		public int GetGroupFooterHeight() { CheckResources(); return RC.groupFooterHeight; }
		/// <summary>
		/// Rows that fit whole between the column panel and the footer.
		/// </summary>
		public int VisibleRowCount {
			get {
				// Example: client 300, column panel 19, footer 21 and total row height 26 give 260
				// / 26 = 10 rows. The inner Max prevents division by zero, and the outer one keeps
				// the result at 0 when the panels are taller than the client area.
				int h = treeList.ClientHeight - ColumnPanelHeight - FooterPanelHeight;
				return Math.Max(0, h / Math.Max(1, TotalRowHeight));
			}
		}
		/// <summary>
		/// Room left of the first column's text for the deepest node's indent and images.
		/// </summary>
		public int FirstColumnIndent {
			// Example: MaxIndents 3 with 18-pixel levels and two 16-pixel image lists gives 54 +
			// 32 = 86.
			get { return ViewRects.MaxIndents * ViewRects.LevelWidth + ImagesWidth; }
		}
		int ImagesWidth {
			// An image list that is missing gives Size.Empty, so it adds no width.
			get { CheckResources(); return RC.SelectImageSize.Width + RC.StateImageSize.Width; }
		}
		public void CalcIndicatorWidth() {
			// CheckResources also calls this, so the indicator width follows the option whenever
			// resources are refreshed.
			ViewRects.IndicatorWidth = treeList.IsSetOption(ViewOptionsFlags.ShowIndicator) ? 16 : 0;
		}
		/// <summary>
		/// The deepest level of any node, plus one when the roots show their tree lines.
		/// </summary>
		public void CalcMaxIndents() {
			int max = 0;
			// The starting indent of 1 under ShowRoot reserves the slot for the roots' own lines.
			// Example: roots, children and leaf grandchildren give 3 with ShowRoot and 2 without
			// it. An empty tree gives 0.
			CalcMaxIndents(treeList.Nodes, treeList.IsSetOption(ViewOptionsFlags.ShowRoot) ? 1 : 0, ref max);
			ViewRects.MaxIndents = max;
		}
		void CalcMaxIndents(TreeListNodes nodes, int indent, ref int max) {
			// A collection with no nodes adds no level, so a leaf's empty child list does not
			// raise max; only the presence of nodes at a depth counts.
			if(nodes.Count == 0) return;
			if(indent > max) max = indent;
			foreach(TreeListNode node in nodes) CalcMaxIndents(node.Nodes, indent + 1, ref max);
		}
		public void CalcColumnTotalWidth() {
			// The total includes the indicator, which is why CreateRowInfo subtracts
			// IndicatorWidth again for the data area.
			int w = ViewRects.IndicatorWidth;
			foreach(TreeListColumn col in treeList.VisibleColumns) w += col.VisibleWidth;
			ViewRects.ColumnTotalWidth = w;
		}
		#endregion

		#region resources
		int TextHeight(ViewStyle style) {
			// Measures a sample with a capital and a descender and rounds the height up, so a
			// fractional font height never cuts off a pixel.
			return (int)Math.Ceiling(style.CalcTextSize(Graphics, "Wg", 0).Height);
		}
		/// <summary>
		/// Picks the styles the rows and panels paint with and measures the heights from their
		/// fonts; runs again after a style or an option changed.
		/// </summary>
		void CheckResources() {
			if(!RC.NeedsRestore) return;
			// The flag is cleared before any measuring, so a call made while the refresh is
			// running returns at once instead of starting another.
			RC.NeedsRestore = false;
			RC.EmptyStyle = treeList.GetStyleByName("Empty");
			RC.HeaderStyle = treeList.GetStyleByName("HeaderPanel");
			RC.FooterPanelStyle = treeList.GetStyleByName("FooterPanel");
			RC.GroupFooterStyle = treeList.GetStyleByName("GroupFooter");
			RC.PreviewStyle = treeList.GetStyleByName("Preview");
			RC.FocusedRowStyle = treeList.GetStyleByName("FocusedRow");
			RC.SelectedRowStyle = treeList.GetStyleByName("SelectedRow");
			RC.HideSelectionStyle = treeList.GetStyleByName("HideSelectionRow");
			RC.HorzLineStyle = treeList.GetStyleByName("HorzLine");
			RC.VertLineStyle = treeList.GetStyleByName("VertLine");
			ViewStyle row = treeList.GetStyleByName("Row");
			// Even and odd rows fall back to the plain Row style unless their own style is in use,
			// so rows are striped only when those styles are enabled.
			RC.EvenRowStyle = treeList.IsUseStyle("EvenRow") ? treeList.GetStyleByName("EvenRow") : row;
			RC.OddRowStyle = treeList.IsUseStyle("OddRow") ? treeList.GetStyleByName("OddRow") : row;
			RC.ControlBackBrush = RC.EmptyStyle.BackBrush;
			RC.horzLineWidth = treeList.IsSetOption(ViewOptionsFlags.ShowHorzLines) ? 1 : 0;
			RC.vertLineWidth = treeList.IsSetOption(ViewOptionsFlags.ShowVertLines) ? 1 : 0;
			// The tallest of the three row fonts decides the height, so striped rows cannot clip
			// text.
			int textHeight = Math.Max(TextHeight(row), Math.Max(TextHeight(RC.EvenRowStyle), TextHeight(RC.OddRowStyle)));
			RC.minRowHeight = textHeight + 4 + CellInfo.CellTextIndent;
			// A positive RowHeight on the control overrides the measured height, even when it is
			// smaller than the text; zero or less uses the measured minimum.
			RC.rowHeight = treeList.RowHeight > 0 ? treeList.RowHeight : RC.minRowHeight;
			// Example: 2 preview lines with a 13-pixel font give 26 + 4 = 30.
			RC.previewRowHeight = treeList.PreviewLineCount * TextHeight(RC.PreviewStyle) + 4;
			// Example with 13-pixel fonts: header 19, footer cell 17 in a 21-pixel panel, and
			// group-footer cell 15 in a 19-pixel footer.
			RC.columnPanelHeight = TextHeight(RC.HeaderStyle) + 6;
			RC.footerPanelCellHeight = TextHeight(RC.FooterPanelStyle) + 4;
			RC.footerPanelHeight = RC.footerPanelCellHeight + 4;
			RC.groupFooterCellHeight = TextHeight(RC.GroupFooterStyle) + 2;
			RC.groupFooterHeight = RC.groupFooterCellHeight + 4;
			RC.PlusMinusButtonSize = 9;
			RC.SelectImageSize = treeList.SelectImageList == null ? Size.Empty : treeList.SelectImageList.ImageSize;
			RC.StateImageSize = treeList.StateImageList == null ? Size.Empty : treeList.StateImageList.ImageSize;
			// Must follow the row-style assignments above, because each line brush uses the back
			// colour of one of those styles.
			LineBrushChanged(treeList.TreeLineStyle, treeList.GetStyleByName("TreeLine"));
			CalcIndicatorWidth();
		}
		/// <summary>
		/// Tree lines are hatched in the line style's fore colour over each row kind's back
		/// colour; the LineStyle values other than None and Solid are hatch styles.
		/// </summary>
		public void LineBrushChanged(LineStyle lineStyle, ViewStyle lineViewStyle) {
			// One brush per row kind, so a line crossing a focused, selected or striped row uses
			// that row's back colour between the hatch strokes. GetTreeLineBrush picks the brush
			// with the same rules GetRowStyle uses for the style.
			RC.treeLineEvenBrush = CreateLineBrush(lineStyle, lineViewStyle.ForeColor, RC.EvenRowStyle);
			RC.treeLineOddBrush = CreateLineBrush(lineStyle, lineViewStyle.ForeColor, RC.OddRowStyle);
			RC.treeLineFocusedBrush = CreateLineBrush(lineStyle, lineViewStyle.ForeColor, RC.FocusedRowStyle);
			RC.treeLineSelectionBrush = CreateLineBrush(lineStyle, lineViewStyle.ForeColor, RC.SelectedRowStyle);
			RC.treeLineHideBrush = CreateLineBrush(lineStyle, lineViewStyle.ForeColor, RC.HideSelectionStyle);
		}
		static Brush CreateLineBrush(LineStyle lineStyle, Color fore, ViewStyle back) {
			// A null brush makes AddTreeLines draw nothing; this also covers a row style that has
			// not been resolved yet.
			if(lineStyle == LineStyle.None || back == null) return null;
			if(lineStyle == LineStyle.Solid) return new SolidBrush(fore);
			return new HatchBrush((HatchStyle)lineStyle, fore, back.BackColor);
		}
		#endregion

		#region layout
		public void CalcViewInfo() {
			// The order matters: CalcRects supplies the rows area and ColumnTotalWidth,
			// CalcColumnsInfo supplies the column bounds and CellWidthes that rows and footers
			// read, and the summary footer reads the columns last.
			CheckResources();
			CalcRects();
			CalcColumnsInfo();
			CalcRowsInfo();
			CalcSummaryFooterInfo();
		}
		void CalcRects() {
			ViewRects vr = ViewRects;
			vr.Window = treeList.ClientRectangle;
			// Client uses the control's client width and height and can be smaller than Window;
			// CalcBeyondScrollSquare compares the two.
			vr.Client = new Rectangle(vr.Window.Left, vr.Window.Top, treeList.ClientWidth, treeList.ClientHeight);
			vr.ColumnPanel = new Rectangle(vr.Client.Left, vr.Client.Top, vr.Client.Width, ColumnPanelHeight);
			int fh = FooterPanelHeight;
			vr.Footer = new Rectangle(vr.Client.Left, vr.Client.Bottom - fh, vr.Client.Width, fh);
			// Max keeps the bottom from lying above the top when the footer overlaps the column
			// panel, so a tiny control gets an empty rows area instead of a negative height.
			vr.Rows = Rectangle.FromLTRB(vr.Client.Left, vr.ColumnPanel.Bottom, vr.Client.Right, Math.Max(vr.ColumnPanel.Bottom, vr.Footer.Top));
			// The scrolling height counts RowCount rows of TotalRowHeight each.
			vr.RowsTotalHeight = treeList.RowCount * TotalRowHeight;
			CalcColumnTotalWidth();
		}
		public void CalcColumnsInfo() {
			ColumnsInfo.Columns.Clear();
			ColumnsInfo.CellWidthes.Clear();
			ViewRects vr = ViewRects;
			// The horizontal scroll offset shifts every header left. Example: indicator 16 and
			// LeftCoord 40 put the first column at -24 relative to the client's left edge.
			int x = vr.Client.Left + vr.IndicatorWidth - treeList.LeftCoord;
			foreach(TreeListColumn col in treeList.VisibleColumns) {
				ColumnInfo ci = new ColumnInfo(col);
				ci.Bounds = new Rectangle(x, vr.ColumnPanel.Top, col.VisibleWidth, vr.ColumnPanel.Height);
				CalcColumnInfo(ci, ref x);
				ColumnsInfo.Columns.Add(ci);
				ColumnsInfo.CellWidthes.Add(new ColumnWidthInfo(col));
			}
			// The empty header area to the right of the last column. Max keeps it from starting
			// under the indicator when the columns are scrolled away, and its width is positive
			// only when the columns don't fill the client width.
			vr.EmptyBehindColumn = Rectangle.FromLTRB(Math.Max(x, vr.Client.Left + vr.IndicatorWidth), vr.ColumnPanel.Top, vr.Client.Right, vr.ColumnPanel.Bottom);
			if(vr.EmptyBehindColumn.Width > 0) {
				// The filler and indicator headers have a null Column and their own Type, which is
				// how the loops over ColumnsInfo.Columns in rows and footers skip them.
				ColumnInfo behind = new ColumnInfo(null);
				behind.Type = ColumnInfo.ColumnInfoType.BehindColumn;
				behind.Bounds = vr.EmptyBehindColumn;
				behind.Style = RC.HeaderStyle;
				ColumnsInfo.Columns.Add(behind);
			}
			if(vr.IndicatorWidth > 0) {
				ColumnInfo button = new ColumnInfo(null);
				button.Type = ColumnInfo.ColumnInfoType.ColumnButton;
				button.Bounds = new Rectangle(vr.Client.Left, vr.ColumnPanel.Top, vr.IndicatorWidth, vr.ColumnPanel.Height);
				button.Style = RC.HeaderStyle;
				ColumnsInfo.Columns.Add(button);
			}
		}
		/// <summary>
		/// Fills in a header whose Bounds are set: style, caption area and sort glyph. x moves
		/// past the header.
		/// </summary>
		public void CalcColumnInfo(ColumnInfo ci, ref int x) {
			CheckResources();
			TreeListColumn col = ci.Column;
			if(ci.Style == null) ci.Style = RC.HeaderStyle;
			// The caption area is the header inset by 3 pixels on each side and 2 at top and
			// bottom.
			Rectangle caption = Rectangle.Inflate(ci.Bounds, -3, -2);
			if(col != null && col.SortOrder != SortOrder.None) {
				Size ss = ViewRects.SortShapeSize;
				// The sort glyph sits flush right in the caption and is centred vertically.
				// Example: a 15-pixel caption and an 8-pixel glyph put it 3 pixels below the
				// caption top.
				Rectangle sr = new Rectangle(caption.Right - ss.Width, caption.Top + (caption.Height - ss.Height) / 2, ss.Width, ss.Height);
				ci.InnerElements.Add(new DrawElementInfo(col.SortOrder == SortOrder.Ascending ? ascendingShape : descendingShape,
					new ObjectInfoArgs(null, sr, ObjectState.Normal)));
				// The caption gives up the glyph's width plus a 2-pixel gap, matching what
				// CalcColumnCaptionWidth adds when measuring.
				caption.Width -= ss.Width + 2;
			}
			ci.CaptionRect = caption;
			if(col != null) ci.DefaultCellTextAlignment = col.DefaultCellTextAlignment;
			x += ci.Bounds.Width;
		}
		public void BriefCalcRowsInfo() {
			CalcRowsInfo();
		}
		void CalcRowsInfo() {
			RowsInfo.Rows.Clear();
			RowsInfo.RowFooters.Clear();
			ViewRects vr = ViewRects;
			int y = vr.Rows.Top, index = treeList.TopVisibleNodeIndex;
			TreeListNode node = treeList.GetNodeByVisibleIndex(index);
			// The test is on the row's top edge, so the last row added may extend below the rows
			// area and be partly visible.
			while(node != null && y < vr.Rows.Bottom) {
				RowInfo ri = CreateRowInfo(node, index, y);
				RowsInfo.Rows.Add(ri);
				// The next row starts below this row and any group footers added under it.
				y = AddRowFooters(ri, ri.Bounds.Bottom);
				node = GetNextVisibleNode(node);
				index++;
			}
			// The empty area below the last row or footer; Min gives it zero height when the last
			// row sticks out past the bottom.
			vr.EmptyRows = Rectangle.FromLTRB(vr.Rows.Left, Math.Min(y, vr.Rows.Bottom), vr.Rows.Right, vr.Rows.Bottom);
		}
		static TreeListNode GetNextVisibleNode(TreeListNode node) {
			// Depth-first order: an expanded node with children is followed by its first child.
			// Otherwise the walk climbs to the nearest node, itself or an ancestor, that has a
			// next sibling. Example: the last grandchild under the last child of root A is
			// followed by root B, and the tree's last visible node is followed by null.
			if(node.HasChildren && node.Expanded && node.Nodes.Count > 0) return node.Nodes[0];
			for(; node != null; node = node.ParentNode) {
				int index = node.owner.IndexOf(node);
				if(index + 1 < node.owner.Count) return node.owner[index + 1];
			}
			return null;
		}
		/// <summary>
		/// A focused row shows the focused style while the control has the focus and the
		/// hide-selection style otherwise; other selected rows the selected style.
		/// </summary>
		ViewStyle GetRowStyle(RowInfo ri, bool focused) {
			if(focused) return treeList.HasFocus ? RC.FocusedRowStyle : RC.HideSelectionStyle;
			if(ri.Selected) return RC.SelectedRowStyle;
			return ri.Even ? RC.EvenRowStyle : RC.OddRowStyle;
		}
		Brush GetTreeLineBrush(RowInfo ri, bool focused) {
			if(focused) return treeList.HasFocus ? RC.treeLineFocusedBrush : RC.treeLineHideBrush;
			if(ri.Selected) return RC.treeLineSelectionBrush;
			return ri.Even ? RC.treeLineEvenBrush : RC.treeLineOddBrush;
		}
		RowInfo CreateRowInfo(TreeListNode node, int absoluteIndex, int y) {
			ViewRects vr = ViewRects;
			RowInfo ri = new RowInfo();
			ri.Node = node;
			ri.AbsoluteIndex = absoluteIndex;
			ri.Level = node.Level;
			ri.Expanded = node.Expanded;
			// Parity comes from the absolute visible index rather than the row's place on screen,
			// so stripes stay with their nodes while scrolling.
			ri.Even = absoluteIndex % 2 == 0;
			ri.Selected = treeList.Selection.Contains(node);
			bool focused = node == treeList.FocusedNode;
			ri.Style = GetRowStyle(ri, focused);
			ArrayList autoCells;
			// The node's height comes from the tree list, starting from RowHeight and the column
			// widths; it can differ from RowHeight, which is why every later rectangle uses h.
			ri.NodeHeight = treeList.InternalCalcNodeHeight(node, RowHeight, ColumnsInfo.CellWidthes, true, out autoCells, ri.Even);
			bool preview = treeList.IsSetOption(ViewOptionsFlags.ShowPreview);
			int h = ri.NodeHeight;
			// The row bounds cover the node height, the horizontal line below it and, with
			// ShowPreview, the preview band.
			ri.Bounds = new Rectangle(vr.Rows.Left, y, vr.Rows.Width, h + RC.horzLineWidth + (preview ? RC.previewRowHeight : 0));
			ri.RowRect = ri.Bounds;
			ri.IndicatorRect = new Rectangle(vr.Rows.Left, y, vr.IndicatorWidth, ri.Bounds.Height);
			if(focused) ri.IndicatorImageIndex = 0;
			int left = vr.Client.Left + vr.IndicatorWidth - treeList.LeftCoord;
			ri.DataRect = new Rectangle(left, y, vr.ColumnTotalWidth - vr.IndicatorWidth, h);
			// Example: a level-1 node with ShowRoot gets (1 + 1) × 18 = 36 pixels of indent.
			ri.Indent = (ri.Level + (treeList.IsSetOption(ViewOptionsFlags.ShowRoot) ? 1 : 0)) * vr.LevelWidth;
			ri.IndentInfo.Bounds = new Rectangle(left, y, ri.Indent, h);
			ri.IndentInfo.LevelWidth = vr.LevelWidth;
			ri.IndentInfo.Style = treeList.IsSetOption(ViewOptionsFlags.ShowIndentAsRowStyle) ? ri.Style : RC.EmptyStyle;
			ri.IndentInfo.TreeLineBrush = GetTreeLineBrush(ri, focused);
			// The button takes the last indent slot, so without ShowRoot the roots, which have no
			// indent, get no button.
			if(ri.Indent > 0 && node.HasChildren && treeList.IsSetOption(ViewOptionsFlags.ShowButtons))
				ri.ButtonRect = new Rectangle(left + ri.Indent - vr.LevelWidth, y, vr.LevelWidth, h);
			int imageLeft = left + ri.Indent;
			if(treeList.SelectImageList != null) {
				ri.SelectImageIndex = treeList.InternalGetSelectImage(node, focused);
				ri.SelectImageRect = new Rectangle(imageLeft, y, RC.SelectImageSize.Width, h);
				ri.SelectImageLocation = new Point(imageLeft, y + (h - RC.SelectImageSize.Height) / 2);
				imageLeft += RC.SelectImageSize.Width;
			}
			if(treeList.StateImageList != null) {
				ri.StateImageIndex = treeList.InternalGetStateImage(node);
				ri.StateImageRect = new Rectangle(imageLeft, y, RC.StateImageSize.Width, h);
				ri.StateImageLocation = new Point(imageLeft, y + (h - RC.StateImageSize.Height) / 2);
				imageLeft += RC.StateImageSize.Width;
			}
			// The preview text starts below the images, after the indent, instead of at the data
			// area's left edge.
			ri.PreviewIndent = imageLeft - left;
			foreach(ColumnInfo ci in ColumnsInfo.Columns) {
				if(ci.Type != ColumnInfo.ColumnInfoType.Column) continue;
				CellInfo cell = new CellInfo(ci, ri);
				cell.CreateViewInfo();
				cell.Focused = focused && ci.Column == treeList.FocusedColumn;
				// A focused cell keeps the plain even or odd style, so it stands out from the rest
				// of the focused row.
				ViewStyle style = cell.Focused ? (ri.Even ? RC.EvenRowStyle : RC.OddRowStyle) : ri.Style;
				// A column's own style applies only on rows that are neither focused nor selected;
				// the row style is kept as ParentStyle. The tree list may still replace the result
				// in the next step.
				if(ci.Column.Style != null && !focused && !ri.Selected) {
					cell.ParentStyle = style;
					style = ci.Column.Style;
				}
				cell.Style = treeList.InternalGetCustomNodeCellStyle(ci.Column, node, style);
				cell.ViewInfo.Style = cell.Style;
				cell.ViewInfo.EditValue = treeList.InternalGetNodeValue(node, ci.Column);
				// Only the first visible column starts after the indent and images; the others
				// start at their header's left edge.
				int cellLeft = ci.Column.VisibleIndex == 0 ? imageLeft : ci.Bounds.Left;
				// The cell stops before the vertical grid line, and its editor area is inset by
				// CellTextIndent on every side.
				Rectangle bounds = Rectangle.FromLTRB(cellLeft, y, ci.Bounds.Right - RC.vertLineWidth, y + h);
				cell.ViewInfo.CalcViewInfo(Graphics, MouseButtons.None, new Point(-1, -1),
					Rectangle.Inflate(bounds, -CellInfo.CellTextIndent, -CellInfo.CellTextIndent));
				ri.Cells.Add(cell);
				// A grid line on each column's right edge, running down through the horizontal
				// line's pixel so the lines meet.
				if(RC.vertLineWidth > 0) ri.AddLineInfo(ci.Bounds.Right - RC.vertLineWidth, y, RC.vertLineWidth, h + RC.horzLineWidth, RC.VertLineStyle.ForeBrush);
			}
			// The horizontal line starts after the indent, leaving the tree-line area open between
			// rows.
			if(RC.horzLineWidth > 0) ri.AddLineInfo(left + ri.Indent, y + h, ri.DataRect.Width - ri.Indent, RC.horzLineWidth, RC.HorzLineStyle.ForeBrush);
			AddTreeLines(ri, left, y, h);
			if(preview) {
				ri.PreviewRect = new Rectangle(left + ri.PreviewIndent, y + h + RC.horzLineWidth, ri.DataRect.Width - ri.PreviewIndent, RC.previewRowHeight);
				ri.PreviewText = treeList.InternalGetPreviewText(node);
				ri.PreviewStyle = RC.PreviewStyle;
			}
			ri.ErrorText = treeList.GetColumnError(null, node);
			return ri;
		}
		/// <summary>
		/// Each indent level gets the vertical line of an ancestor that has later siblings; the
		/// node's own level gets an elbow into the row, cut short for a last child.
		/// </summary>
		void AddTreeLines(RowInfo ri, int left, int y, int h) {
			Brush brush = ri.IndentInfo.TreeLineBrush;
			if(brush == null || ri.Indent == 0) return;
			int lw = ViewRects.LevelWidth, levels = ri.Indent / lw;
			TreeListNode node = ri.Node;
			// Walks from the node's own slot leftwards, stepping to the parent at each level, so
			// each slot is tested against the ancestor at that depth; the loop stops early if it
			// runs out of ancestors.
			for(int level = levels - 1; level >= 0 && node != null; level--, node = node.ParentNode) {
				// cx is the middle of the slot and cy the middle of the row.
				int cx = left + level * lw + lw / 2, cy = y + h / 2;
				bool hasNext = node.owner.IndexOf(node) < node.owner.Count - 1;
				if(level == levels - 1) {
					// A line comes down from above unless the node is the first root, which has
					// nothing above it to connect to.
					bool hasPrev = node.ParentNode != null || node.owner.IndexOf(node) > 0;
					int top = hasPrev ? y : cy;
					// Example with y 100 and h 20: a node with later siblings gets a line from 100
					// down through the grid line; a last child gets one that stops at 110, forming
					// the elbow with the 9-pixel stub to the right.
					ri.AddLineInfo(cx, top, 1, (hasNext ? y + h + RC.horzLineWidth : cy) - top, brush);
					ri.AddLineInfo(cx, cy, lw / 2, 1, brush);
				}
				else if(hasNext) ri.AddLineInfo(cx, y, 1, h + RC.horzLineWidth, brush);
			}
		}
		/// <summary>
		/// Under the last shown row of a group, one footer per group that ends there, innermost
		/// first, with the summaries of the group's nodes. Returns the y below them.
		/// </summary>
		int AddRowFooters(RowInfo ri, int y) {
			if(!treeList.IsSetOption(ViewOptionsFlags.ShowRowFooterSummary)) return y;
			TreeListNode node = ri.Node;
			// An expanded node with children is followed by its own children, so no group can end
			// under it.
			if(node.HasChildren && node.Expanded && node.Nodes.Count > 0) return y;
			// Climbs while the node is the last child of its parent, closing that parent's group
			// at each step. Example: the last grandchild C under the last child B of root A gets a
			// footer for B's children, then one for A's children. Roots never get a footer because
			// they have no parent.
			for(; node.ParentNode != null && node.owner.IndexOf(node) == node.owner.Count - 1; node = node.ParentNode) {
				RowFooterInfo footer = new RowFooterInfo(node.ParentNode, ri);
				footer.Level = node.ParentNode.Level;
				footer.Style = RC.GroupFooterStyle;
				int left = ViewRects.Client.Left + ViewRects.IndicatorWidth - treeList.LeftCoord;
				int indent = (footer.Level + (treeList.IsSetOption(ViewOptionsFlags.ShowRoot) ? 1 : 0)) * ViewRects.LevelWidth;
				footer.IndicatorRect = new Rectangle(ViewRects.Rows.Left, y, ViewRects.IndicatorWidth, RC.groupFooterHeight);
				footer.IndentInfo.Bounds = new Rectangle(left, y, indent, RC.groupFooterHeight);
				footer.IndentInfo.Style = RC.EmptyStyle;
				footer.FooterRect = new Rectangle(left + indent, y, ri.DataRect.Width - indent, RC.groupFooterHeight);
				footer.Bounds = footer.FooterRect;
				foreach(ColumnInfo ci in ColumnsInfo.Columns) {
					TreeListColumn col = ci.Column;
					if(col == null || col.RowFooterSummary == SummaryItemType.None) continue;
					// Summarises only the parent's direct children, because false is passed where
					// CalcSummaryFooterInfo passes AllNodesSummary.
					object val = treeList.GetSummaryValue(node.ParentNode.Nodes, col, col.RowFooterSummary, false);
					string format = col.RowFooterSummaryStrFormat.Length > 0 ? col.RowFooterSummaryStrFormat : "{0}";
					// Each item is clipped so it starts inside the footer's left edge, with
					// 1-pixel side margins and a 2-pixel top margin.
					Rectangle r = Rectangle.FromLTRB(Math.Max(ci.Bounds.Left, footer.FooterRect.Left) + 1, y + 2, ci.Bounds.Right - 1, y + 2 + RC.groupFooterCellHeight);
					footer.FooterItems.Add(new FooterItem(r, string.Format(format, val), col, col.RowFooterSummary));
				}
				RowsInfo.RowFooters.Add(footer);
				ri.LastFooter = footer;
				y += RC.groupFooterHeight;
			}
			return y;
		}
		/// <summary>
		/// Lays a row out again in place, after its focus or selection changed.
		/// </summary>
		Rectangle RecalcRow(RowInfo ri) {
			if(ri == null) return Rectangle.Empty;
			// A row not in the current list, for example one that has scrolled out, is left alone
			// and gives Rectangle.Empty.
			int index = RowsInfo.Rows.IndexOf(ri);
			if(index == -1) return Rectangle.Empty;
			// Rebuilt from the same node, index and top, so the current focus, selection and style
			// are taken up. Group footers in RowFooters and the rows below are not moved.
			RowInfo res = CreateRowInfo(ri.Node, ri.AbsoluteIndex, ri.Bounds.Top);
			RowsInfo.Rows[index] = res;
			return res.Bounds;
		}
		public void ChangeFocusedRow(RowInfo newRow, RowInfo oldRow) {
			RecalcRow(oldRow);
			RecalcRow(newRow);
		}
		public void ChangeFocusedCell(RowInfo row, int newIndex, int prevIndex) {
			RecalcRow(row);
		}
		public Rectangle SetFocusedRowActive(int rowIndex, bool active) {
			// Rows are matched by absolute visible index, so only a row currently on screen can be
			// found.
			foreach(RowInfo ri in RowsInfo.Rows)
				if(ri.AbsoluteIndex == rowIndex) return RecalcRow(ri);
			return Rectangle.Empty;
		}
		/// <summary>
		/// The whole area the scroll bars are placed in.
		/// </summary>
		public Rectangle CalcScrollRect(Rectangle window) {
			return window;
		}
		public void CalcBeyondScrollSquare() {
			ViewRects vr = ViewRects;
			// The corner square exists only when the client area is smaller than the window in
			// both directions.
			if(vr.Client.Width < vr.Window.Width && vr.Client.Height < vr.Window.Height)
				vr.BeyondScrollSquare = Rectangle.FromLTRB(vr.Client.Right, vr.Client.Bottom, vr.Window.Right, vr.Window.Bottom);
			else vr.BeyondScrollSquare = Rectangle.Empty;
		}
		/// <summary>
		/// The footer shows, under each column with a summary, the summary of the root nodes
		/// (or of all nodes) in the column's format.
		/// </summary>
		public void CalcSummaryFooterInfo() {
			SummaryFooterInfo sf = SummaryFooterInfo;
			sf.FooterItems.Clear();
			sf.FooterRect = ViewRects.Footer;
			sf.Bounds = ViewRects.Footer;
			sf.Style = RC.FooterPanelStyle;
			sf.NeedsRecalcAll = sf.NeedsRecalcRects = false;
			// Items are cleared before this check, so a hidden footer keeps no stale items.
			if(!treeList.IsSetOption(ViewOptionsFlags.ShowSummaryFooter)) return;
			foreach(ColumnInfo ci in ColumnsInfo.Columns) {
				TreeListColumn col = ci.Column;
				if(col == null || col.SummaryFooter == SummaryItemType.None) continue;
				object val = treeList.GetSummaryValue(treeList.Nodes, col, col.SummaryFooter, col.AllNodesSummary);
				string format = col.SummaryFooterStrFormat.Length > 0 ? col.SummaryFooterStrFormat : "{0}";
				// Each item sits under its column's header, inset 1 pixel on each side and 2
				// pixels below the footer's top, so it scrolls with the columns.
				Rectangle r = new Rectangle(ci.Bounds.Left + 1, ViewRects.Footer.Top + 2, ci.Bounds.Width - 2, RC.footerPanelCellHeight);
				sf.FooterItems.Add(new FooterItem(r, string.Format(format, val), col, col.SummaryFooter));
			}
		}
		#endregion

		#region measuring and dragging
		public int CalcColumnCaptionWidth(TreeListColumn column) {
			CheckResources();
			// Caption text plus 10 pixels, plus the glyph and its 2-pixel gap when the column is
			// sorted.
			int w = (int)Math.Ceiling(RC.HeaderStyle.CalcTextSize(Graphics, column.Caption, 0).Width) + 10;
			if(column.SortOrder != SortOrder.None) w += ViewRects.SortShapeSize.Width + 2;
			return w;
		}
		/// <summary>
		/// The width the node's text needs in the column's editor, with the cell's margins and
		/// the editor's buttons.
		/// </summary>
		public int CalcCellTextWidth(TreeListNode node, TreeListColumn column) {
			CheckResources();
			RepositoryItem item = treeList.InternalGetCustomNodeCellEdit(column, node);
			// A cell with no editor reports zero width.
			if(item == null) return 0;
			object val = treeList.InternalGetNodeValue(node, column);
			ViewStyle style = treeList.InternalGetCustomNodeCellStyle(column, node, RC.EvenRowStyle);
			int w = (int)Math.Ceiling(style.CalcTextSize(Graphics, item.GetDisplayText(val), 0).Width);
			RepositoryItemButtonEdit be = item as RepositoryItemButtonEdit;
			// Each editor button adds 17 pixels.
			if(be != null) w += be.Buttons.Count * 17;
			return w + 2 * CellInfo.CellTextIndent + 6 + RC.vertLineWidth;
		}
		public ColumnInfo CloneDragInfo(ColumnInfo ci) {
			ColumnInfo res = new ColumnInfo(ci.Column);
			// The clone sits at the origin with the header's size, so its caption and glyph are
			// laid out in the clone's own coordinates.
			res.Bounds = new Rectangle(Point.Empty, ci.Bounds.Size);
			res.Style = ci.Style;
			int x = 0;
			CalcColumnInfo(res, ref x);
			return res;
		}
		public RowInfo GetDragNodeRowInfo(TreeListNode node, int absIndex, int indentWidth) {
			// Laid out as if it were the first row, at the top of the rows area, with the current
			// focus and selection styling.
			return CreateRowInfo(node, absIndex, ViewRects.Rows.Top);
		}
		#endregion
	}
}
