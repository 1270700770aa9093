using System;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;

namespace Quaratia.Ubiquity.Drawing
{
	/// <summary>
	/// A RectangleF implementation that implements an integer interface.
	/// </summary>
	public partial struct DualRectangle
	{
		/// <summary>
		/// The rectangle is stored as a location and a size rather than as edges. Right and Bottom
		/// are derived from them on each read.
		/// </summary>
		private DualPoint _InnerLocation;
		private DualSize _InnerSize;
		/// <summary>
		/// Constructs and sets this class by passing arguments to a Rectangle constructor.
		/// </summary>
		/// <param name="loc">The location of this rectangle.</param>
		/// <param name="size">The size of this rectangle.</param>
		public DualRectangle(PointF loc, SizeF size) {
			_InnerLocation = (DualPoint)loc;
			_InnerSize = (DualSize)size;
		}
		/// <summary>
		/// The location of this rectangle.
		/// </summary>
		public DualPoint Location {
			get { return _InnerLocation; }
			set { _InnerLocation = value; }
		}
		/// <summary>
		/// The size of this rectangle.
		/// </summary>
		public DualSize Size {
			get { return _InnerSize; }
			set { _InnerSize = value; }
		}

		/// <summary>
		/// The x element of this rectangle.
		/// </summary>
		public float X {
			get { return _InnerLocation.X; }
			set { _InnerLocation.X = value; }
		}
		/// <summary>
		/// The y element of this rectangle.
		/// </summary>
		public float Y {
			get { return _InnerLocation.Y; }
			set { _InnerLocation.Y = value; }
		}
		/// <summary>
		/// The width of this rectangle.
		/// </summary>
		public float Width {
			get { return _InnerSize.Width; }
			set { _InnerSize.Width = value; }
		}
		/// <summary>
		/// The height of this rectangle.
		/// </summary>
		public float Height {
			get { return _InnerSize.Height; }
			set { _InnerSize.Height = value; }
		}
		/// <summary>
		/// The left (same as X) of this rectangle.
		/// </summary>
		public float Left {
			get { return X; }
			// Setting Left moves the whole rectangle and keeps Width, so the right edge moves too.
			set { X = value; }
		}
		/// <summary>
		/// The right of this rectangle.
		/// </summary>
		public float Right {
			get { return X + Width; }
			// Setting Right keeps X and changes Width: with X=2, setting Right to 10 gives Width
			// 8. Set Left before Right, because a later Left moves the right edge again.
			set { Width = value - X; }
		}
		/// <summary>
		/// The top (same as Y) of this rectangle.
		/// </summary>
		public float Top {
			get { return Y; }
			set { Y = value; }
		}
		/// <summary>
		/// The bottom of this rectangle.
		/// </summary>
		public float Bottom {
			get { return Y + Height; }
			// As with Right, setting Bottom resizes the rectangle. A value below Y yields a
			// negative Height.
			set { Height = value - Y; }
		}
		/// <summary>
		/// Offsets this Rectangle Location by the sums of the supplied values.
		/// </summary>
		/// <param name="x">Delta to add to the X value.</param>
		/// <param name="y">Delta to add to the Y value.</param>
		public void Offset(float x, float y) {
			// Only the location moves; the size is unchanged.
			_InnerLocation += new DualPoint(x, y);
		}

		/// <summary>
		/// Gets an empty DualRectangle.
		/// </summary>
		public static DualRectangle Empty {
			get { return new DualRectangle (PointF.Empty,SizeF.Empty); }
		}
		/// <summary>
		/// Gets a string representing this DualRectangle.
		/// </summary>
		/// <returns>a string representing this DualRectangle.</returns>
		public override string ToString() {
			return new RectangleF(_InnerLocation,_InnerSize).ToString();
		}
		#region Conversion operators
		/// <summary>
		/// Converts a DualRectangle into a RectangleF.
		/// </summary>
		/// <param name="r">The DualRectangle to convert.</param>
		public static implicit operator RectangleF(DualRectangle r) {
			return new RectangleF(r._InnerLocation,r._InnerSize);
		}
		/// <summary>
		/// Converts a RectangleF into a DualRectangle.
		/// </summary>
		/// <param name="r">The RectangleF to convert.</param>
		public static implicit operator DualRectangle(RectangleF r) {
			return new DualRectangle(r.X,r.Y,r.Width,r.Height);
		}
		/// <summary>
		/// Converts a DualRectangle into a Rectangle in a lossy fashion.
		/// </summary>
		/// <param name="r">The DualRectangle to convert.</param>
		public static implicit operator Rectangle(DualRectangle r) {
			// convert the dual to a regular rectangle; do this lossely
			Point p = new Point((int)Math.Floor(r.X),(int)Math.Floor(r.Y));
			// ceiling width and height...
			return new Rectangle(p,new Size((int)Math.Ceiling(r.Right)-p.X, (int)Math.Ceiling(r.Bottom)-p.Y));
		}
		/// <summary>
		/// Converts a Rectangle into a DualRectangle in a way that is not lossy.
		/// </summary>
		/// <param name="r">The Rectangle to convert.</param>
		public static implicit operator DualRectangle(Rectangle r) {
			// The result is exact while coordinates and sizes stay within ±16,777,216, the range
			// in which a float holds every whole number.
			return new DualRectangle(r.X,r.Y,r.Width,r.Height);
		}
		#endregion

		#region Rectangle Comparision methods

		/// <summary>
		/// Gets whether or not this object Equals a supplied object.
		/// </summary>
		/// <param name="o">The object to compare.</param>
		/// <returns>
		/// True if:
		/// <list type="bullet">
		/// <item><paramref name="o"/> is a DualRectangle and</item>
		/// <item>the locations and sizes are equal.</item>
		/// </list>
		/// False if o is not a DualRectangle or the locations and sizes are not equal.</returns>
		public override bool Equals(object o) {
			try {
				// A null or an object of another type fails to unbox, and the catch returns false.
				DualRectangle p = (DualRectangle)o;
				return (this == p);
			} catch {}
				return false;
		}
		/// <summary>
		/// Gets the hash code for this DualRectangle.
		/// </summary>
		/// <returns>The hash code for this DualRectangle.</returns>
		public override int GetHashCode() {
			// This is consistent with == because both compare the same four floats exactly.
			return new RectangleF(_InnerLocation,_InnerSize).GetHashCode();
		}
		/// <summary>
		/// Gets whether or not the supplied DualRectangles are equal.
		/// </summary>
		/// <param name="r1">The DualRectangle to compare.</param>
		/// <param name="r2">The DualRectangle to compare.</param>
		/// <returns>True if the x, y, width, and height are equal.</returns>
		public static bool operator==(DualRectangle r1, DualRectangle r2) {
			// Location and size are compared as exact floats, with no tolerance.
			return (r1._InnerLocation == r2._InnerLocation &&
					r1._InnerSize == r2._InnerSize);
		}
		/// <summary>
		/// Gets whether or not the supplied DualRectangles are not equal.
		/// </summary>
		/// <param name="r1">The DualRectangle to compare.</param>
		/// <param name="r2">The DualRectangle to compare.</param>
		/// <returns>False if the x, y, width, and height are equal.</returns>
		public static bool operator!=(DualRectangle r1, DualRectangle r2) {
			return (r1._InnerLocation != r2._InnerLocation ||
					r1._InnerSize != r2._InnerSize);
		}
		#endregion

	}
}
