/*
 * A rectangle and brush for one line segment; the second constructor builds the rectangle from
 * coordinates.
 */
using System.Drawing;
namespace DevExpress.XtraTreeList {
	internal class LineInfo {
		public Rectangle Rect;
		public Brush Brush;
		public LineInfo(Rectangle r, Brush brush) {
			Rect = r;
			Brush = brush;
		}
		public LineInfo(int x, int y, int width, int height, Brush brush) : this(new Rectangle(x, y, width, height), brush) {}
	}

}
