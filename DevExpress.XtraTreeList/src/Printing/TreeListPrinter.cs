/*
 * Builds print bricks for a tree list through CreateArea: DetailHeader yields one caption brick
 * per visible column, and Detail yields one CellBrick per visible column for each printed node.
 * CalcColumns works out column positions in pixels, scaled to the page width under AutoWidth, and
 * they become document units only when bricks are placed. Styles come from this printer's own
 * table or from the tree list's screen styles, depending on UsePrintStyles, and Initialize makes
 * sure the print styles exist first. TL_TextBrick paints text with bottom and right lines,
 * converting document rectangles back to pixels.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Paint;
using DevExpress.XtraPrinting;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.ViewInfo;

namespace DevExpress.XtraTreeList.Printing {
	/// <summary>
	/// Lays the tree list out as bricks for a printing system: the column headers in the
	/// DetailHeader area and one cell brick per printed cell in the Detail area.
	/// </summary>
	public class TreeListPrinter {
		/// <summary>
		/// The names read by GetStyle and added by CheckPrintStylesLoaded.
		/// </summary>
		static readonly string[] printStyleNames = new string[] { "HeaderPanel", "Row", "Preview", "GroupFooter", "FooterPanel", "HorzLine", "VertLine" };
		TreeList treeList;
		ViewStyleHashtable styles;
		internal bool isPrinting;
		internal TreeListPrintInfo printInfo;
		/// <summary>
		/// Filled by CalcColumns and indexed like VisibleColumns; CreateHeader and CreateDetail
		/// each recalculate them before use.
		/// </summary>
		int[] columnLefts, columnWidths;

		public TreeListPrinter(TreeList treeList) {
			this.treeList = treeList;
			this.printInfo = new TreeListPrintInfo(treeList);
			this.styles = new ViewStyleHashtable();
			// Each style added to the table is reported to the tree list.
			this.styles.StyleAdded += new EventHandler(OnStyleAdded);
		}
		public ViewStyleHashtable Styles { get { return styles; } }
		void OnStyleAdded(object sender, EventArgs e) {
			treeList.OnPrintStyleAdded((ViewStyle)sender);
		}
		/// <summary>
		/// Adds the print styles that are missing, with the screen defaults of their names.
		/// </summary>
		public void CheckPrintStylesLoaded() {
			foreach(string name in printStyleNames) {
				// Styles already present keep their settings, so only the first call adds
				// anything.
				if(styles.Contains(name)) continue;
				ViewStyle vs = styles.Add(name, GetType().Name);
				TreeList.AddStyle(name, vs);
			}
		}
		public void PrintLayoutChanged() {
			// Only marks the print info stale; Initialize rebuilds it and clears the mark.
			printInfo.NeedsRecalc = true;
		}
		ViewStyle GetStyle(string name) {
			// With UsePrintStyles off, the screen style of the same name is used and the print
			// styles have no effect.
			return treeList.IsSetOption(PrintOptionsFlags.UsePrintStyles) ? styles[name] : treeList.GetStyleByName(name);
		}
		public void Initialize(IPrintingSystem ps, ILink link, TreeListViewInfo viewInfo) {
			CheckPrintStylesLoaded();
			// The print styles are added first, so InitFrom(styles) finds all seven names.
			if(treeList.IsSetOption(PrintOptionsFlags.UsePrintStyles)) printInfo.InitFrom(styles);
			else printInfo.InitFrom(viewInfo);
			printInfo.NeedsRecalc = false;
		}
		static float ToDocument(int pixels) {
			// GraphicsUnit.Document is 1/300 inch.
			return GraphicsUnitConverter.Convert(pixels, GraphicsUnit.Pixel, GraphicsUnit.Document);
		}
		/// <summary>
		/// Column positions in pixels; with AutoWidth the columns are scaled to the page width.
		/// </summary>
		void CalcColumns(IBrickGraphics graph) {
			int count = treeList.VisibleColumns.Count, total = 0;
			columnLefts = new int[count];
			columnWidths = new int[count];
			foreach(TreeListColumn col in treeList.VisibleColumns) total += col.VisibleWidth;
			// The page width comes in document units and is turned back into pixels to match the
			// column widths.
			int page = TL_TextBrick.Convert(graph.ClientPageSize.Width);
			int x = 0;
			for(int i = 0; i < count; i++) {
				int w = treeList.VisibleColumns[i].VisibleWidth;
				// Widths 100 and 50 on a 600-pixel page become 400 and 200; integer division
				// truncates, so scaled widths can fall a few pixels short of the page, and a zero
				// total skips scaling.
				if(treeList.IsSetOption(PrintOptionsFlags.AutoWidth) && total > 0) w = w * page / total;
				columnLefts[i] = x;
				columnWidths[i] = w;
				// Each column starts where the previous one ended.
				x += w;
			}
		}
		public void CreateArea(string areaName, IBrickGraphics graph) {
			// Any other area name produces no bricks.
			if(areaName == "DetailHeader") CreateHeader(graph);
			if(areaName == "Detail") CreateDetail(graph);
		}
		void CreateHeader(IBrickGraphics graph) {
			// Without PrintPageHeader the columns are not recalculated here; CreateDetail
			// recalculates them itself.
			if(!treeList.IsSetOption(PrintOptionsFlags.PrintPageHeader)) return;
			CalcColumns(graph);
			ViewStyle style = GetStyle("HeaderPanel");
			using(Pen pen = new Pen(style.ForeColor)) {
				for(int i = 0; i < columnLefts.Length; i++) {
					// Each brick gets its own clone of the pen, because the original is disposed
					// when the using block ends; header bricks always draw both kinds of line,
					// whatever the print options.
					TL_TextBrick brick = new TL_TextBrick(style, PrintOptionsFlags.PrintHorzLines | PrintOptionsFlags.PrintVertLines,
						treeList.VisibleColumns[i].Caption, (Pen)pen.Clone());
					// Headers sit at the top of their area and are one column panel height tall.
					graph.DrawBrick(brick, new RectangleF(ToDocument(columnLefts[i]), 0, ToDocument(columnWidths[i]), ToDocument(printInfo.ColumnPanelHeight)));
				}
			}
		}
		/// <summary>
		/// The shown rows, or every node with PrintAllNodes, one line of cell bricks each.
		/// </summary>
		void CreateDetail(IBrickGraphics graph) {
			CalcColumns(graph);
			ArrayList nodes = new ArrayList();
			CollectNodes(treeList.Nodes, nodes);
			ViewStyle rowStyle = GetStyle("Row");
			// One pen is shared by every cell brick in the detail area.
			Pen linePen = new Pen(GetStyle("HorzLine").ForeColor);
			// Rows are stacked downward from 0 in document units, each one row height tall.
			float y = 0, h = ToDocument(printInfo.RowHeight);
			foreach(TreeListNode node in nodes) {
				RowInfo ri = new RowInfo();
				ri.Node = node;
				for(int i = 0; i < columnLefts.Length; i++) {
					TreeListColumn col = treeList.VisibleColumns[i];
					// A fresh column, row and cell info is built for each printed cell, apart from
					// the on-screen layout, with the Row style set on both the cell and its editor
					// view info.
					ColumnInfo ci = new ColumnInfo(col);
					CellInfo cell = new CellInfo(ci, ri);
					cell.CreateViewInfo();
					cell.Style = rowStyle;
					cell.ViewInfo.Style = rowStyle;
					cell.ViewInfo.EditValue = treeList.InternalGetNodeValue(node, col);
					// Only the first visible column is indented: level 2 with PrintTree and a
					// level width of 18 gives (2 + 1) * 18 = 54.
					int indent = i == 0 ? (node.Level + (treeList.IsSetOption(PrintOptionsFlags.PrintTree) ? 1 : 0)) * treeList.ViewInfo.ViewRects.LevelWidth : 0;
					// Capped at half the column, so in an 80-pixel column that 54 becomes 40 and
					// the brick starts 40 pixels in and is 40 wide.
					indent = Math.Min(indent, columnWidths[i] / 2);
					CellBrick brick = new CellBrick(cell, treeList.PrintOptions, this, linePen);
					brick.editPainter = treeList.ContainerHelper.GetPainter(cell.item);
					graph.DrawBrick(brick, new RectangleF(ToDocument(columnLefts[i] + indent), y, ToDocument(columnWidths[i] - indent), h));
				}
				y += h;
			}
		}
		void CollectNodes(TreeListNodes nodes, ArrayList result) {
			foreach(TreeListNode node in nodes) {
				result.Add(node);
				// Parent first, in list order; children are included when the node is expanded or
				// PrintAllNodes is set.
				if(node.Expanded || treeList.IsSetOption(PrintOptionsFlags.PrintAllNodes)) CollectNodes(node.Nodes, result);
			}
		}
		/// <summary>
		/// Accepting, rejecting and showing help do nothing; no help or property editor is offered,
		/// since both queries return false and the editor control is null.
		/// </summary>
		public void AcceptChanges() {}
		public void RejectChanges() {}
		public void ShowHelp() {}
		public bool SupportsHelp() { return false; }
		public bool HasPropertyEditor() { return false; }
		public UserControl PropertyEditorControl { get { return null; } }
	}

	/// <summary>
	/// A printed text box: the style's back colour and text, with the lines the print options
	/// ask for along its bottom and right edges.
	/// </summary>
	public class TL_TextBrick : IBrick {
		protected ViewStyle style;
		protected PrintOptionsFlags flags;
		protected string text;
		protected Pen linePen;
		public TL_TextBrick(ViewStyle style, PrintOptionsFlags flags, string text, Pen linePen) {
			this.style = style;
			this.flags = flags;
			this.text = text;
			this.linePen = linePen;
		}
		void IBrick.Draw(Graphics g, RectangleF rf) {
			// Nothing is drawn without a graphics object.
			if(g == null) return;
			// The text rectangle is inset 2 pixels left and right and DrawText widens it back for
			// the fill, so the background covers the whole brick while the text keeps a margin.
			DrawText(g, Rectangle.Inflate(SimpleConvert(rf), -2, 0));
			DrawBorder(g, SimpleConvert(rf));
		}
		protected virtual void DrawText(Graphics g, Rectangle r) {
			XPaint.Graphics.FillRectangle(g, style.BackBrush, Rectangle.Inflate(r, 2, 0));
			XPaint.Graphics.DrawString(g, text, style.Font, style.ForeBrush, r, style.StrFormat);
		}
		protected void DrawBorder(Graphics g, Rectangle r) {
			// Lines run along the inside of the bottom and right edges; the top and left edges are
			// left to the neighbouring bricks, so a grid shows each shared edge once.
			if((flags & PrintOptionsFlags.PrintHorzLines) != 0) g.DrawLine(linePen, r.Left, r.Bottom - 1, r.Right - 1, r.Bottom - 1);
			if((flags & PrintOptionsFlags.PrintVertLines) != 0) g.DrawLine(linePen, r.Right - 1, r.Top, r.Right - 1, r.Bottom - 1);
		}
		internal static int Convert(float doc) {
			// Convert.ToInt32 rounds halves to the nearest even number, so 2.5 pixels become 2 and
			// 3.5 become 4.
			return System.Convert.ToInt32(GraphicsUnitConverter.Convert(doc, GraphicsUnit.Document, GraphicsUnit.Pixel));
		}
		/// <summary>
		/// Converts each edge on its own, so bricks that touch in document units touch in pixels.
		/// </summary>
		protected static Rectangle SimpleConvert(RectangleF r) {
			return Rectangle.FromLTRB(Convert(r.Left), Convert(r.Top), Convert(r.Right), Convert(r.Bottom));
		}
	}
}
