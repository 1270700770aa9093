// Stand-in for DevExpress.XtraEditors.Drawing (the painters that draw an in-place editor in a cell
// and the items of a list box), written from the calls in the tree list (001), not from
// DevExpress's code.
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Drawing;
using DevExpress.Utils.Paint;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraEditors.ViewInfo;

namespace DevExpress.XtraEditors.Drawing {
	public class ControlGraphicsInfoArgs : GraphicsInfoArgs {
		object viewInfo;
		Rectangle bounds;
		public ControlGraphicsInfoArgs(object viewInfo, GraphicsCache cache, Rectangle bounds) : base(cache) {
			this.viewInfo = viewInfo;
			this.bounds = bounds;
		}
		public object ViewInfo { get { return viewInfo; } }
		public Rectangle Bounds { get { return bounds; } }
	}

	public class BaseControlPainter {
		public virtual void Draw(ControlGraphicsInfoArgs info) { }
	}

	/// <summary>
	/// Draws an editor in a cell, its background and display text, from its BaseEditViewInfo.
	/// </summary>
	public class BaseEditPainter : BaseControlPainter {
		public override void Draw(ControlGraphicsInfoArgs info) {
			BaseEditViewInfo vi = (BaseEditViewInfo)info.ViewInfo;
			Graphics g = info.Graphics;
			XPaint.Graphics.FillRectangle(g, vi.Style.BackBrush, vi.Bounds);
			DrawContent(info, vi);
		}
		protected virtual void DrawContent(ControlGraphicsInfoArgs info, BaseEditViewInfo vi) {
			XPaint.Graphics.DrawString(info.Graphics, vi.DisplayText, vi.Style.Font, vi.Style.ForeBrush, vi.ContentRect, vi.TextFormat);
		}
	}

	/// <summary>
	/// Adds the editor buttons, drawn flat with their glyphs; the one under the mouse is raised.
	/// </summary>
	public class ButtonEditPainter : BaseEditPainter {
		protected override void DrawContent(ControlGraphicsInfoArgs info, BaseEditViewInfo vi) {
			base.DrawContent(info, vi);
			ButtonEditViewInfo bvi = vi as ButtonEditViewInfo;
			if(bvi == null) return;
			Graphics g = info.Graphics;
			StringFormat sf = new StringFormat();
			sf.Alignment = sf.LineAlignment = StringAlignment.Center;
			for(int i = 0; i < bvi.ButtonRects.Count; i++) {
				Rectangle r = (Rectangle)bvi.ButtonRects[i];
				g.FillRectangle(SystemBrushes.Control, r);
				if(r.Contains(vi.MousePosition)) ControlPaint.DrawBorder3D(g, r, Border3DStyle.RaisedInner);
				else g.DrawRectangle(SystemPens.ControlDark, r.X, r.Y, r.Width - 1, r.Height - 1);
				using(Font f = new Font(vi.Style.Font.FontFamily, Math.Max(5f, r.Height / 2.5f), GraphicsUnit.Pixel))
					g.DrawString(bvi.Item.Buttons[i].Glyph, f, SystemBrushes.ControlText, r, sf);
			}
		}
	}

	/// <summary>
	/// Draws each visible item of a list box through DrawItemCore.
	/// </summary>
	public class BasePainterListBox : BaseControlPainter {
		public void DrawItem(ControlGraphicsInfoArgs info, BaseListBoxViewInfo.ItemInfo itemInfo, ListBoxDrawItemEventArgs e) {
			DrawItemCore(info, itemInfo, e);
		}
		protected virtual void DrawItemCore(ControlGraphicsInfoArgs info, BaseListBoxViewInfo.ItemInfo itemInfo, ListBoxDrawItemEventArgs e) {
			e.DrawBackground();
			if(e.Index < 0) return;
			using(Brush b = new SolidBrush(e.ForeColor))
				e.Graphics.DrawString(itemInfo.Item == null ? "" : itemInfo.Item.ToString(), e.Font, b, e.Bounds);
		}
	}
}
