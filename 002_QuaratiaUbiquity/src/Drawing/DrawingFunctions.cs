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
		/// Maps points between the world, page and device spaces of gfx from its world transform,
		/// page unit and page scale; libgdiplus (Mono) leaves the device space unimplemented.
		/// </summary>
		public static void TransformPoints(CoordinateSpace dest, CoordinateSpace src, PointF[] points, Graphics gfx) {
			Matrix m = ToDevice(src, gfx);
			Matrix back = ToDevice(dest, gfx);
			back.Invert();
			m.Multiply(back, MatrixOrder.Append);
			m.TransformPoints(points);
		}

		private static Matrix ToDevice(CoordinateSpace space, Graphics gfx) {
			Matrix m = (space == CoordinateSpace.World) ? gfx.Transform : new Matrix();
			if (space == CoordinateSpace.Device)
				return m;
			float perUnit;
			switch (gfx.PageUnit) {
				case GraphicsUnit.Inch: perUnit = 1f; break;
				case GraphicsUnit.Point: perUnit = 1f / 72; break;
				case GraphicsUnit.Document: perUnit = 1f / 300; break;
				case GraphicsUnit.Millimeter: perUnit = 1f / 25.4f; break;
				default: perUnit = 0; break;
			}
			// Display, Pixel and World page units are device pixels on the screen.
			float sx = (perUnit == 0 ? 1 : perUnit * gfx.DpiX) * gfx.PageScale;
			float sy = (perUnit == 0 ? 1 : perUnit * gfx.DpiY) * gfx.PageScale;
			m.Scale(sx, sy, MatrixOrder.Append);
			return m;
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
