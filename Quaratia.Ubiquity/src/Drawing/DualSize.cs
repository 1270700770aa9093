using System;
using System.Drawing;

namespace Quaratia.Ubiquity.Drawing
{
	/// <summary>
	/// A SizeF implementation built on a PointF.
	/// </summary>
	public partial struct DualSize
	{
		/// <summary>
		/// A SizeF carries all the state. Equality, hashing and text all defer to it.
		/// </summary>
		private SizeF _InnerSize;
		/// <summary>
		/// Constructs by deferring to the SizeF constructor.
		/// </summary>
		/// <param name="s">The Size to construct with.</param>
		public DualSize(Size s) : this((float)s.Width, (float)s.Height) {}

		#region Members

		/// <summary>
		/// Gets the height of this point.
		/// </summary>
		public float Height {
			get { return _InnerSize.Height; }
			set { _InnerSize.Height = value; }
		}
		/// <summary>
		/// Gets the width of this point.
		/// </summary>
		public float Width {
			get { return _InnerSize.Width; }
			set { _InnerSize.Width = value; }
		}
		/// <summary>
		/// Gets whether or not this size IsEmpty.
		/// </summary>
		public bool IsEmpty {
			// True only when width and height are both zero.
			get { return _InnerSize.IsEmpty; }
		}
		/// <summary>
		/// Gets a DualSize that is empty.
		/// </summary>
		public static DualSize Empty {
			get {
				return (DualSize)SizeF.Empty;
			}
		}
		/// <summary>
		/// Gets a string representing this DualSize.
		/// </summary>
		/// <returns>a string representing this DualSize.</returns>
		public override string ToString() {
			return _InnerSize.ToString();
		}
		#endregion
		#region COnversion operators
		/// <summary>
		/// Converts this to a SizeF.
		/// </summary>
		/// <param name="p">The SizeF to convert.</param>
		public static implicit operator SizeF(DualSize p) {
			return p._InnerSize;
		}
		/// <summary>
		/// Converts a SizeF into a DualSize.
		/// </summary>
		/// <param name="s">The SizeF to convert.</param>
		public static implicit operator DualSize(SizeF s) {
			return new DualSize(s.Width,s.Height);
		}
		/// <summary>
		/// Converts this DualSize into a Size explicitly.
		/// </summary>
		/// <param name="s">The DualSize to convert.</param>
		public static explicit operator Size(DualSize s) {
			// Ceiling rounds up, so a fractional size never shrinks: (2.1, 3.0) becomes (3, 3).
			// Negative values round toward zero, so -1.5 becomes -1. DualPoint rounds down
			// instead.
			return new Size((int)Math.Ceiling(s.Width),(int)Math.Ceiling(s.Height));
		}
		/// <summary>
		/// Converts a Size to a DualSize.  The conversion is not lossy.
		/// </summary>
		/// <param name="s">The Size to convert.</param>
		public static implicit operator DualSize(Size s) {
			// The result is exact while both dimensions stay within ±16,777,216.
			return new DualSize(s);
		}
		#endregion

		#region common Point operators
		/// <summary>
		/// Translates one size by another.
		/// </summary>
		/// <param name="p1">The size to translate.</param>
		/// <param name="p2">The size to translate by.</param>
		/// <returns>a Size translated by the second size.</returns>
		public static DualSize operator+(DualSize p1, DualSize p2) {
			return new DualSize(p1.Width + p2.Width, p1.Height + p2.Height);
		}
		/// <summary>
		/// Gets the vector difference of one size from another.
		/// </summary>
		/// <param name="p1">The size to get the difference from.</param>
		/// <param name="p2">The size to get the difference to.</param>
		/// <returns>the vector difference of the first size from the second.</returns>
		public static DualSize operator-(DualSize p1, DualSize p2) {
			// Differences can be negative; nothing clamps the result.
			return new DualSize(p1.Width - p2.Width, p1.Height - p2.Height);
		}
		/// <summary>
		/// Gets the hash code for this DualSize.
		/// </summary>
		/// <returns>The hash code for this size.</returns>
		public override int GetHashCode() {
			// This agrees with == because both use the inner SizeF.
			return _InnerSize.GetHashCode();
		}
		/// <summary>
		/// Whether or not this DualSize Equals a supplied object.
		/// </summary>
		/// <param name="o">The object to compare to.</param>
		/// <returns>
		/// True if:
		/// <list type="bullet">
		/// <item><paramref name="o"/> is a DualSize and</item>
		/// <item>the true parameters of the argument and this point are the same.</item>
		/// </list>
		/// False if o is not a DualSize or the coordinates are not the same.</returns>
		public override bool Equals(object o) {
			try {
				// A null or a boxed value of another type fails to unbox, and the catch returns
				// false.
				DualSize p = (DualSize)o;
				return (_InnerSize == p._InnerSize);
			} catch {}
				return false;
		}
		/// <summary>
		/// Whether or not the supplied DualSizes are equal.
		/// </summary>
		/// <param name="s1">The DualSize to compare.</param>
		/// <param name="s2">The DualSize to compare.</param>
		/// <returns>True if the true parameters are equal, false otherwise.</returns>
		public static bool operator==(DualSize s1, DualSize s2) {
			// Sizes are compared exactly, with no tolerance for float rounding.
			return (s1._InnerSize == s2._InnerSize);
		}
		/// <summary>
		/// Whether or not the supplied DualSizes are not equal.
		/// </summary>
		/// <param name="s1">The DualSize to compare.</param>
		/// <param name="s2">The DualSize to compare.</param>
		/// <returns>False if the true parameters are equal, true otherwise.</returns>
		public static bool operator!=(DualSize s1, DualSize s2) {
			return (s1._InnerSize != s2._InnerSize);
		}
		#endregion
	}
}
