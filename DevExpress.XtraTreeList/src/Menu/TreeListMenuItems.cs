/*
 * Provides owner-drawn WinForms context menus for a tree list: a menu item that sizes and paints
 * its own text, optional 16×16 image and check mark; a summary menu for a column's footer or row
 * footer; and a column-header menu. Each menu rebuilds its items in InitMenu, which must run
 * before the menu is shown, and then sets the check and enabled states from the column. A click
 * builds a TreeListMenuItemClickEventArgs and passes it to the tree list's InvokeMenuItemClick.
 * Only when the handler leaves Handled false does the menu apply its own default action to the
 * column or tree list.
 */
namespace DevExpress.XtraTreeList.Menu {
    using System;
    using System.ComponentModel;
    using DevExpress.Utils;
    using DevExpress.XtraTreeList;
    using System.Collections;
    using DevExpress.XtraTreeList.Columns; 
    using System.Windows.Forms;
    using System.Drawing;

	#region TreeListMenuItem
	public class TreeListMenuItem : MenuItem {
		/// <summary>
		/// Width of the left column kept for the image or check mark. It is also the minimum item
		/// height and the base of the text offset (20 + 4 = 24 pixels).
		/// </summary>
		private const int indention=20; 
		private Bitmap image;
		private bool compositeWidth;
		/// <summary>
		/// Set once in the constructor to the menu font height plus 4, but at least 20. For
		/// example, a font height of 13 gives 17, which is raised to 20.
		/// </summary>
		int textheight;

		public bool CompositeWidth {
			get { return compositeWidth; }
			set { compositeWidth = value;}
		}
		/// <summary>
		/// This constructor alone passes ownerdraw false, so the "-" separators built with it use
		/// standard menu drawing. A null handler adds nothing to Click.
		/// </summary>
		public TreeListMenuItem(string s) : this(s, null, null, false, false) { } 
		public TreeListMenuItem(string s, EventHandler e) : this(s, e, null, true, false) { } 
		public TreeListMenuItem(string s, EventHandler e, Image im) : this(s, e, im, true, false) { } 
		public TreeListMenuItem(string s, EventHandler e, Image im, bool ownerdraw) : this(s, e, im, ownerdraw, false) { } 
		public TreeListMenuItem(string s, EventHandler e, Image im, bool ownerdraw, bool compositewidth) { 
			compositeWidth = compositewidth;
			Text = s;
			Click += e;
			// The cast requires a Bitmap, so any other Image type throws here. MakeTransparent
			// changes this bitmap in place, using its lower-left pixel colour as the transparent
			// colour.
			image = (Bitmap)im;
			if(image != null) image.MakeTransparent();
			OwnerDraw = ownerdraw;
			textheight = Math.Max(SystemInformation.MenuFont.Height + 4, indention);
		}

		/// <summary>
		/// Width is the measured text, plus 20 when CompositeWidth is set. Height is the fixed
		/// textheight. For example, text that measures 50 gives a width of 50, or 70 with
		/// CompositeWidth.
		/// </summary>
		protected override void OnMeasureItem(MeasureItemEventArgs e)
		{
			e.ItemWidth = (int)e.Graphics.MeasureString(Text, SystemInformation.MenuFont).Width;
			e.ItemHeight = textheight;
			if(compositeWidth) e.ItemWidth += indention;
		} 

		/// <summary>
		/// Painting runs in this order: default background and focus rectangle, then a menu-colour
		/// fill when the item is not selected, then the check frame or check box, then the image,
		/// and the text last. The cursor is hidden while drawing and shown again in finally, even
		/// if drawing throws.
		/// </summary>
		protected override void OnDrawItem(DrawItemEventArgs e) {
		int offsetX, textOffset, offsetY, offsetXDisabled, imageTop;
		Rectangle imageRectangle;
		Cursor.Hide(); 
			try {
				SolidBrush brush = new SolidBrush(e.ForeColor);

				textOffset = indention + 4;

				offsetX = e.Bounds.Left + textOffset;
				offsetXDisabled = offsetX + 1;
				// Centres the font vertically in textheight using integer division. For example,
				// with a height of 20 and a font height of 13, the text starts 3 pixels below the
				// top.
				offsetY = e.Bounds.Top  + (textheight - e.Font.Height)/2;
				// Centres a 16-pixel image in the same height: (20 - 16) / 2 = 2 pixels.
				imageTop = e.Bounds.Top + (textheight - 16)/2;

				// When an image exists, the 16×16 box is grown to 18×18, so the checked-state
				// frame surrounds the image with a one-pixel margin.
				imageRectangle = new Rectangle(4, imageTop, 16, 16);
				if(image != null) imageRectangle.Inflate(1, 1);
				e.DrawBackground();
				e.DrawFocusRectangle();

				// An unselected item is repainted in the system menu colour. If it is also
				// disabled, a white copy of the text is drawn one pixel down and right, and the
				// ControlDark text drawn at the end lands over it to give an embossed look.
				if(!((e.State & DrawItemState.Selected)==DrawItemState.Selected))
				{
					e.Graphics.FillRectangle(new SolidBrush(SystemColors.Menu), e.Bounds);
					if((e.State & DrawItemState.Disabled)==DrawItemState.Disabled)
					{
						brush = new SolidBrush(Color.White);
						e.Graphics.DrawString(Text, e.Font, brush, offsetXDisabled, offsetY + 1);
					}
				}
				// A checked item with an image gets a light flat frame behind the image. Without
				// an image, a flat checked box is drawn in its place.
				if ((e.State & DrawItemState.Checked)==DrawItemState.Checked)
				{
					if (image != null) 
					{
						e.Graphics.FillRectangle(SystemBrushes.ControlLightLight, imageRectangle);
						ControlPaint.DrawBorder3D(e.Graphics, imageRectangle, Border3DStyle.Flat);  
					}

					if (image == null) 
						ControlPaint.DrawCheckBox(e.Graphics, imageRectangle, ButtonState.Checked | ButtonState.Flat );
				}

				// A disabled item uses ControlDark for its text brush, and gets a ControlDarkDark
				// fill when selected. Its image is drawn in the disabled style; enabled items draw
				// the image unscaled.
				if((e.State & DrawItemState.Disabled)==DrawItemState.Disabled)
				{
					brush = new SolidBrush(SystemColors.ControlDark);
					if(((e.State & DrawItemState.Selected)==DrawItemState.Selected))
					{
						e.Graphics.FillRectangle(new SolidBrush(SystemColors.ControlDarkDark), e.Bounds); 
					}
					if (image != null) ControlPaint.DrawImageDisabled(e.Graphics, image, 4, imageTop, Color.Black);           
				} 
				else
					if(image != null) e.Graphics.DrawImageUnscaled(image, 4, imageTop); 
				e.Graphics.DrawString(Text, e.Font, brush, offsetX, offsetY); //Draw the text over everything else
			} finally {
				Cursor.Show();
			}
		}
	}
	#endregion

	#region TreeListFooterMenu
	/// <summary>
	/// Offers the summary type for one column's footer or row footer. The item order is fixed: Sum
	/// 0, Min 1, Max 2, Count 3, Average 4, separator 5, None 6, and for the footer also separator
	/// 7 and AllNodes 8.
	/// </summary>
	[ToolboxItem(false)]
	public class TreeListFooterMenu : ContextMenu {
		private TreeListMenuItem itemSum, itemAvr, itemAll;
		private TreeListColumn tlColumn;
		private bool isFooter;
        /// <summary>
        /// Lists the summary types in the same order as the first five items, so IndexOf on a
        /// column's summary type gives the index of the item to check. Types not listed here give
        /// -1.
        /// </summary>
        private static ArrayList menuItemDescription = new ArrayList(new object[] {SummaryItemType.Sum,   SummaryItemType.Min,  SummaryItemType.Max,  SummaryItemType.Count, SummaryItemType.Average});
		private ImageList iml = new ImageList();

		/// <summary>
		/// Cuts 16-pixel images from the embedded strip, with magenta made transparent; any load
		/// failure is swallowed. The indexed image lookups in this class use indices 0 to 5 of that
		/// strip.
		/// </summary>
		public TreeListFooterMenu() {
            iml.ImageSize = new Size(16, 16);
            iml.TransparentColor = Color.Magenta;
            try {
                System.IO.Stream st = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("DevExpress.XtraTreeList.Images.footerMenu.bmp");
                iml.Images.AddStrip(Image.FromStream(st));
            } catch {}

            // Sum and Average are kept as fields so InitMenuEx can enable them by column type.
            // They are built once and added again on every rebuild.
            itemSum =   new TreeListMenuItem("Sum", new EventHandler(OnClickedSum), iml.Images[0]);
            itemAvr = new TreeListMenuItem("Average", new EventHandler(OnClickedAvr), iml.Images[4]);
		}

		/// <summary>
		/// Clears the menu and rebuilds its seven base items, creating new Min, Max, Count, None
		/// and separator items each time.
		/// </summary>
		void CreateMenuItems() {
            MenuItems.Clear();
			MenuItems.Add(itemSum);
			MenuItems.Add(new TreeListMenuItem("Min", new EventHandler(OnClickedMin), iml.Images[1]));
			MenuItems.Add(new TreeListMenuItem("Max", new EventHandler(OnClickedMax), iml.Images[2]));
			MenuItems.Add(new TreeListMenuItem("Count", new EventHandler(OnClickedCount), iml.Images[3]));
			MenuItems.Add(itemAvr);
			MenuItems.Add(new TreeListMenuItem("-"));
			MenuItems.Add(new TreeListMenuItem("None", new EventHandler(OnClickedNone), null));
		}
		/// <summary>
		/// After CreateMenuItems the menu holds seven items. For a footer, the separator and a new
		/// AllNodes item are added as indices 7 and 8; for a row footer it stays at seven. itemAll
		/// is assigned only here, and InitMenuEx reads it for footers.
		/// </summary>
		public void InitMenu(TreeListColumn col, bool isFooter) {
			CreateMenuItems();
			this.tlColumn = col;
			this.isFooter = isFooter;
			if(isFooter) {
				if(MenuItems.Count < 8) {
					MenuItems.Add(new TreeListMenuItem("-"));
					itemAll = new TreeListMenuItem("AllNodes", new EventHandler(OnClickedAllNodes), iml.Images[5]);
					MenuItems.Add(itemAll);
				}
			} else  {
				if(MenuItems.Count > 8) {
					MenuItems.RemoveAt(8);
					MenuItems.RemoveAt(7);
				}
			}
			InitMenuEx();
		}
		/// <summary>
		/// Matches the type's full name as a substring of the numeric type list. For example,
		/// System.Int32 is found and returns true, while System.String gives -1 and returns false.
		/// A nullable type's name does not appear in the list, so it returns false.
		/// </summary>
		bool SumEnabled(Type t) {
			if("System.Byte+System.Decimal+System.Double+System.Int16+System.Int32+System.Int64+System.SByte+System.Single+System.UInt16++System.UInt32+System.UInt64".IndexOf(t.ToString()) == -1) return false;
			return true;
		}
		/// <summary>
		/// Resets every item to unchecked and enabled, then disables Sum and Average for
		/// non-numeric columns. It checks the item for the current footer or row-footer summary
		/// type. An unlisted type or a null column falls back to index 6 (None); for example, Count
		/// checks index 3.
		/// </summary>
		void InitMenuEx() {
			foreach(MenuItem mitem in MenuItems ) {
				mitem.Checked = false;
				mitem.Enabled = true;
			}
			if(tlColumn != null) { 
				bool sumEnabled = SumEnabled(tlColumn.ColumnType);
				itemSum.Enabled = sumEnabled;
				itemAvr.Enabled = sumEnabled;
			}
			int index = -1;
			if(isFooter && tlColumn != null) {
				index = menuItemDescription.IndexOf(tlColumn.SummaryFooter);
			} else if(tlColumn != null) {
				index = menuItemDescription.IndexOf(tlColumn.RowFooterSummary);
			}
			if(index == -1) index = 6;
			MenuItems[index].Checked = true;
			if(isFooter && tlColumn != null)
				itemAll.Checked = tlColumn.AllNodesSummary;
		}
		/// <summary>
		/// Writes the type and format to either the footer or the row-footer properties of the
		/// column. A null column is ignored.
		/// </summary>
		void SetSummaryType(TreeListColumn col, bool isfooter, SummaryItemType type, string s) {
			if(col != null) {
				if(isfooter) { 
					col.SummaryFooter = type;
					col.SummaryFooterStrFormat = s;
				} else {
					col.RowFooterSummary = type;
					col.RowFooterSummaryStrFormat = s;
				}
			}
		}
		/// <summary>
		/// These handlers pass their default format string. DoMenuClick then applies the column,
		/// footer flag, type and format that the event args hold after the handler has run.
		/// </summary>
		protected virtual void OnClickedSum(object sender, System.EventArgs e) {
			DoMenuClick(SummaryItemType.Sum, "SUM={0:#.##}", sender as MenuItem);
		}
		protected virtual void OnClickedMin(object sender, System.EventArgs e) {
			DoMenuClick(SummaryItemType.Min, "MIN={0}", sender as MenuItem);
		}
		protected virtual void OnClickedMax(object sender, System.EventArgs e) {
			DoMenuClick(SummaryItemType.Max, "MAX={0}", sender as MenuItem);
		}
		protected virtual void OnClickedCount(object sender, System.EventArgs e) {
			DoMenuClick(SummaryItemType.Count, "{0}", sender as MenuItem);
		}
		protected virtual void OnClickedAvr(object sender, System.EventArgs e) {
			DoMenuClick(SummaryItemType.Average, "AVR={0:#.##}", sender as MenuItem);
		}
		protected virtual void OnClickedNone(object sender, System.EventArgs e) {
			DoMenuClick(SummaryItemType.None, "none", sender as MenuItem);
		}
		/// <summary>
		/// Toggles AllNodesSummary to the opposite of the item's current check state. The event
		/// args carry SummaryType None and an empty format, and nothing happens without a column.
		/// </summary>
		protected virtual void OnClickedAllNodes(object sender, System.EventArgs e) {
			if(tlColumn == null) return;
			TreeListMenuItemClickEventArgs ev = new TreeListMenuItemClickEventArgs(tlColumn, isFooter, SummaryItemType.None, "", TreeListMenuType.Summary, sender as MenuItem);
			tlColumn.TreeList.InvokeMenuItemClick(ev);
			if(ev.Handled) return;
			tlColumn.AllNodesSummary = !itemAll.Checked;
		}
		/// <summary>
		/// The column must belong to a tree list, because the event is raised through
		/// tlColumn.TreeList.
		/// </summary>
		private void DoMenuClick(SummaryItemType type, string format, MenuItem mitem) {
			if(tlColumn == null) return;
			TreeListMenuItemClickEventArgs ev = new TreeListMenuItemClickEventArgs(tlColumn, isFooter, type, format, TreeListMenuType.Summary, mitem); 
			tlColumn.TreeList.InvokeMenuItemClick(ev);
			if(!ev.Handled) SetSummaryType(ev.Column, ev.IsFooter, ev.SummaryType, ev.SummaryFormat);
		}
	}
	#endregion

	#region TreeListColumnMenu
	/// <summary>
	/// Column-header menu with the items Sort Ascending 0, Sort Descending 1, separator 2, column
	/// customization 3, Best Fit 4, separator 5 and Best Fit for all columns 6.
	/// </summary>
	[ToolboxItem(false)]
	public class TreeListColumnMenu : ContextMenu {
		private TreeListColumn tlColumn;
		private TreeList treeList;
    	private TreeListMenuItem itemColumns, itemBestFit;
        ImageList iml = new ImageList();

		/// <summary>
		/// Strip images are used as 0 ascending, 1 descending, 2 customization and 3 best fit. The
		/// Best Fit (all columns) item has no image.
		/// </summary>
		public TreeListColumnMenu() {
            iml.ImageSize = new Size(16, 16);
            iml.TransparentColor = Color.Magenta;
            try {
                System.IO.Stream st = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("DevExpress.XtraTreeList.Images.columnMenu.bmp");
                iml.Images.AddStrip(Image.FromStream(st));
            } catch {}
            itemColumns = new TreeListMenuItem("Runtime Column Customization", new EventHandler(OnClickedColumnCustomization), iml.Images[2]);
            itemBestFit = new TreeListMenuItem("Best Fit (all columns)", new EventHandler(OnClickedBestFitAll), null);
		}
        void CreateMenuItems() {
            MenuItems.Clear();
            MenuItems.Add(new TreeListMenuItem("Sort Ascending", new EventHandler(OnClickedSortAscending),   iml.Images[0]));
            MenuItems.Add(new TreeListMenuItem("Sort Descending", new EventHandler(OnClickedSortDescending),  iml.Images[1]));
            MenuItems.Add(new TreeListMenuItem("-"));
            MenuItems.Add(itemColumns);
            MenuItems.Add(new TreeListMenuItem("Best Fit", new EventHandler(OnClickedBestFit), iml.Images[3]));
            MenuItems.Add(new TreeListMenuItem("-"));
            MenuItems.Add(itemBestFit);
        }
		/// <summary>
		/// Rebuilds the items and sets their state; it must run before the menu is shown so that
		/// the handlers see the current column and tree list.
		/// </summary>
		public void InitMenu(TreeListColumn col, TreeList tl) {
			CreateMenuItems();
			this.tlColumn = col;
			this.treeList = tl;
			InitMenuEx();
		}
		/// <summary>
		/// Every item is enabled only when a column is set, but the customization and Best Fit (all
		/// columns) items depend only on the tree list. The sort item matching SortOrder is
		/// checked, so an unsorted column checks nothing. Both sort items are disabled when the
		/// column lacks the CanSorted option.
		/// </summary>
		private void InitMenuEx() {
			foreach(MenuItem mItem in this.MenuItems) { 
				mItem.Enabled = tlColumn != null;
				mItem.Checked = false;
			}
			itemColumns.Enabled = treeList != null;
			itemBestFit.Enabled = treeList != null;
			int index = -1; 
			if(tlColumn != null) {
				if(tlColumn.SortOrder == SortOrder.Ascending) index = 0;
				if(tlColumn.SortOrder == SortOrder.Descending) index = 1;
			}
			if(index != -1) this.MenuItems[index].Checked = true;
			if(tlColumn != null && !tlColumn.IsOption(ColumnOptions.CanSorted)) {
				this.MenuItems[0].Enabled = false;
				this.MenuItems[1].Enabled = false;
			}
		}
		/// <summary>
		/// Each default action runs only when DoMenuClick returns false, that is, when a tree list
		/// is set and the handler left Handled false.
		/// </summary>
		protected virtual void OnClickedSortAscending(object sender, System.EventArgs e) {
			if(DoMenuClick(tlColumn, sender as MenuItem)) return;
			tlColumn.SortOrder = SortOrder.Ascending;
		}
		protected virtual void OnClickedSortDescending(object sender, System.EventArgs e) {
			if(DoMenuClick(tlColumn, sender as MenuItem)) return;
			tlColumn.SortOrder = SortOrder.Descending;
		}
		protected virtual void OnClickedColumnCustomization(object sender, System.EventArgs e) {
			if(DoMenuClick(tlColumn, sender as MenuItem)) return;
			treeList.CreateCustomization();
		}
		protected virtual void OnClickedBestFit(object sender, System.EventArgs e) {
			if(DoMenuClick(tlColumn, sender as MenuItem)) return;
			tlColumn.BestFit();
		}
		protected virtual void OnClickedBestFitAll(object sender, System.EventArgs e) {
			if(DoMenuClick(tlColumn, sender as MenuItem)) return;
			treeList.BestFitColumns();
		}
		/// <summary>
		/// Without a tree list it returns true, which suppresses every default action. The args
		/// always carry footer false, SummaryType Custom, an empty format and menu type Column, and
		/// the column may be null.
		/// </summary>
		private bool DoMenuClick(TreeListColumn column, MenuItem mitem) {
			if(treeList != null) {
				TreeListMenuItemClickEventArgs ev = new TreeListMenuItemClickEventArgs(column, false, SummaryItemType.Custom, "", TreeListMenuType.Column, mitem); 
				treeList.InvokeMenuItemClick(ev);
				return ev.Handled;
			}
			return true;
		}
	}
	#endregion 
}
