// Stand-in for the DevExpress.XtraEditors list box (ListBoxControl), written from the calls in the
// tree list's customization list (001), not from DevExpress's code. It is a Windows Forms owner-drawn
// list box whose items are drawn by a replaceable painter.
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils.Drawing;
using DevExpress.XtraEditors.Drawing;
using DevExpress.XtraEditors.ViewInfo;

namespace DevExpress.XtraEditors {
	public class ListBoxDrawItemEventArgs : DrawItemEventArgs {
		public ListBoxDrawItemEventArgs(DrawItemEventArgs e) : base(e.Graphics, e.Font, e.Bounds, e.Index, e.State, e.ForeColor, e.BackColor) { }
	}

	public class ListBoxControl : ListBox {
		BaseControlPainter painter;
		BaseListBoxViewInfo viewInfo = new BaseListBoxViewInfo();
		public ListBoxControl() {
			DrawMode = DrawMode.OwnerDrawFixed;
			IntegralHeight = false;
		}
		protected virtual BaseControlPainter CreatePainter() { return new BasePainterListBox(); }
		protected BaseControlPainter Painter {
			get {
				if(painter == null) painter = CreatePainter();
				return painter;
			}
		}
		public BaseListBoxViewInfo ViewInfo {
			get {
				viewInfo.CalcViewInfo(this);
				return viewInfo;
			}
		}
		protected override void OnDrawItem(DrawItemEventArgs e) {
			BasePainterListBox p = Painter as BasePainterListBox;
			if(p == null || e.Index < 0 || e.Index >= Items.Count) return;
			using(GraphicsCache cache = new GraphicsCache(e.Graphics)) {
				p.DrawItem(new ControlGraphicsInfoArgs(ViewInfo, cache, ClientRectangle),
					new BaseListBoxViewInfo.ItemInfo(e.Bounds, e.Index, Items[e.Index]), new ListBoxDrawItemEventArgs(e));
			}
		}
	}
}
