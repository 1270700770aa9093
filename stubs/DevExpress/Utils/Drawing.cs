// Stand-in for DevExpress.Utils.Drawing (graphics cache, object info arguments and the object
// painters for headers, borders, buttons and open/close buttons), written from the calls in the
// tree list (001), not from DevExpress's code. Painting is done with System.Drawing and ControlPaint.
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.Utils.Drawing {
	[Flags]
	public enum ObjectState { Normal = 0, Hot = 1, Pressed = 2, Disabled = 4, Selected = 8 }

	/// <summary>
	/// A Graphics with cached solid brushes and pens, freed by Dispose.
	/// </summary>
	public class GraphicsCache : IDisposable {
		Graphics graphics;
		Hashtable brushes = new Hashtable(), pens = new Hashtable();
		public GraphicsCache(Graphics g) { this.graphics = g; }
		public Graphics Graphics { get { return graphics; } }
		public Brush GetSolidBrush(Color color) {
			Brush b = (Brush)brushes[color];
			if(b == null) brushes[color] = b = new SolidBrush(color);
			return b;
		}
		public Pen GetPen(Color color) {
			Pen p = (Pen)pens[color];
			if(p == null) pens[color] = p = new Pen(color);
			return p;
		}
		public void Dispose() {
			foreach(Brush b in brushes.Values) b.Dispose();
			foreach(Pen p in pens.Values) p.Dispose();
			brushes.Clear();
			pens.Clear();
		}
	}

	public class GraphicsInfoArgs {
		GraphicsCache cache;
		public GraphicsInfoArgs() { }
		public GraphicsInfoArgs(GraphicsCache cache) { this.cache = cache; }
		public GraphicsCache Cache { get { return cache; } set { cache = value; } }
		public Graphics Graphics { get { return cache == null ? null : cache.Graphics; } }
	}

	public class ObjectInfoArgs : GraphicsInfoArgs {
		Rectangle bounds;
		ObjectState state;
		public ObjectInfoArgs() { }
		public ObjectInfoArgs(GraphicsCache cache, Rectangle bounds, ObjectState state) : base(cache) {
			this.bounds = bounds;
			this.state = state;
		}
		public Rectangle Bounds { get { return bounds; } set { bounds = value; } }
		public ObjectState State { get { return state; } set { state = value; } }
	}

	public class StyleObjectInfoArgs : ObjectInfoArgs {
		ViewStyle style;
		public StyleObjectInfoArgs() { }
		public StyleObjectInfoArgs(GraphicsCache cache, Rectangle bounds, ViewStyle style, ObjectState state) : base(cache, bounds, state) {
			this.style = style;
		}
		public ViewStyle Style { get { return style; } set { style = value; } }
		/// <summary>
		/// The style's back colour, or the control colour without a style.
		/// </summary>
		public Color BackColor { get { return style == null ? SystemColors.Control : style.BackColor; } }
	}

	/// <summary>
	/// An element drawn inside another (a sort glyph inside a header).
	/// </summary>
	public class DrawElementInfo {
		ObjectPainter elementPainter;
		ObjectInfoArgs elementInfo;
		public DrawElementInfo(ObjectPainter elementPainter, ObjectInfoArgs elementInfo) {
			this.elementPainter = elementPainter;
			this.elementInfo = elementInfo;
		}
		public ObjectPainter ElementPainter { get { return elementPainter; } }
		public ObjectInfoArgs ElementInfo { get { return elementInfo; } }
	}

	public class DrawElementInfoCollection : CollectionBase {
		public DrawElementInfo this[int index] { get { return (DrawElementInfo)List[index]; } }
		public int Add(DrawElementInfo info) { return List.Add(info); }
	}

	public class HeaderObjectInfoArgs : StyleObjectInfoArgs {
		string caption = "";
		Rectangle captionRect = Rectangle.Empty;
		DrawElementInfoCollection innerElements = new DrawElementInfoCollection();
		public HeaderObjectInfoArgs() { }
		public string Caption { get { return caption; } set { caption = value == null ? "" : value; } }
		/// <summary>
		/// Where the caption goes; empty means the client area of the header.
		/// </summary>
		public Rectangle CaptionRect { get { return captionRect; } set { captionRect = value; } }
		public DrawElementInfoCollection InnerElements { get { return innerElements; } }
	}

	public class BorderObjectInfoArgs : StyleObjectInfoArgs {
		ViewStyle borderStyle;
		public BorderObjectInfoArgs(GraphicsCache cache, Rectangle bounds, ViewStyle borderStyle, ViewStyle style, ObjectState state)
			: base(cache, bounds, style, state) {
			this.borderStyle = borderStyle;
		}
		/// <summary>
		/// The style that colours the border; without one the border is drawn in the system colours.
		/// </summary>
		public ViewStyle BorderStyle { get { return borderStyle; } }
	}

	public class OpenCloseButtonInfoArgs : StyleObjectInfoArgs {
		bool opened;
		public OpenCloseButtonInfoArgs(GraphicsCache cache, Rectangle bounds, bool opened, ViewStyle style, ObjectState state)
			: base(cache, bounds, style, state) {
			this.opened = opened;
		}
		public bool Opened { get { return opened; } set { opened = value; } }
	}

	/// <summary>
	/// Shades of an element's back colour, for 3D and flat edges.
	/// </summary>
	public class BBrushes {
		Color face;
		public BBrushes(ObjectInfoArgs e) {
			StyleObjectInfoArgs se = e as StyleObjectInfoArgs;
			face = se == null ? SystemColors.Control : se.BackColor;
		}
		public Brush Light { get { return new SolidBrush(ControlPaint.Light(face)); } }
		public Brush LightLight { get { return new SolidBrush(ControlPaint.LightLight(face)); } }
		public Brush Dark { get { return new SolidBrush(ControlPaint.Dark(face)); } }
		public Brush DarkDark { get { return new SolidBrush(ControlPaint.DarkDark(face)); } }
	}

	/// <summary>
	/// Draws one kind of element from its ObjectInfoArgs.
	/// </summary>
	public class ObjectPainter {
		public virtual void DrawObject(ObjectInfoArgs e) { }
		public virtual Rectangle GetObjectClientRectangle(ObjectInfoArgs e) { return e.Bounds; }
		protected static void FillBack(ObjectInfoArgs e, Rectangle r) {
			StyleObjectInfoArgs se = e as StyleObjectInfoArgs;
			Brush b = se != null && se.Style != null ? se.Style.BackBrush : SystemBrushes.Control;
			e.Graphics.FillRectangle(b, r);
		}
	}

	/// <summary>
	/// A one-pixel border around the element.
	/// </summary>
	public class BorderPainter : ObjectPainter {
		public override void DrawObject(ObjectInfoArgs e) {
			BorderObjectInfoArgs be = e as BorderObjectInfoArgs;
			Color c = be != null && be.BorderStyle != null ? be.BorderStyle.ForeColor : SystemColors.ControlDark;
			Rectangle r = e.Bounds;
			e.Graphics.DrawRectangle(e.Cache.GetPen(c), r.X, r.Y, r.Width - 1, r.Height - 1);
		}
		public override Rectangle GetObjectClientRectangle(ObjectInfoArgs e) {
			return Rectangle.Inflate(e.Bounds, -1, -1);
		}
	}

	/// <summary>
	/// A raised 3D border, sunken while pressed.
	/// </summary>
	public class Border3DPainter : BorderPainter {
		public override void DrawObject(ObjectInfoArgs e) {
			ControlPaint.DrawBorder3D(e.Graphics, e.Bounds, (e.State & ObjectState.Pressed) != 0 ? Border3DStyle.SunkenOuter : Border3DStyle.RaisedInner);
		}
	}

	/// <summary>
	/// A flat button: the face and a one-pixel edge, light at top-left and dark at bottom-right
	/// (swapped while pressed).
	/// </summary>
	public class FlatButtonObjectPainter : ObjectPainter {
		public override void DrawObject(ObjectInfoArgs e) {
			FillBack(e, e.Bounds);
			BBrushes br = new BBrushes(e);
			if((e.State & ObjectState.Pressed) != 0) DrawFlatBounds(e, e.Bounds, br.Dark, br.LightLight);
			else DrawFlatBounds(e, e.Bounds, br.LightLight, br.Dark);
		}
		public override Rectangle GetObjectClientRectangle(ObjectInfoArgs e) {
			return Rectangle.Inflate(e.Bounds, -1, -1);
		}
		public static void DrawFlatBounds(ObjectInfoArgs e, Rectangle r, Brush topLeft, Brush bottomRight) {
			Graphics g = e.Graphics;
			g.FillRectangle(topLeft, r.X, r.Y, r.Width, 1);
			g.FillRectangle(topLeft, r.X, r.Y, 1, r.Height);
			g.FillRectangle(bottomRight, r.X, r.Bottom - 1, r.Width, 1);
			g.FillRectangle(bottomRight, r.Right - 1, r.Y, 1, r.Height);
		}
	}

	/// <summary>
	/// A column header: the face, a 3D edge (sunken while pressed, lighter while hot), the inner
	/// elements and the caption.
	/// </summary>
	public class HeaderObjectPainter : ObjectPainter {
		public override void DrawObject(ObjectInfoArgs e) {
			HeaderObjectInfoArgs he = e as HeaderObjectInfoArgs;
			Rectangle r = e.Bounds;
			if(r.Width <= 0 || r.Height <= 0) return;
			Color face = he == null ? SystemColors.Control : he.BackColor;
			if((e.State & ObjectState.Hot) != 0 && (e.State & ObjectState.Pressed) == 0) face = ControlPaint.Light(face);
			e.Graphics.FillRectangle(e.Cache.GetSolidBrush(face), r);
			ControlPaint.DrawBorder3D(e.Graphics, r, (e.State & ObjectState.Pressed) != 0 ? Border3DStyle.SunkenOuter : Border3DStyle.RaisedInner);
			if(he == null) return;
			foreach(DrawElementInfo inner in he.InnerElements) {
				inner.ElementInfo.Cache = e.Cache;
				inner.ElementPainter.DrawObject(inner.ElementInfo);
			}
			if(he.Style == null || he.Caption.Length == 0) return;
			Rectangle cr = he.CaptionRect.IsEmpty ? GetObjectClientRectangle(e) : he.CaptionRect;
			if((e.State & ObjectState.Pressed) != 0) cr.Offset(1, 1);
			e.Graphics.DrawString(he.Caption, he.Style.Font, he.Style.ForeBrush, cr, he.Style.StrFormat);
		}
		public override Rectangle GetObjectClientRectangle(ObjectInfoArgs e) {
			return Rectangle.Inflate(e.Bounds, -3, -2);
		}
	}

	/// <summary>
	/// The plus/minus box of a tree node.
	/// </summary>
	public class OpenCloseButtonObjectPainter : ObjectPainter {
		public override void DrawObject(ObjectInfoArgs e) {
			OpenCloseButtonInfoArgs oe = e as OpenCloseButtonInfoArgs;
			int size = Math.Min(9, Math.Min(e.Bounds.Width, e.Bounds.Height));
			if(size < 5) return;
			Rectangle r = new Rectangle(e.Bounds.X + (e.Bounds.Width - size) / 2, e.Bounds.Y + (e.Bounds.Height - size) / 2, size - 1, size - 1);
			Color fore = oe != null && oe.Style != null ? oe.Style.ForeColor : SystemColors.WindowText;
			e.Graphics.FillRectangle(SystemBrushes.Window, r);
			e.Graphics.DrawRectangle(e.Cache.GetPen(SystemColors.ControlDark), r);
			Pen p = e.Cache.GetPen(fore);
			int my = r.Y + r.Height / 2, mx = r.X + r.Width / 2;
			e.Graphics.DrawLine(p, r.X + 2, my, r.Right - 2, my);
			if(oe == null || !oe.Opened) e.Graphics.DrawLine(p, mx, r.Y + 2, mx, r.Bottom - 2);
		}
	}
}

namespace DevExpress.Utils.Drawing.Helpers {
	// The tree list's painters import this namespace; nothing in it is called.
	internal class NamespaceHolder { }
}
