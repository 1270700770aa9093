/*
 * Prints one tree-list cell by running the cell's editor painter against the print graphics. Draw
 * turns the brick's document-unit rectangle into pixels and then paints the cell content and its
 * border. While painting, DrawText switches three pieces of shared state: the static
 * XPaint.Graphics, the printer's isPrinting flag and the tree list's PrintingCell. It restores all
 * three in a finally block.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Drawing;
using DevExpress.Utils.Paint;
using DevExpress.XtraPrinting;
using DevExpress.XtraTreeList.ViewInfo;
using DevExpress.XtraEditors.Drawing;
using DevExpress.XtraEditors.ViewInfo;
namespace DevExpress.XtraTreeList.Printing {
	internal class CellBrick: TL_TextBrick, IBrick, IAccessible {
		CellInfo cell;
		TreeListPrinter printer;
		/// <summary>
		/// Starts as null in the constructor and has to be assigned before the brick is drawn,
		/// because DrawText calls it without a null check.
		/// </summary>
		internal BaseEditPainter editPainter;
		internal CellBrick(CellInfo cell, PrintOptionsFlags flags, TreeListPrinter printer, Pen lp) : base(cell.Style, flags, string.Empty, lp) {
			this.cell = cell;
			this.printer = printer;
			this.editPainter = null;
		}
		#region IBrick Members
		void IBrick.Draw(Graphics g, RectangleF rf) {
			if(g == null) return;
			Rectangle r = Convert(rf);
			Rectangle cr = SimpleConvert(rf);
			// The content is painted before the border, so the border lines end up on top of the
			// cell background.
			DrawText(g, r);
			DrawBorder(g, cr);
		}
		#endregion
		protected override void DrawText(Graphics g, Rectangle r) {
			if(cell.ViewInfo == null) return;
			// XPaint.Graphics is static and shared, so the previous painter is saved here and put
			// back in finally, even if painting throws.
			XPaint savedXPaint = XPaint.Graphics;
			XPaint.Graphics = xp;
			printer.isPrinting = true;
			GraphicsCache cache = new GraphicsCache(g);
			try {
				TreeList.PrintingCell = cell;
				// Lays out the editor inside the cell with CellTextIndent + 1 pixels removed on
				// every side, so the content width shrinks by 2 × (CellTextIndent + 1).
				cell.ViewInfo.CalcViewInfo(g, MouseButtons.None, new Point(-1, -1), Rectangle.Inflate(r, -CellInfo.CellTextIndent - 1, - CellInfo.CellTextIndent - 1));
				cell.ViewInfo.Style = cell.Style;
				if(cell.ParentStyle != null)
					cell.ViewInfo.Style.RealParent = cell.ParentStyle;
				editPainter.Draw(new ControlGraphicsInfoArgs(cell.ViewInfo, cache, r));
				xp.DrawRectangle(g, cell.ViewInfo.Style.BackPen, r);
				// Clears the parent that was linked for this paint so the style does not keep it
				// afterwards.
				cell.ViewInfo.Style.RealParent = null;
				FillCellIndent(g, r, xp);
			}
			finally {
				printer.isPrinting = false;
				XPaint.Graphics = savedXPaint;
				TreeList.PrintingCell = null;
				cache.Dispose();
			}
		}
		/// <summary>
		/// Paints the back colour in the four strips between the brick bounds and CellValueRect.
		/// The bottom and right strips begin one pixel inside the value rectangle, so they overlap
		/// its last row and column.
		/// </summary>
		protected void FillCellIndent(Graphics g, Rectangle br, XPaint pnt) {
			Rectangle cr = cell.CellValueRect;
			Rectangle r = new Rectangle(br.Left, br.Top, br.Width, cr.Top - br.Top);
			pnt.FillRectangle(g, cell.Style.BackBrush, r);
			r = new Rectangle(br.Left, cr.Bottom - 1, br.Width, br.Bottom - cr.Bottom + 1);
			pnt.FillRectangle(g, cell.Style.BackBrush, r);
			r = new Rectangle(br.Left, cr.Top, cr.Left - br.Left, cr.Height);
			pnt.FillRectangle(g, cell.Style.BackBrush, r);
			r = new Rectangle(cr.Right - 1, cr.Top, br.Right - cr.Right + 1, cr.Height);
			pnt.FillRectangle(g, cell.Style.BackBrush, r);
		}
		private TreeList TreeList { get { return cell.ColumnInfo.Column.TreeList; } }
		/// <summary>
		/// Converts document units (1/300 inch) to pixels and rounds the result to the nearest
		/// integer.
		/// </summary>
		public static int Convert(float doc) {
			return System.Convert.ToInt32(GraphicsUnitConverter.Convert(doc, GraphicsUnit.Document, GraphicsUnit.Pixel));
		}
		public static Rectangle Convert(RectangleF r) {
			return new Rectangle(Convert(r.X), Convert(r.Y), Convert(r.Width), Convert(r.Height));
		}
		/// <summary>
		/// A single print painter that every cell brick shares.
		/// </summary>
		static XPaint xp = new XPrintPaint();
	}
}
