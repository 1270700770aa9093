/*
 * Converts between Windows Forms HorizontalAlignment and System.Drawing StringAlignment in both
 * directions, mapping Left to Near, Right to Far and Center to Center.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

namespace Quaratia.Ubiquity.Drawing {
	public class AlignmentFunctions {
		/// <summary>
		/// A private constructor keeps the class from being instantiated, so callers use its static
		/// methods.
		/// </summary>
		private AlignmentFunctions() {
		}

		public static StringAlignment GetStringAlignment(HorizontalAlignment h) {
			switch (h) {
				case HorizontalAlignment.Left:
					return StringAlignment.Near;
				case HorizontalAlignment.Right:
					return StringAlignment.Far;
				case HorizontalAlignment.Center:
					return StringAlignment.Center;
				// Reached only when h holds an undefined value, such as an integer cast to the
				// enum.
				default:
					throw new InvalidOperationException("never will get here");
			}
		}

		public static HorizontalAlignment GetHorizontalAlignment(StringAlignment a) {
			switch (a) {
				case StringAlignment.Center:
					return HorizontalAlignment.Center;
				case StringAlignment.Near:
					return HorizontalAlignment.Left;
				case StringAlignment.Far:
					return HorizontalAlignment.Right;
				default:
					throw new InvalidOperationException("We will never get here");
			}
		}
	}
}
