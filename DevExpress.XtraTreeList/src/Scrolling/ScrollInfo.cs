/*
 * Creates the horizontal and vertical scroll bars as hidden children of the owner, then exposes
 * visibility, range and position through clamping properties. Set visibility before assigning
 * ClientRect, because that setter sizes each bar from the current Visible flags. A hidden bar gets
 * zero thickness, and the other bar spans the whole edge.
 */
using System.Windows.Forms;
namespace DevExpress.XtraTreeList.Scrolling {
	internal delegate void ScrollInfoChangedHandler();
}
namespace DevExpress.XtraTreeList.Scrolling {
	using System;
	using System.Drawing;
	/// <summary>
	/// The two scroll bars of the tree list, placed along the right and bottom edges of the
	/// rectangle given as ClientRect.
	/// </summary>
	internal class ScrollInfo {
		HScrollBar hScroll;
		VScrollBar vScroll;
		Rectangle clientRect;
		public ScrollInfo(Control owner) {
			hScroll = new HScrollBar();
			vScroll = new VScrollBar();
			hScroll.Visible = vScroll.Visible = false;
			hScroll.Minimum = vScroll.Minimum = 0;
			owner.Controls.Add(hScroll);
			owner.Controls.Add(vScroll);
		}
		public HScrollBar HScroll { get { return hScroll; } }
		public VScrollBar VScroll { get { return vScroll; } }
		public bool HScrollVisible {
			get { return hScroll.Visible; }
			set { hScroll.Visible = value; }
		}
		public bool VScrollVisible {
			get { return vScroll.Visible; }
			set { vScroll.Visible = value; }
		}
		public int HScrollRange {
			get { return hScroll.Maximum; }
			// A negative range becomes zero, so Maximum stays at or above the zero Minimum.
			set { hScroll.Maximum = Math.Max(0, value); }
		}
		public int VScrollRange {
			get { return vScroll.Maximum; }
			set { vScroll.Maximum = Math.Max(0, value); }
		}
		public int HScrollPos {
			get { return hScroll.Value; }
			// Clamps first because ScrollBar.Value throws outside Minimum..Maximum. For example,
			// with Maximum 100, a value of 150 stores 100.
			set { hScroll.Value = Math.Max(hScroll.Minimum, Math.Min(value, hScroll.Maximum)); }
		}
		public int VScrollPos {
			get { return vScroll.Value; }
			set { vScroll.Value = Math.Max(vScroll.Minimum, Math.Min(value, vScroll.Maximum)); }
		}
		public static int HScrollHeight { get { return SystemInformation.HorizontalScrollBarHeight; } }
		public static int VScrollWidth { get { return SystemInformation.VerticalScrollBarWidth; } }
		/// <summary>
		/// Keeps the position at most the largest one a user can reach, Maximum minus
		/// LargeChange plus one.
		/// </summary>
		public void CheckHScroll() {
			// Example: Maximum 100 and LargeChange 20 give 81, so Value 90 drops to 81. Math.Max
			// keeps the limit at zero when LargeChange exceeds Maximum.
			int max = Math.Max(0, hScroll.Maximum - hScroll.LargeChange + 1);
			if(hScroll.Value > max) hScroll.Value = max;
		}
		public Rectangle ClientRect {
			get { return clientRect; }
			set {
				clientRect = value;
				// An empty rectangle is stored, but the bars keep their previous bounds.
				if(value.IsEmpty) return;
				int hh = HScrollVisible ? HScrollHeight : 0;
				int vw = VScrollVisible ? VScrollWidth : 0;
				// Example: a client of 0,0,200x100 with both bars visible and 17-pixel system
				// sizes gives the vertical bar 183,0,17x83 and the horizontal bar 0,83,183x17,
				// leaving the corner square uncovered.
				vScroll.Bounds = new Rectangle(value.Right - vw, value.Top, vw, value.Height - hh);
				hScroll.Bounds = new Rectangle(value.Left, value.Bottom - hh, value.Width - vw, hh);
			}
		}
	}
}
