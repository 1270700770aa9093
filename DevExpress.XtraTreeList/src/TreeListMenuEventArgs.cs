/*
 * Event data for showing a context menu: a handler may replace the menu, move the point where it
 * appears, or change Allow, and each starts as the caller passed it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.XtraTreeList {
	public class TreeListMenuEventArgs : EventArgs {
		private ContextMenu menu;
		private Point point;
		private bool allow;
		public TreeListMenuEventArgs(ContextMenu menu, Point point, bool allow) {
			this.menu = menu;
			this.point = point;
			this.allow = allow;
		}
		public bool Allow {
			get { return allow; }
			set { allow = value; }
		}
		public ContextMenu Menu {
			get { return menu; }
			set { menu = value; }
		}
		public Point Point {
			get { return point; }
			set { point = value; }
		}
	}
}
