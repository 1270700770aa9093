using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.Drawing.Drawing2D;

namespace Quaratia.Ubiquity.Drawing
{
	/// <summary>
	/// Provies functions to assist in drawing.
	/// </summary>
	public class DrawingFunctions
	{
		/// <summary>
		/// Cannot construct this class.
		/// </summary>
		private DrawingFunctions()
		{
		}

		#region DPI Constants

		// These constants store the screen dpi
		private static int _SCREEN_DPIX = 0;
		/// <summary>
		/// Zero marks "not yet read". Only the X value is tested, and both values are filled
		/// together.
		/// </summary>
		private static int _SCREEN_DPIY = 0;
		/// <summary>
		/// Determines screen dpi if necessary.
		/// </summary>
		private static void SetScreenDpi() {
			// only do it once
			if (_SCREEN_DPIX == 0) {
				// create a dummy bitmap
				Bitmap b = new Bitmap(1, 1);
				// create a dummy graphics
				Graphics gfx = Graphics.FromImage(b);
				// read the graphics dpi's
				_SCREEN_DPIX = (int)gfx.DpiX;
				// The values are truncated to whole dots per inch and cached for the life of the
				// process. Later display changes are not picked up.
				_SCREEN_DPIY = (int)gfx.DpiY;
				// free things up
				gfx.Dispose();
				b.Dispose();
			}
		}
		/// <summary>
		/// The screen dpi in the x direction.
		/// </summary>
		public static int ScreenDpiX {
			get {
				// The DPI is read lazily, so the first access pays for creating a bitmap and a
				// graphics.
				SetScreenDpi();
				return _SCREEN_DPIX;
			}
		}
		/// <summary>
		/// The screen dpi in the y direction.
		/// </summary>
		public static int ScreenDpiY {
			get {
				SetScreenDpi();
				return _SCREEN_DPIY;
			}
		}

		#endregion

		#region Drawing.Point conversion functions

		/// <summary>
		/// Converts a Drawing.Point into a PointF.
		/// </summary>
		/// <param name="p">The Point to convert.</param>
		/// <returns>a PointF identical to <paramref name="p"/>.</returns>
		public static PointF ToPointF(Point p) {
			return new PointF(p.X,p.Y);
		}

		#endregion

		#region Rectangles

		/// <summary>
		/// Gets a Rectangle from two points.
		/// </summary>
		/// <param name="p1">The first point.</param>
		/// <param name="p2">The second point.</param>
		/// <returns>a Rectangle with the smallest area containing <paramref name="p1"/> and <paramref name="p2"/></returns>
		public static DualRectangle GetRectangle(DualPoint p1, DualPoint p2) {
			DualRectangle rect = DualRectangle.Empty;
			// The result always has a non-negative size, whichever corner comes first. For
			// example, (5,2) and (1,8) give X=1, Y=2, Width=4, Height=6.
			rect.X = Math.Min(p1.X,p2.X);
			rect.Y = Math.Min(p1.Y,p2.Y);
			rect.Width = Math.Abs(p2.X - p1.X);
			rect.Height = Math.Abs(p2.Y - p1.Y);
			return rect;
		}

		/// <summary>
		/// Transforms a rectangle from src to dest space.
		/// </summary>
		/// <param name="dest">The destination space.</param>
		/// <param name="src">The source space.</param>
		/// <param name="rect">The rectangle to transform.</param>
		/// <param name="gfx">The Graphics to use for the transformation.</param>
		/// <returns>a rectangle located where <paramref name="rect"/> is in <paramref name="gfx"/> when <paramref name="src"/> is interpreted in <paramref name="dest"/> space.</returns>
		public static DualRectangle TransformRectangle(CoordinateSpace dest, CoordinateSpace src, DualRectangle rect, Graphics gfx) {
			// create a list of points to convert
			PointF[] points = new PointF[] {
											rect.Location,										// get the top left corner
											new PointF(rect.Right,rect.Bottom)	// get the bottom right corner
										};
			// Only two corners are mapped, so the result holds for scaling and translation only.
			// Under rotation or shear the other corners are ignored, and a mirrored transform
			// yields a negative width or height. For example, scale 2 then offset (10,0) maps
			// (1,1,3,4) to corners (12,2) and (18,10), giving (12,2,6,8).
			TransformPoints(dest,src,points,gfx);
			// now return a new rectangle with the transformed corners
			return new DualRectangle(points[0],new SizeF(points[1].X - points[0].X, points[1].Y - points[0].Y));
		}

		/// <summary>
		/// Maps points between the coordinate spaces of gfx, as Graphics.TransformPoints does:
		/// world to page through gfx.Transform, page to device through PageUnit, PageScale and the
		/// resolution. libgdiplus, which draws for Mono, does not implement TransformPoints.
		/// </summary>
		public static void TransformPoints(CoordinateSpace dest, CoordinateSpace src, PointF[] points, Graphics gfx) {
			if (dest == src)
				return;
			// build the matrix from the lower space up to the higher one, and invert it to go down
			CoordinateSpace low = (CoordinateSpace)Math.Min((int)dest, (int)src);
			CoordinateSpace high = (CoordinateSpace)Math.Max((int)dest, (int)src);
			Matrix m = new Matrix();
			if (low == CoordinateSpace.World)
				m.Multiply(gfx.Transform, MatrixOrder.Append);
			if (high == CoordinateSpace.Device)
				m.Scale(gfx.PageScale * UnitsToPixels(gfx.PageUnit, gfx.DpiX), gfx.PageScale * UnitsToPixels(gfx.PageUnit, gfx.DpiY), MatrixOrder.Append);
			if (src == high)
				m.Invert();
			m.TransformPoints(points);
			m.Dispose();
		}
		/// <summary>
		/// The device pixels in one page unit; Display and Pixel units are pixels on screens and bitmaps.
		/// </summary>
		private static float UnitsToPixels(GraphicsUnit unit, float dpi) {
			switch (unit) {
				case GraphicsUnit.Point: return dpi / 72f;
				case GraphicsUnit.Inch: return dpi;
				case GraphicsUnit.Document: return dpi / 300f;
				case GraphicsUnit.Millimeter: return dpi / 25.4f;
				default: return 1f;
			}
		}

		/// <summary>
		/// Draws text as gfx.DrawString does, but in device pixels with the font scaled to match:
		/// libgdiplus, which draws for Mono, places and sizes text as if PageUnit were Pixel, and
		/// draws nothing into a layout rectangle, when it is not. A zero layout size means no limit.
		/// </summary>
		public static void DrawString(Graphics gfx, string s, Font font, Brush brush, RectangleF layout, StringFormat format) {
			float scale;
			GraphicsState state = ToPixels(gfx, ref font, out scale);
			gfx.DrawString(s, font, brush, new RectangleF(layout.X * scale, layout.Y * scale, layout.Width * scale, layout.Height * scale), format);
			font.Dispose();
			gfx.Restore(state);
		}
		/// <summary>
		/// Measures text as gfx.MeasureString does, in device pixels for the reason given on
		/// DrawString (libgdiplus returns pixels whatever PageUnit is), and returns world units.
		/// </summary>
		public static SizeF MeasureString(Graphics gfx, string s, Font font, int width) {
			float scale;
			GraphicsState state = ToPixels(gfx, ref font, out scale);
			SizeF size = gfx.MeasureString(s, font, new SizeF(width * scale, 0));
			font.Dispose();
			gfx.Restore(state);
			return new SizeF(size.Width / scale, size.Height / scale);
		}
		/// <summary>
		/// Draws a 3D border around a rectangle given in device pixels; libgdiplus would draw it
		/// in page units.
		/// </summary>
		public static void DrawBorder3D(Graphics gfx, Rectangle rect, Border3DStyle style) {
			GraphicsState state = gfx.Save();
			gfx.ResetTransform();
			gfx.PageUnit = GraphicsUnit.Pixel;
			ControlPaint.DrawBorder3D(gfx, rect, style);
			gfx.Restore(state);
		}
		/// <summary>
		/// Draws a rectangle's outline as gfx.DrawRectangle does, but in device pixels with the
		/// pen's width scaled to match: libgdiplus draws a pen narrower than one unit one pixel
		/// wide whatever PageUnit is, so widths in inches would all come out as one pixel.
		/// </summary>
		public static void DrawRectangle(Graphics gfx, Pen pen, RectangleF rect) {
			PointF[] p = { rect.Location, new PointF(rect.Right, rect.Bottom), new PointF(rect.X + pen.Width, rect.Y) };
			TransformPoints(CoordinateSpace.Device, CoordinateSpace.World, p, gfx);
			GraphicsState state = gfx.Save();
			gfx.ResetTransform();
			gfx.PageUnit = GraphicsUnit.Pixel;
			gfx.PageScale = 1;
			using (Pen devicePen = (Pen)pen.Clone()) {
				devicePen.Width = p[2].X - p[0].X;
				gfx.DrawRectangle(devicePen, p[0].X, p[0].Y, p[1].X - p[0].X, p[1].Y - p[0].Y);
			}
			gfx.Restore(state);
		}
		/// <summary>
		/// Saves gfx's state and switches it to device pixels, keeping only the rotation and offset
		/// of the world transform: world coordinates times scale are then where they were. font
		/// becomes a copy scaled by the world transform and PageScale, which the caller disposes.
		/// The clip is set again in the new units: libgdiplus lays it out anew in the page unit
		/// of the moment when the transform is set, so a clip set in inches (a placed
		/// reference's) would shrink to as many pixels and hide the text.
		/// </summary>
		private static GraphicsState ToPixels(Graphics gfx, ref Font font, out float scale) {
			PointF[] p = { new PointF(0, 0), new PointF(1, 0), new PointF(0, 1) };
			TransformPoints(CoordinateSpace.Device, CoordinateSpace.World, p, gfx);
			scale = CalculateDistance(p[0], p[2]);
			font = new Font(font.FontFamily, font.Size * scale / UnitsToPixels(gfx.PageUnit, gfx.DpiY), font.Style, font.Unit);
			Region clip = gfx.Clip;
			clip.Transform(new Matrix(scale, 0, 0, scale, 0, 0));
			GraphicsState state = gfx.Save();
			gfx.PageUnit = GraphicsUnit.Pixel;
			gfx.PageScale = 1;
			gfx.Transform = new Matrix((p[1].X - p[0].X) / scale, (p[1].Y - p[0].Y) / scale, (p[2].X - p[0].X) / scale, (p[2].Y - p[0].Y) / scale, p[0].X, p[0].Y);
			gfx.Clip = clip;
			return state;
		}

		/// <summary>
		/// Transforms a size from src to dest space.
		/// </summary>
		/// <param name="dest">The destination space.</param>
		/// <param name="src">The source space.</param>
		/// <param name="size">The size to transform.</param>
		/// <param name="gfx">The Graphics to use for the transformation.</param>
		/// <returns>a size located where <paramref name="size"/> is in <paramref name="gfx"/> when <paramref name="src"/> is interpreted in <paramref name="dest"/> space.</returns>
		public static DualSize TransformSize(CoordinateSpace dest, CoordinateSpace src, SizeF size, Graphics gfx) {
			// create a list of points to convert
			PointF[] points = new PointF[] {
										new PointF(0,0),							// to calculate a size, we use the (0,0) point
										new PointF(size.Width,size.Height)	// and the corner point
									   };
			// Subtracting the mapped origin cancels the translation and leaves only the scale.
			// With scale 2 and offset (10,20), (0,0) maps to (10,20) and (3,4) maps to (16,28), so
			// the size becomes (6,8).
			TransformPoints(dest,src,points,gfx);
			// now return a new size with the transformed poitns
			return new DualSize(points[1].X - points[0].X, points[1].Y - points[0].Y);
		}

		/// <summary>
		/// Transforms a point from src to dest space.
		/// </summary>
		/// <param name="dest">The destination space.</param>
		/// <param name="src">The source space.</param>
		/// <param name="point">The point to transform.</param>
		/// <param name="gfx">The Graphics to use for the transformation.</param>
		/// <returns>a point located where <paramref name="point"/> is in <paramref name="gfx"/> when <paramref name="src"/> is interpreted in <paramref name="dest"/> space.</returns>
		public static DualPoint TransformPoint(CoordinateSpace dest, CoordinateSpace src, PointF point, Graphics gfx) {
			// create a list of points to convert
			PointF[] points = new PointF[] {
											point
										   };
			TransformPoints(dest,src,points,gfx);
			// The PointF converts implicitly to a DualPoint.
			return points[0];
		}

		/// <summary>
		/// Transforms an array of points from src to dest space.
		/// </summary>
		/// <param name="dest">The destination space.</param>
		/// <param name="src">The source space.</param>
		/// <param name="rect">The rectangles to transform.</param>
		/// <param name="gfx">The Graphics to use for the transformation.</param>
		/// <remarks>Makes transformations from <paramref name="src"/> to <paramref name="dest"/> space in <paramref name="gfx"/> of <paramref name="rect"/>.</remarks>
		public static void TransformRectangles(CoordinateSpace dest, CoordinateSpace src, DualRectangle[] rect, Graphics gfx) {
			// Each entry is replaced in place, so afterwards the caller's array holds the
			// transformed rectangles.
			for (int i = 0; i < rect.Length; i++)
				rect[i] = TransformRectangle(dest,src,rect[i],gfx);
		}
		/// <summary>
		/// Determines whether two points are within a double-click region.
		/// </summary>
		/// <param name="loc1">The first point.</param>
		/// <param name="loc2">The second point.</param>
		/// <returns>True if the points are within a double-click region, false otherwise.</returns>
		public static bool IsClickInDoubleRegion(PointF loc1, PointF loc2) {
			Size ds = SystemInformation.DoubleClickSize;
			// The box is centred on the first point. With a 4x4 double-click size and loc1 at
			// (10,10), it spans 8 to 12 on both axes.
			RectangleF rect = new RectangleF(loc1.X - ds.Width / 2.0f, loc1.Y - ds.Height / 2.0f, ds.Width, ds.Height);
			return ContainsPoint(rect,loc2);
		}
		/// <summary>
		/// Determines whether a point is within a rectangle.
		/// </summary>
		/// <param name="rectangle">The rectangle to test.</param>
		/// <param name="pointToCheck">The points to test.</param>
		/// <returns>True if <paramref name="rectangle"/> contains <paramref name="pointToCheck"/>, false otherwise.</returns>
		public static bool ContainsPoint(RectangleF rectangle, PointF pointToCheck) {
			// All four edges are inclusive, so a point exactly on the border counts as inside.
			// RectangleF.Contains differs here, since it excludes the right and bottom edges.
			return (pointToCheck.X >= rectangle.Left && pointToCheck.X <= rectangle.Right && pointToCheck.Y >= rectangle.Top && pointToCheck.Y <= rectangle.Bottom);
		}
		/// <summary>
		/// Gets the distance between two points.
		/// </summary>
		/// <param name="p1">The first point.</param>
		/// <param name="p2">The second point.</param>
		/// <returns>The distance between the two points.</returns>
		public static float CalculateDistance(PointF p1, PointF p2) {
			// The distance is computed in double and narrowed to float on return.
			return (float)(Math.Sqrt(Math.Pow(p1.X - p2.X,2) + Math.Pow(p1.Y - p2.Y,2)));
		}
		/// <summary>
		/// Returns the vector used to convert p1 to p2.
		/// </summary>
		/// <param name="p1">The first point.</param>
		/// <param name="p2">The second point.</param>
		/// <returns>The vector used to convert p1 to p2.</returns>
		public static SizeF GetOffset(PointF p1, PointF p2) {
			// The offset runs from p1 to p2, so OffsetPoint(p1, GetOffset(p1, p2)) returns p2.
			return new SizeF(p2.X - p1.X, p2.Y - p1.Y);
		}
		/// <summary>
		/// Returns a new point generated by translating <paramref name="p"/> according to <paramref name="s"/>.
		/// </summary>
		/// <param name="p">The point to translate.</param>
		/// <param name="s">The vector specifying the displacement.</param>
		/// <returns>The result of the translation.</returns>
		public static PointF OffsetPoint(PointF p, SizeF s) {
			return new PointF(p.X + s.Width, p.Y + s.Height);
		}
		/// <summary>
		/// Converts a value in points to a value in twips.
		/// </summary>
		/// <param name="point">The value in points.</param>
		/// <returns>The equivalent value in twips.</returns>
		public static float PointsToTwips(float point) {
			// 20 twips/1 point
			return point * 20;
		}
		/// <summary>
		/// Converts a value in twips to a value in points.
		/// </summary>
		/// <param name="twips">The value in twips.</param>
		/// <returns>The equivalent value in points.</returns>
		public static float TwipsToPoints(float twips) {
			// 20 twips/1 point
			return twips / 20;
		}

		#endregion
	}
}
