// Stand-in for DevExpress.XtraNavBar (a side bar of groups whose links point at items), written
// from the calls in the client's widget gallery (003 LibraryExplorer), not from DevExpress's code.
// It is a Windows Forms control painted with System.Drawing.
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraNavBar.ViewInfo;

namespace DevExpress.XtraNavBar {
	[Flags]
	public enum NavBarDragDrop { None = 0, DragOverGroup = 1, DragGroup = 2, DragLinkBetweenGroups = 4, DragLink = 8 }

	public enum NavBarHitTest {
		None, HeightResizeBar, DragBetween, GroupControl, GroupCaption, GroupContainer, Glyph,
		LinkIndent, LinkArea, LinkCaption
	}

	/// <summary>
	/// An entry that can be linked into any number of groups.
	/// </summary>
	public class NavBarItem {
		string caption = "", name = "";
		Image smallImage;
		internal NavBarControl navBar;
		public string Caption { get { return caption; } set { caption = value == null ? "" : value; Changed(); } }
		public string Name { get { return name; } set { name = value == null ? "" : value; } }
		public Image SmallImage { get { return smallImage; } set { smallImage = value; Changed(); } }
		public NavBarControl NavBar { get { return navBar; } }
		void Changed() {
			if(navBar != null) navBar.Invalidate();
		}
	}

	/// <summary>
	/// An item as it appears in one group.
	/// </summary>
	public class NavBarItemLink {
		NavBarItem item;
		NavBarGroup group;
		internal NavBarItemLink(NavBarItem item, NavBarGroup group) {
			this.item = item;
			this.group = group;
		}
		public NavBarItem Item { get { return item; } }
		public NavBarGroup Group { get { return group; } }
		public string Caption { get { return item.Caption; } }
	}

	public class NavLinkCollection : CollectionBase {
		NavBarGroup group;
		internal NavLinkCollection(NavBarGroup group) { this.group = group; }
		public NavBarItemLink this[int index] { get { return (NavBarItemLink)List[index]; } }
		public NavBarItemLink Add(NavBarItem item) {
			NavBarItemLink link = new NavBarItemLink(item, group);
			List.Add(link);
			return link;
		}
		public void Remove(NavBarItemLink link) { List.Remove(link); }
		protected override void OnClearComplete() { group.Changed(); }
		protected override void OnInsertComplete(int index, object value) { group.Changed(); }
		protected override void OnRemoveComplete(int index, object value) { group.Changed(); }
	}

	public class NavBarGroup {
		string caption = "", name = "";
		bool linksUseSmallImage = false;
		NavLinkCollection itemLinks;
		internal NavBarControl navBar;
		public NavBarGroup() { itemLinks = new NavLinkCollection(this); }
		public string Caption { get { return caption; } set { caption = value == null ? "" : value; Changed(); } }
		public string Name { get { return name; } set { name = value == null ? "" : value; } }
		public bool LinksUseSmallImage { get { return linksUseSmallImage; } set { linksUseSmallImage = value; Changed(); } }
		public NavLinkCollection ItemLinks { get { return itemLinks; } }
		public NavBarControl NavBar { get { return navBar; } }
		internal void Changed() {
			if(navBar != null) navBar.LayoutChanged();
		}
	}

	public class NavGroupCollection : CollectionBase {
		NavBarControl navBar;
		internal NavGroupCollection(NavBarControl navBar) { this.navBar = navBar; }
		public NavBarGroup this[int index] { get { return (NavBarGroup)List[index]; } }
		/// <summary>
		/// The group with the name, or null.
		/// </summary>
		public NavBarGroup this[string name] {
			get {
				foreach(NavBarGroup g in List)
					if(g.Name == name) return g;
				return null;
			}
		}
		public NavBarGroup Add() {
			NavBarGroup g = new NavBarGroup();
			List.Add(g);
			return g;
		}
		public void Remove(NavBarGroup group) {
			if(group != null) List.Remove(group);
		}
		protected override void OnInsertComplete(int index, object value) {
			((NavBarGroup)value).navBar = navBar;
			navBar.LayoutChanged();
		}
		protected override void OnRemoveComplete(int index, object value) {
			((NavBarGroup)value).navBar = null;
			navBar.OnGroupRemoved((NavBarGroup)value);
		}
		protected override void OnClear() {
			foreach(NavBarGroup g in List) g.navBar = null;
		}
		protected override void OnClearComplete() { navBar.OnGroupRemoved(null); }
	}

	/// <summary>
	/// The items of a nav bar; removing one also removes its links from every group.
	/// </summary>
	public class NavItemCollection : CollectionBase {
		NavBarControl navBar;
		internal NavItemCollection(NavBarControl navBar) { this.navBar = navBar; }
		public NavBarItem this[int index] { get { return (NavBarItem)List[index]; } }
		public NavBarItem Add() {
			NavBarItem item = new NavBarItem();
			List.Add(item);
			return item;
		}
		public void Remove(NavBarItem item) {
			if(item != null) List.Remove(item);
		}
		protected override void OnInsertComplete(int index, object value) { ((NavBarItem)value).navBar = navBar; }
		protected override void OnRemoveComplete(int index, object value) {
			((NavBarItem)value).navBar = null;
			navBar.RemoveLinks((NavBarItem)value);
		}
		protected override void OnClear() {
			foreach(NavBarItem item in List) {
				item.navBar = null;
				navBar.RemoveLinks(item);
			}
		}
	}

	public class NavBarHitInfo {
		NavBarHitTest hitTest;
		NavBarGroup group;
		NavBarItemLink link;
		public NavBarHitInfo(NavBarHitTest hitTest, NavBarGroup group, NavBarItemLink link) {
			this.hitTest = hitTest;
			this.group = group;
			this.link = link;
		}
		public NavBarHitTest HitTest { get { return hitTest; } }
		public NavBarGroup Group { get { return group; } }
		public NavBarItemLink Link { get { return link; } }
	}

	public class NavBarLinkEventArgs : EventArgs {
		NavBarItemLink link;
		public NavBarLinkEventArgs(NavBarItemLink link) { this.link = link; }
		public NavBarItemLink Link { get { return link; } }
	}
	public delegate void NavBarLinkEventHandler(object sender, NavBarLinkEventArgs e);

	/// <summary>
	/// Group captions one under another (unless HideGroupCaptions), with the links of the active
	/// group (the first group when none is set) listed under its caption, each with its small
	/// image and caption. A left click on a link raises LinkClicked and, with AllowSelectedLink,
	/// selects it. Colours come from the styles "GroupBackground", "Item", "ItemHotTracked",
	/// "ItemPressed" and "ItemDisabled".
	/// </summary>
	public class NavBarControl : Control, ISupportInitialize {
		const int captionHeight = 22, linkHeight = 28, imageSize = 24, indent = 6;
		NavGroupCollection groups;
		NavItemCollection items;
		ViewStyleHashtable styles = new ViewStyleHashtable();
		BaseViewInfoRegistrator view = new FlatViewInfoRegistrator();
		NavBarDragDrop dragDropFlags = NavBarDragDrop.None;
		bool hideGroupCaptions = false, allowSelectedLink = false;
		NavBarGroup activeGroup;
		NavBarItemLink selectedLink, hotLink, pressedLink;

		public event NavBarLinkEventHandler LinkClicked;

		public NavBarControl() {
			groups = new NavGroupCollection(this);
			items = new NavItemCollection(this);
			SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.DoubleBuffer | ControlStyles.ResizeRedraw, true);
			styles.StyleAdded += new EventHandler(OnStyleAdded);
		}
		/// <summary>
		/// BeginInit does nothing in this stub and EndInit only repaints, so nothing is held back
		/// between the two calls; each change already repaints through Invalidate.
		/// </summary>
		public void BeginInit() { }
		public void EndInit() { LayoutChanged(); }

		public NavGroupCollection Groups { get { return groups; } }
		public NavItemCollection Items { get { return items; } }
		public ViewStyleHashtable Styles { get { return styles; } }
		/// <summary>
		/// Setting View only stores it and repaints; painting never reads it, so every view draws
		/// the same flat captions and links in this stub, whereas in DevExpress the registrator
		/// chooses how the bar is painted.
		/// </summary>
		public BaseViewInfoRegistrator View { get { return view; } set { view = value == null ? new FlatViewInfoRegistrator() : value; Invalidate(); } }
		/// <summary>
		/// The flags are only stored here: no dragging of groups or links is done in this stub,
		/// whereas in DevExpress these flags turn on drag and drop in the bar.
		/// </summary>
		public NavBarDragDrop DragDropFlags { get { return dragDropFlags; } set { dragDropFlags = value; } }
		public bool HideGroupCaptions { get { return hideGroupCaptions; } set { hideGroupCaptions = value; LayoutChanged(); } }
		public bool AllowSelectedLink {
			get { return allowSelectedLink; }
			set {
				allowSelectedLink = value;
				if(!value) SelectedLink = null;
			}
		}
		public NavBarItemLink SelectedLink {
			get { return selectedLink; }
			set { selectedLink = value; Invalidate(); }
		}
		/// <summary>
		/// The group whose links are shown; null shows the first group's.
		/// </summary>
		public NavBarGroup ActiveGroup {
			get { return activeGroup; }
			set { activeGroup = value; LayoutChanged(); }
		}
		NavBarGroup ShownGroup {
			get {
				if(activeGroup != null && ((IList)groups).Contains(activeGroup)) return activeGroup;
				return groups.Count > 0 ? groups[0] : null;
			}
		}

		internal void LayoutChanged() { Invalidate(); }
		internal void OnGroupRemoved(NavBarGroup group) {
			if(group == null || group == activeGroup) activeGroup = null;
			LayoutChanged();
		}
		internal void RemoveLinks(NavBarItem item) {
			foreach(NavBarGroup g in groups)
				for(int i = g.ItemLinks.Count - 1; i >= 0; i--)
					if(g.ItemLinks[i].Item == item) {
						NavBarItemLink link = g.ItemLinks[i];
						if(link == selectedLink) selectedLink = null;
						if(link == hotLink) hotLink = null;
						if(link == pressedLink) pressedLink = null;
						g.ItemLinks.Remove(link);
					}
		}
		void OnStyleAdded(object sender, EventArgs e) {
			((ViewStyle)sender).Changed += new EventHandler(OnStyleChanged);
			Invalidate();
		}
		void OnStyleChanged(object sender, EventArgs e) { Invalidate(); }

		/// <summary>
		/// Calls back for each group caption and each shown link with its rectangle, top to bottom.
		/// </summary>
		delegate bool LayoutVisitor(NavBarGroup group, NavBarItemLink link, Rectangle bounds);
		void Layout(LayoutVisitor visitor) {
			int y = 0;
			NavBarGroup shown = ShownGroup;
			foreach(NavBarGroup g in groups) {
				if(!hideGroupCaptions) {
					if(visitor(g, null, new Rectangle(0, y, ClientSize.Width, captionHeight))) return;
					y += captionHeight;
				}
				if(g != shown) continue;
				y += 2;
				foreach(NavBarItemLink link in g.ItemLinks) {
					if(visitor(g, link, new Rectangle(0, y, ClientSize.Width, linkHeight))) return;
					y += linkHeight;
				}
			}
		}

		public NavBarHitInfo CalcHitInfo(Point p) {
			NavBarHitInfo res = null;
			if(!ClientRectangle.Contains(p)) return new NavBarHitInfo(NavBarHitTest.None, null, null);
			Layout(delegate(NavBarGroup g, NavBarItemLink link, Rectangle r) {
				if(!r.Contains(p)) return false;
				if(link == null) res = new NavBarHitInfo(NavBarHitTest.GroupCaption, g, null);
				else if(p.X < indent) res = new NavBarHitInfo(NavBarHitTest.LinkIndent, g, link);
				else if(p.X < indent + imageSize + 4) res = new NavBarHitInfo(NavBarHitTest.LinkArea, g, link);
				else res = new NavBarHitInfo(NavBarHitTest.LinkCaption, g, link);
				return true;
			});
			if(res == null) res = new NavBarHitInfo(NavBarHitTest.GroupControl, ShownGroup, null);
			return res;
		}

		protected override void OnPaint(PaintEventArgs e) {
			Graphics g = e.Graphics;
			ViewStyle back = styles["GroupBackground"];
			Rectangle client = ClientRectangle;
			if(back is ViewStyleEx) ((ViewStyleEx)back).FillBackground(g, client);
			else g.FillRectangle(back != null ? back.BackBrush : SystemBrushes.Window, client);
			Layout(delegate(NavBarGroup group, NavBarItemLink link, Rectangle r) {
				if(r.Top > e.ClipRectangle.Bottom) return true;
				if(link == null) DrawGroupCaption(g, group, r);
				else DrawLink(g, link, r);
				return false;
			});
		}
		void DrawGroupCaption(Graphics g, NavBarGroup group, Rectangle r) {
			g.FillRectangle(SystemBrushes.Control, r);
			ControlPaint.DrawBorder3D(g, r, Border3DStyle.RaisedInner);
			TextRenderer.DrawText(g, group.Caption, Font, Rectangle.Inflate(r, -indent, 0), SystemColors.ControlText,
				TextFormatFlags.VerticalCenter | TextFormatFlags.Left | TextFormatFlags.EndEllipsis);
		}
		void DrawLink(Graphics g, NavBarItemLink link, Rectangle r) {
			string styleName = "Item";
			if(!Enabled) styleName = "ItemDisabled";
			else if(link == pressedLink || (allowSelectedLink && link == selectedLink)) styleName = "ItemPressed";
			else if(link == hotLink) styleName = "ItemHotTracked";
			ViewStyle style = styles[styleName];
			if(style == null) style = styles["Item"];
			Color fore = style != null ? style.ForeColor : SystemColors.ControlText;
			Rectangle box = Rectangle.Inflate(r, -2, -1);
			if(styleName != "Item" && styleName != "ItemDisabled" && style != null) {
				g.FillRectangle(style.BackBrush, box);
				g.DrawRectangle(SystemPens.ControlDark, box.X, box.Y, box.Width - 1, box.Height - 1);
			}
			if(link.Item.SmallImage != null) {
				Rectangle ir = new Rectangle(r.X + indent, r.Y + (r.Height - imageSize) / 2, imageSize, imageSize);
				if(Enabled) g.DrawImage(link.Item.SmallImage, ir);
				else ControlPaint.DrawImageDisabled(g, link.Item.SmallImage, ir.X, ir.Y, Color.Transparent);
			}
			Rectangle tr = new Rectangle(r.X + indent + imageSize + 4, r.Y, Math.Max(0, r.Width - indent - imageSize - 6), r.Height);
			TextRenderer.DrawText(g, link.Caption, style != null ? style.Font : Font, tr, fore,
				TextFormatFlags.VerticalCenter | TextFormatFlags.Left | TextFormatFlags.EndEllipsis);
		}

		protected override void OnMouseMove(MouseEventArgs e) {
			base.OnMouseMove(e);
			NavBarItemLink link = CalcHitInfo(new Point(e.X, e.Y)).Link;
			if(link != hotLink) {
				hotLink = link;
				Invalidate();
			}
		}
		protected override void OnMouseLeave(EventArgs e) {
			base.OnMouseLeave(e);
			hotLink = null;
			Invalidate();
		}
		/// <summary>
		/// The pressed link is noted before the MouseDown handlers run. A handler may start a drag
		/// that swallows the button release: when the button is already up afterwards, the release
		/// is handled here.
		/// </summary>
		protected override void OnMouseDown(MouseEventArgs e) {
			NavBarHitInfo hi = CalcHitInfo(new Point(e.X, e.Y));
			if(e.Button == MouseButtons.Left && hi.Link != null) {
				pressedLink = hi.Link;
				Invalidate();
			}
			else if(e.Button == MouseButtons.Left && hi.HitTest == NavBarHitTest.GroupCaption) {
				ActiveGroup = hi.Group;
			}
			base.OnMouseDown(e);
			if(pressedLink != null && (Control.MouseButtons & MouseButtons.Left) == 0)
				OnLinkReleased(PointToClient(Control.MousePosition));
		}
		protected override void OnMouseUp(MouseEventArgs e) {
			base.OnMouseUp(e);
			if(e.Button == MouseButtons.Left) OnLinkReleased(new Point(e.X, e.Y));
		}
		/// <summary>
		/// Releasing the button over the link it was pressed on is a click: the link is selected
		/// (with AllowSelectedLink) and LinkClicked is raised.
		/// </summary>
		void OnLinkReleased(Point p) {
			NavBarItemLink pressed = pressedLink;
			pressedLink = null;
			Invalidate();
			if(pressed == null || CalcHitInfo(p).Link != pressed) return;
			if(allowSelectedLink) SelectedLink = pressed;
			if(LinkClicked != null) LinkClicked(this, new NavBarLinkEventArgs(pressed));
		}
	}
}

namespace DevExpress.XtraNavBar.ViewInfo {
	/// <summary>
	/// How a nav bar is drawn.
	/// </summary>
	public class BaseViewInfoRegistrator { }
	/// <summary>
	/// The flat view: plain captions and links on the group background.
	/// </summary>
	public class FlatViewInfoRegistrator : BaseViewInfoRegistrator { }
}
