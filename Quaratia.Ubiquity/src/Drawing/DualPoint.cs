using System;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;

namespace Quaratia.Ubiquity.Drawing
{
	/// <summary>
	/// A point built on a PointF hidden frmwork, but implements int interface.
	/// </summary>
	public partial struct DualPoint
	{
		/// <summary>
		/// All state lives in a PointF. X, Y, equality, hashing and text all defer to it, so a
		/// DualPoint behaves exactly like its PointF.
		/// </summary>
		private PointF _InnerPoint;
		/// <summary>
		/// Constructs by deferring to a PointF constructor.
		/// </summary>
		/// <param name="p">A Point with which to construct this.</param>
		public DualPoint(Point p) : this((float)p.X, (float)p.Y) {}
		/// <summary>
		/// Whether or not this point is IsEmpty.
		/// </summary>
		public bool IsEmpty {
			// True only when both coordinates are zero.
			get { return _InnerPoint.IsEmpty; }
		}
		/// <summary>
		/// The x element of this point.
		/// </summary>
		public float X {
			get { return _InnerPoint.X; }
			set { _InnerPoint.X = value; }
		}
		/// <summary>
		/// The y element of this point.
		/// </summary>
		public float Y {
			get { return _InnerPoint.Y; }
			set { _InnerPoint.Y = value; }
		}
		/// <summary>
		/// Gets a DualPoint that is empty.
		/// </summary>
		public static DualPoint Empty {
			get {
				return (DualPoint)PointF.Empty;
			}
		}
		/// <summary>
		/// Gets a string representing this DualPoint.
		/// </summary>
		/// <returns>a string representing this DualPoint</returns>
		public override string ToString() {
			return _InnerPoint.ToString();
		}
		#region COnversion operators
		/// <summary>
		/// Converts this to a PointF.
		/// </summary>
		/// <param name="p">The PointF to convert.</param>
		public static implicit operator PointF(DualPoint p) {
			return p._InnerPoint;
		}
		/// <summary>
		/// Converts a PointF into a DualPoint.
		/// </summary>
		/// <param name="p">The PointF to convert.</param>
		public static implicit operator DualPoint(PointF p) {
			return new DualPoint(p.X,p.Y);
		}
		/// <summary>
		/// Converts this DualPoint into a Point explicitly.
		/// </summary>
		/// <param name="p">The DualPoint to convert.</param>
		public static explicit operator Point(DualPoint p) {
			// This floors rather than truncates, so negative values round down: (-0.5, 1.7)
			// becomes (-1, 1).
			return new Point((int)Math.Floor(p._InnerPoint.X),(int)Math.Floor(p._InnerPoint.Y));
		}
		/// <summary>
		/// Converts a Point to a DualPoint.  The conversion is not lossy.
		/// </summary>
		/// <param name="p">The Point to convert.</param>
		public static implicit operator DualPoint(Point p) {
			// The result is exact while each coordinate stays within ±16,777,216, the range in
			// which a float holds every whole number.
			return new DualPoint(p);
		}
		#endregion

		#region common Point operators
		/// <summary>
		/// Translates one point by another.
		/// </summary>
		/// <param name="p1">The point to translate.</param>
		/// <param name="p2">The point to translate by.</param>
		/// <returns>a Point translated by the second point.</returns>
		public static DualPoint operator+(DualPoint p1, DualPoint p2) {
			return new DualPoint(p1.X + p2.X, p1.Y + p2.Y);
		}
		/// <summary>
		/// Gets the vector difference of one point from another.
		/// </summary>
		/// <param name="p1">The point to get the difference from.</param>
		/// <param name="p2">The point to get the difference to.</param>
		/// <returns>the vector difference of the first point from the second.</returns>
		public static DualPoint operator-(DualPoint p1, DualPoint p2) {
			// The result is a displacement, not a position: (5,3) - (2,1) gives (3,2).
			return new DualPoint(p1.X - p2.X, p1.Y - p2.Y);
		}
		/// <summary>
		/// Whether or not this DualPoint Equals a supplied object.
		/// </summary>
		/// <param name="o">The object to compare to.</param>
		/// <returns>
		/// True if:
		/// <list type="bullet">
		/// <item><paramref name="o"/> is a DualPoint and</item>
		/// <item>the X and Y coordinates of the DualPoints are the same.</item>
		/// </list>
		/// False if o is not a DualPoint or the coordinates are not the same.</returns>
		public override bool Equals(object o) {
			try {
				// Unboxing a null or a boxed value of another type throws, and the catch turns
				// that into false.
				DualPoint p = (DualPoint)o;
				// Coordinates are compared exactly, with no tolerance for float rounding.
				return (_InnerPoint == p._InnerPoint);
			} catch {}
				return false;
		}
		/// <summary>
		/// Gets the hash code for this DualPoint.
		/// </summary>
		/// <returns>The hash code for this point.</returns>
		public override int GetHashCode() {
			// This agrees with == because both use the inner PointF.
			return _InnerPoint.GetHashCode();
		}
		/// <summary>
		/// Whether or not the supplied DualPoints are equal.
		/// </summary>
		/// <param name="p1">The DualPoint to compare.</param>
		/// <param name="p2">The DualPoint to compare.</param>
		/// <returns>True if the x and y coordinates are equal, false otherwise.</returns>
		public static bool operator==(DualPoint p1, DualPoint p2) {
			return (p1._InnerPoint == p2._InnerPoint);
		}
		/// <summary>
		/// Whether or not the supplied DualPoints are not equal.
		/// </summary>
		/// <param name="p1">The DualPoint to compare.</param>
		/// <param name="p2">The DualPoint to compare.</param>
		/// <returns>False if the x and y coordinates are equal, true otherwise.</returns>
		public static bool operator!=(DualPoint p1, DualPoint p2) {
			return (p1._InnerPoint != p2._InnerPoint);
		}
		#endregion
	}
}
