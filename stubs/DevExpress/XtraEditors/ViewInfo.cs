// Stand-in for DevExpress.XtraEditors.ViewInfo (where an in-place editor's text and buttons lie
// inside a cell, and what is under the mouse), written from the calls in the tree list (001), not
// from DevExpress's code.
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Drawing;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors.ViewInfo {
	public enum EditHitTest { None, Text, Button }

	public class EditHitInfo {
		EditHitTest hitTest;
		public EditHitInfo(EditHitTest hitTest) {
			this.hitTest = hitTest;
		}
		public EditHitTest HitTest { get { return hitTest; } }
	}

	/// <summary>
	/// An editor whose height follows its content at a given width.
	/// </summary>
	public interface IHeightAdaptable {
		int CalcHeight(GraphicsCache cache, int width);
	}

	/// <summary>
	/// The layout of one editor drawn in a cell: its value, style, bounds and the text area.
	/// </summary>
	public class BaseEditViewInfo {
		RepositoryItem item;
		object editValue;
		ViewStyle style = new ViewStyle();
		Rectangle bounds, contentRect;
		Point mousePosition = new Point(-1, -1);

		public BaseEditViewInfo(RepositoryItem item) { this.item = item; }
		public RepositoryItem Item { get { return item; } }
		public object EditValue { get { return editValue; } set { editValue = value; } }
		public ViewStyle Style { get { return style; } set { style = value == null ? new ViewStyle() : value; } }
		public Rectangle Bounds { get { return bounds; } }
		public Rectangle ContentRect { get { return contentRect; } protected set { contentRect = value; } }
		public Point MousePosition { get { return mousePosition; } }
		public virtual string DisplayText { get { return item.GetDisplayText(editValue); } }
		/// <summary>
		/// How the text is laid out: by the style, on one line.
		/// </summary>
		public virtual StringFormat TextFormat { get { return style.StrFormat; } }

		/// <summary>
		/// A cell editor is drawn without its border, so the text takes the whole bounds.
		/// </summary>
		public virtual void CalcViewInfo(Graphics g, MouseButtons buttons, Point mousePosition, Rectangle bounds) {
			this.bounds = bounds;
			this.mousePosition = mousePosition;
			contentRect = bounds;
		}
		public virtual EditHitInfo CalcHitInfo(Point p) {
			if(contentRect.Contains(p)) return new EditHitInfo(EditHitTest.Text);
			return new EditHitInfo(EditHitTest.None);
		}
	}

	/// <summary>
	/// The buttons stand at the right end, each as wide as the cell is high (at most 17).
	/// </summary>
	public class ButtonEditViewInfo : BaseEditViewInfo {
		ArrayList buttonRects = new ArrayList();
		public ButtonEditViewInfo(RepositoryItemButtonEdit item) : base(item) { }
		public new RepositoryItemButtonEdit Item { get { return (RepositoryItemButtonEdit)base.Item; } }
		/// <summary>
		/// Rectangles of Item.Buttons, in the same order.
		/// </summary>
		public ArrayList ButtonRects { get { return buttonRects; } }
		public override string DisplayText {
			get { return Item.TextEditStyle == TextEditStyles.HideTextEditor ? "" : base.DisplayText; }
		}
		public override void CalcViewInfo(Graphics g, MouseButtons buttons, Point mousePosition, Rectangle bounds) {
			base.CalcViewInfo(g, buttons, mousePosition, bounds);
			buttonRects.Clear();
			Rectangle r = ContentRect;
			int w = Math.Min(17, r.Height);
			int right = r.Right;
			for(int i = Item.Buttons.Count - 1; i >= 0; i--) {
				right -= w;
				buttonRects.Insert(0, new Rectangle(right, r.Y, w, r.Height));
			}
			ContentRect = new Rectangle(r.X, r.Y, Math.Max(0, right - r.X), r.Height);
		}
		public override EditHitInfo CalcHitInfo(Point p) {
			for(int i = 0; i < buttonRects.Count; i++)
				if(((Rectangle)buttonRects[i]).Contains(p)) return new EditHitInfo(EditHitTest.Button);
			return base.CalcHitInfo(p);
		}
	}

	/// <summary>
	/// A memo's text wraps from the top; its height is that of the wrapped text plus a small
	/// margin.
	/// </summary>
	public class MemoEditViewInfo : BaseEditViewInfo, IHeightAdaptable {
		public MemoEditViewInfo(RepositoryItemMemoEdit item) : base(item) { }
		public override StringFormat TextFormat {
			get {
				StringFormat sf = base.TextFormat;
				sf.FormatFlags &= ~StringFormatFlags.NoWrap;
				sf.LineAlignment = StringAlignment.Near;
				return sf;
			}
		}
		public int CalcHeight(GraphicsCache cache, int width) {
			string text = DisplayText;
			if(text.Length == 0) text = "Wg";
			SizeF size = cache.Graphics.MeasureString(text, Style.Font, Math.Max(1, width), TextFormat);
			return (int)Math.Ceiling(size.Height) + 2;
		}
	}

	/// <summary>
	/// Where the visible items of a list box are drawn.
	/// </summary>
	public class BaseListBoxViewInfo {
		public class ItemInfo {
			Rectangle bounds;
			int index;
			object item;
			public ItemInfo(Rectangle bounds, int index, object item) {
				this.bounds = bounds;
				this.index = index;
				this.item = item;
			}
			public Rectangle Bounds { get { return bounds; } }
			public int Index { get { return index; } }
			public object Item { get { return item; } }
		}
		ArrayList visibleItems = new ArrayList();
		Rectangle contentRect;
		public ArrayList VisibleItems { get { return visibleItems; } }
		public Rectangle ContentRect { get { return contentRect; } }
		/// <summary>
		/// Lays the items from TopIndex down the client area, one ItemHeight each.
		/// </summary>
		public void CalcViewInfo(ListBox listBox) {
			contentRect = listBox.ClientRectangle;
			visibleItems.Clear();
			int y = contentRect.Top;
			for(int i = Math.Max(0, listBox.TopIndex); i < listBox.Items.Count && y < contentRect.Bottom; i++) {
				visibleItems.Add(new ItemInfo(new Rectangle(contentRect.Left, y, contentRect.Width, listBox.ItemHeight), i, listBox.Items[i]));
				y += listBox.ItemHeight;
			}
		}
	}
}
