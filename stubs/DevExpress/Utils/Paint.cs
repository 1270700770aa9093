// Stand-in for DevExpress.Utils.Paint (the shared painter that fills, outlines and writes text),
// written from the calls in the tree list (001), not from DevExpress's code.
using System.Drawing;

namespace DevExpress.Utils.Paint {
	/// <summary>
	/// Fills, rectangles and text drawn through one swappable painter (XPaint.Graphics), so that
	/// printing can put its own painter in place.
	/// </summary>
	public class XPaint {
		static XPaint graphics = new XPaint();
		public static XPaint Graphics {
			get { return graphics; }
			set { graphics = value; }
		}
		public virtual void BeginPaint(System.Drawing.Graphics g) { }
		public virtual void EndPaint(System.Drawing.Graphics g) { }
		public virtual void DrawRectangle(System.Drawing.Graphics g, Pen pen, Rectangle r) {
			g.DrawRectangle(pen, r.X, r.Y, r.Width - 1, r.Height - 1);
		}
		public virtual void FillRectangle(System.Drawing.Graphics g, Brush brush, Rectangle r) {
			if(r.Width <= 0 || r.Height <= 0) return;
			g.FillRectangle(brush, r);
		}
		public virtual void DrawString(System.Drawing.Graphics g, string s, Font font, Brush brush, Rectangle r, StringFormat format) {
			if(s == null || r.Width <= 0 || r.Height <= 0) return;
			g.DrawString(s, font, brush, r, format);
		}
	}

	/// <summary>
	/// The painter used while printing: text is laid out without grid fitting, so it measures the
	/// same at printer resolution.
	/// </summary>
	public class XPrintPaint : XPaint {
		public override void DrawString(System.Drawing.Graphics g, string s, Font font, Brush brush, Rectangle r, StringFormat format) {
			System.Drawing.Text.TextRenderingHint old = g.TextRenderingHint;
			g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
			try {
				base.DrawString(g, s, font, brush, r, format);
			}
			finally {
				g.TextRenderingHint = old;
			}
		}
	}
}
