/*
 * Shows one library at a time as a DevExpress navigation bar group, with a small Add, Edit and
 * Delete toolbar above it, and turns mouse actions on its entries into events for the hosting
 * form. LoadLibrary rebuilds the bar from a Library's elements and fills two hashtables, Groups
 * (group name to Library) and Links (item name to element), which the mouse handler later uses to
 * map a hit-tested link back to its data. A right-click raises a background or item click event
 * with a screen position, while a left-click on an entry starts a drag-and-drop of that element's
 * own drop data. The toolbar buttons only forward their clicks as events, so the host decides what
 * each one does.
 */
namespace Quaratia.Ubiquity.Client.Common
{
	using System;
	using System.Drawing;
	using System.Collections;
	using System.Windows.Forms;
	using Quaratia.Ubiquity.Libraries;

	public class LibraryExplorer : System.Windows.Forms.UserControl
	{
		private LibraryType _CurrentLibraryType;

		private DevExpress.XtraNavBar.NavBarControl navBarControl1;
		private System.Windows.Forms.Panel panel2;
		private System.Windows.Forms.Panel ToolbarPanel;
		private System.Windows.Forms.Button AddButton;
		private System.Windows.Forms.Panel panel3;
		private System.Windows.Forms.ToolTip ToolbarToolTip;
		private System.Windows.Forms.Button DeleteButton;
		private System.Windows.Forms.Button EditButton;
		private System.ComponentModel.IContainer components;

		public event LibraryBackgroundClickEventHandler LibraryBackgroundClickEvent;
		public event LibraryItemClickEventHandler LibraryItemClickEvent;
		/// <summary>
		/// Raised only when a left-button drag started from an entry ends with an effect other than
		/// None.
		/// </summary>
		public event EventHandler LibraryItemOnDropFinishedEvent;
		public event EventHandler AddButtonClicked;
		public event EventHandler EditButtonClicked;
		public event EventHandler DeleteButtonClicked;

		protected virtual void OnAddButtonClicked(EventArgs e)
		{
			if(AddButtonClicked != null)
				AddButtonClicked(this,e);
		}

		protected virtual void OnEditButtonClicked(EventArgs e)
		{
			if(EditButtonClicked != null)
				EditButtonClicked(this,e);
		}

		protected virtual void OnDeleteButtonClicked(EventArgs e)
		{
			if(DeleteButtonClicked != null)
				DeleteButtonClicked(this,e);
		}

		/// <summary>
		/// Keys are item names built as group name, colon, caption; values are the library
		/// elements, read back when the mouse hits a link.
		/// </summary>
		private Hashtable Links = new System.Collections.Hashtable();
		/// <summary>
		/// Maps a group's Name, which is the library name, to the Library it shows; used to find
		/// the library for click events and to test whether a library is on display.
		/// </summary>
		private Hashtable Groups = new System.Collections.Hashtable();
		private Hashtable Libraries = new System.Collections.Hashtable();

		public LibraryExplorer()
		{
			InitializeComponent();
			AddButton.ImageList = ImageListContainer.LibraryExplorerToolbarImageList;
			AddButton.ImageIndex = 0;
			EditButton.ImageList = ImageListContainer.LinkEditorToolbarImageList;
			EditButton.ImageIndex = 1;
			DeleteButton.ImageList = ImageListContainer.LinkEditorToolbarImageList;
			DeleteButton.ImageIndex = 4;
			ToolbarToolTip.SetToolTip(this.AddButton,"Add");
			ToolbarToolTip.SetToolTip(this.EditButton,"Edit");
			ToolbarToolTip.SetToolTip(this.DeleteButton,"Delete");
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// The toolbar panel docks at the top, 24 pixels high, and the nav bar fills the bordered
		/// panel below it; by their Locations the buttons sit left to right as Add, Delete, Edit.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.navBarControl1 = new DevExpress.XtraNavBar.NavBarControl();
			this.panel2 = new System.Windows.Forms.Panel();
			this.panel3 = new System.Windows.Forms.Panel();
			this.ToolbarPanel = new System.Windows.Forms.Panel();
			this.EditButton = new System.Windows.Forms.Button();
			this.DeleteButton = new System.Windows.Forms.Button();
			this.AddButton = new System.Windows.Forms.Button();
			this.ToolbarToolTip = new System.Windows.Forms.ToolTip(this.components);
			((System.ComponentModel.ISupportInitialize)(this.navBarControl1)).BeginInit();
			this.panel2.SuspendLayout();
			this.panel3.SuspendLayout();
			this.ToolbarPanel.SuspendLayout();
			this.SuspendLayout();
			// 
			// navBarControl1
			// 
			this.navBarControl1.ActiveGroup = null;
			this.navBarControl1.AllowDrop = true;
			this.navBarControl1.AllowSelectedLink = true;
			this.navBarControl1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.navBarControl1.DragDropFlags = ((DevExpress.XtraNavBar.NavBarDragDrop)((((DevExpress.XtraNavBar.NavBarDragDrop.DragOverGroup | DevExpress.XtraNavBar.NavBarDragDrop.DragGroup) 
				| DevExpress.XtraNavBar.NavBarDragDrop.DragLinkBetweenGroups) 
				| DevExpress.XtraNavBar.NavBarDragDrop.DragLink)));
			this.navBarControl1.HideGroupCaptions = true;
			this.navBarControl1.Location = new System.Drawing.Point(0, 0);
			this.navBarControl1.Name = "navBarControl1";
			this.navBarControl1.Size = new System.Drawing.Size(238, 254);
			this.navBarControl1.Styles.AddReplace("GroupBackground", new DevExpress.Utils.ViewStyleEx("GroupBackground", "NavBarControl", "", true, false, true, DevExpress.Utils.HorzAlignment.Default, DevExpress.Utils.VertAlignment.Default, null, System.Drawing.SystemColors.Window, System.Drawing.Color.Black, System.Drawing.Color.Empty, System.Drawing.Drawing2D.LinearGradientMode.Horizontal));
			this.navBarControl1.Styles.AddReplace("ItemPressed", new DevExpress.Utils.ViewStyleEx("ItemPressed", "NavBarControl", "Item", DevExpress.Utils.StyleOptions.StyleEnabled, true, true, false, DevExpress.Utils.HorzAlignment.Default, DevExpress.Utils.VertAlignment.Default, null, System.Drawing.SystemColors.Control, System.Drawing.SystemColors.ControlText, System.Drawing.Color.Empty, System.Drawing.Drawing2D.LinearGradientMode.Horizontal));
			this.navBarControl1.Styles.AddReplace("ItemDisabled", new DevExpress.Utils.ViewStyleEx("ItemDisabled", "NavBarControl", "Item", (DevExpress.Utils.StyleOptions)((DevExpress.Utils.StyleOptions.StyleEnabled | DevExpress.Utils.StyleOptions.UseForeColor)), true, true, false, DevExpress.Utils.HorzAlignment.Default, DevExpress.Utils.VertAlignment.Default, null, System.Drawing.SystemColors.Control, System.Drawing.SystemColors.ControlDarkDark, System.Drawing.Color.Empty, System.Drawing.Drawing2D.LinearGradientMode.Horizontal));
			this.navBarControl1.Styles.AddReplace("ItemHotTracked", new DevExpress.Utils.ViewStyleEx("ItemHotTracked", "NavBarControl", "Item", DevExpress.Utils.StyleOptions.StyleEnabled, true, true, false, DevExpress.Utils.HorzAlignment.Default, DevExpress.Utils.VertAlignment.Default, null, System.Drawing.SystemColors.Control, System.Drawing.SystemColors.ControlText, System.Drawing.Color.Empty, System.Drawing.Drawing2D.LinearGradientMode.Horizontal));
			this.navBarControl1.Styles.AddReplace("Item", new DevExpress.Utils.ViewStyleEx("Item", "NavBarControl", "", true, true, false, DevExpress.Utils.HorzAlignment.Default, DevExpress.Utils.VertAlignment.Default, null, System.Drawing.SystemColors.Control, System.Drawing.SystemColors.ControlText, System.Drawing.Color.Empty, System.Drawing.Drawing2D.LinearGradientMode.Horizontal));
			this.navBarControl1.TabIndex = 0;
			this.navBarControl1.Text = "navBarControl1";
			this.navBarControl1.View = new DevExpress.XtraNavBar.ViewInfo.FlatViewInfoRegistrator();
			this.navBarControl1.MouseDown += new System.Windows.Forms.MouseEventHandler(this.navBarControl1_MouseDown);
			// 
			// panel2
			// 
			this.panel2.Controls.Add(this.panel3);
			this.panel2.Controls.Add(this.ToolbarPanel);
			this.panel2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel2.Location = new System.Drawing.Point(0, 0);
			this.panel2.Name = "panel2";
			this.panel2.Size = new System.Drawing.Size(240, 280);
			this.panel2.TabIndex = 3;
			// 
			// panel3
			// 
			this.panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.panel3.Controls.Add(this.navBarControl1);
			this.panel3.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel3.Location = new System.Drawing.Point(0, 24);
			this.panel3.Name = "panel3";
			this.panel3.Size = new System.Drawing.Size(240, 256);
			this.panel3.TabIndex = 2;
			// 
			// ToolbarPanel
			// 
			this.ToolbarPanel.Controls.Add(this.EditButton);
			this.ToolbarPanel.Controls.Add(this.DeleteButton);
			this.ToolbarPanel.Controls.Add(this.AddButton);
			this.ToolbarPanel.Dock = System.Windows.Forms.DockStyle.Top;
			this.ToolbarPanel.Location = new System.Drawing.Point(0, 0);
			this.ToolbarPanel.Name = "ToolbarPanel";
			this.ToolbarPanel.Size = new System.Drawing.Size(240, 24);
			this.ToolbarPanel.TabIndex = 1;
			// 
			// EditButton
			// 
			this.EditButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.EditButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.EditButton.ForeColor = System.Drawing.SystemColors.Control;
			this.EditButton.Location = new System.Drawing.Point(48, 0);
			this.EditButton.Name = "EditButton";
			this.EditButton.Size = new System.Drawing.Size(24, 24);
			this.EditButton.TabIndex = 3;
			this.EditButton.TabStop = false;
			this.EditButton.Click += new System.EventHandler(this.EditButton_Click);
			// 
			// DeleteButton
			// 
			this.DeleteButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.DeleteButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.DeleteButton.ForeColor = System.Drawing.SystemColors.Control;
			this.DeleteButton.Location = new System.Drawing.Point(24, 0);
			this.DeleteButton.Name = "DeleteButton";
			this.DeleteButton.Size = new System.Drawing.Size(24, 24);
			this.DeleteButton.TabIndex = 2;
			this.DeleteButton.TabStop = false;
			this.DeleteButton.Click += new System.EventHandler(this.DeleteButton_Click);
			// 
			// AddButton
			// 
			this.AddButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.AddButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.AddButton.ForeColor = System.Drawing.SystemColors.Control;
			this.AddButton.Location = new System.Drawing.Point(0, 0);
			this.AddButton.Name = "AddButton";
			this.AddButton.Size = new System.Drawing.Size(24, 24);
			this.AddButton.TabIndex = 1;
			this.AddButton.TabStop = false;
			this.AddButton.Click += new System.EventHandler(this.AddButton_Click);
			// 
			// LibraryExplorer
			// 
			this.Controls.Add(this.panel2);
			this.Name = "LibraryExplorer";
			this.Size = new System.Drawing.Size(240, 280);
			this.EnabledChanged += new System.EventHandler(this.LibraryExplorer_EnabledChanged);
			((System.ComponentModel.ISupportInitialize)(this.navBarControl1)).EndInit();
			this.panel2.ResumeLayout(false);
			this.panel3.ResumeLayout(false);
			this.ToolbarPanel.ResumeLayout(false);
			this.ResumeLayout(false);

		}

		public bool ShowToolbarPanel
		{
			set
			{
				this.ToolbarPanel.Visible = value;
			}
		}

		public bool EnableToolbarPanel
		{
			set
			{
				this.ToolbarPanel.Enabled = value;
			}
		}

		public LibraryType CurrentLibraryType
		{
			get
			{
				return _CurrentLibraryType;
			}
			set
			{
				_CurrentLibraryType = value;
			}
		}

		public string ActiveGroupName
		{
			// Returns an empty string, not null, when no group is active.
			get 
			{
				if(this.navBarControl1.ActiveGroup != null)
					return this.navBarControl1.ActiveGroup.Caption;

				return "";
			}
			// A name that matches no group is ignored and the active group stays as it was.
			set 
			{
				if(this.navBarControl1.Groups[value] != null)
					this.navBarControl1.ActiveGroup = this.navBarControl1.Groups[value];
			}
		}

		public void PreloadLibraries()
		{
		}

		/// <summary>
		/// Replaces whatever is shown: the bar and both lookup tables are cleared first, so only
		/// lib's group remains afterwards, and a null lib leaves the explorer empty.
		/// </summary>
		public void LoadLibrary(Library lib)
		{
			this.navBarControl1.Groups.Clear();
			this.navBarControl1.Items.Clear();
			this.Groups.Clear();
			this.Links.Clear();

			if(lib != null)
			{
				DevExpress.XtraNavBar.NavBarGroup group;

				// Library already exists in control, might not be populated with our library elements.
				// Remove everything if there is something groupName here.
				if(Groups.ContainsKey(lib.Name))
				{
					group = this.navBarControl1.Groups[lib.Name];
					int i;
					DevExpress.XtraNavBar.NavBarItem item;
					for(i=0;i<group.ItemLinks.Count;i++)
					{
						item = group.ItemLinks[i].Item;
						Links.Remove(item.Name);
					}

					for(;group.ItemLinks.Count>0;this.navBarControl1.Items.Remove(item))
						item = group.ItemLinks[0].Item;
				}
				else
				{
					// Name and Caption are both the library name, so the group can later be found
					// by indexing the bar's Groups with lib.Name.
					group = this.navBarControl1.Groups.Add();
					group.Caption = lib.Name;
					group.Name = lib.Name;
					group.LinksUseSmallImage = true;
					Groups.Add(group.Name,lib);
				}

				foreach(ILibraryElement libItem in lib.Elements)
				{
					// Reference and template elements get their icon overwritten from the shared
					// icon list; other element types keep whatever LibraryIcon they already carry.
					if(libItem is ReferenceLibraryElement)
						libItem.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[0];
					
					if(libItem is TemplateLibraryElement)
						libItem.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[1];

					DevExpress.XtraNavBar.NavBarItem item = this.navBarControl1.Items.Add();
					item.Caption = libItem.Name;
					// For library "Shapes" and element "Circle" the key is "Shapes:Circle". Two
					// elements with the same Name give the same key, and Hashtable.Add below then
					// throws ArgumentException.
					item.Name = group.Name + ":" + item.Caption;
					
					if(libItem.LibraryIcon != null)
					{
						// A new 24x24 bitmap is scaled from the icon, so the element's own image
						// object is not resized.
						Image img = new Bitmap(libItem.LibraryIcon,new Size(24,24));
						item.SmallImage = img;
					}
					
					group.ItemLinks.Add(item);
					Links.Add(item.Name,libItem);
				}
			}

			this.navBarControl1.LinkClicked += new DevExpress.XtraNavBar.NavBarLinkEventHandler(this.navBarItems_LinkClicked);
			this.navBarControl1.AllowSelectedLink = false;
		}

		/// <summary>
		/// Does nothing for a library that is not currently shown; lib must not be null, since its
		/// Name is read first.
		/// </summary>
		public void RemoveLibraryFromExplorer(Library lib) 
		{
			if(Groups.ContainsKey(lib.Name))
			{
				DevExpress.XtraNavBar.NavBarGroup group = this.navBarControl1.Groups[lib.Name];
				int i;
				DevExpress.XtraNavBar.NavBarItem item;
				// Links entries are removed first, while the group's links can still be walked by
				// index.
				for(i=0;i<group.ItemLinks.Count;i++)
				{
					item = group.ItemLinks[i].Item;
					Links.Remove(item.Name);
				}

				// Removes items until the group has no links left; this relies on removing an item
				// from the bar also dropping its link from group.ItemLinks, otherwise Count would
				// never fall to zero.
				for(;group.ItemLinks.Count>0;this.navBarControl1.Items.Remove(item))
					item = group.ItemLinks[0].Item;

				this.navBarControl1.Groups.Remove(this.navBarControl1.Groups[lib.Name]);
				Groups.Remove(lib.Name);
			}
		}

		/// <summary>
		/// Set when the left or right button goes down on an entry and cleared by either button
		/// elsewhere; other mouse buttons leave it unchanged.
		/// </summary>
		LibraryElement _SelectedLibraryElement;
		public LibraryElement SelectedLibraryElement
		{
			get 
			{
				return _SelectedLibraryElement;
			}
		}

		/// <summary>
		/// Hit-tests the press point and branches on the button: the right button reports clicks to
		/// the host, the left button starts a drag for entries.
		/// </summary>
		private void navBarControl1_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			Point p = new Point(e.X,e.Y);
			DevExpress.XtraNavBar.NavBarHitInfo hitInfo = this.navBarControl1.CalcHitInfo(p);

			if(e.Button == MouseButtons.Right)
			{
				// The point is shifted by the nav bar's Left and Top before PointToScreen, and
				// that screen point travels in the event args as Location.
				int x = (e.X + this.navBarControl1.Left);
				int y = (e.Y + this.navBarControl1.Top);

				switch(hitInfo.HitTest)
				{
					case DevExpress.XtraNavBar.NavBarHitTest.HeightResizeBar:
						_SelectedLibraryElement = null;
						break;
					case DevExpress.XtraNavBar.NavBarHitTest.DragBetween:
						_SelectedLibraryElement = null;
						break;
					// A click on empty group area reports a null Library, so the host can tell it
					// apart from a caption or entry click.
					case DevExpress.XtraNavBar.NavBarHitTest.GroupControl:
						_SelectedLibraryElement = null;
						if(LibraryBackgroundClickEvent != null)
							LibraryBackgroundClickEvent(sender, new LibraryClickEventArgs(null,this.navBarControl1.PointToScreen(new Point(x,y))));
						break;
					case DevExpress.XtraNavBar.NavBarHitTest.GroupCaption:
						_SelectedLibraryElement = null;
						// The library comes from Groups by the hit group's name, which LoadLibrary
						// set to the library name.
						if(LibraryBackgroundClickEvent != null)
							LibraryBackgroundClickEvent(sender, new LibraryClickEventArgs((Library)Groups[hitInfo.Group.Name],this.navBarControl1.PointToScreen(new Point(x,y))));
						break;
					case DevExpress.XtraNavBar.NavBarHitTest.GroupContainer:
						_SelectedLibraryElement = null;
						break;
					case DevExpress.XtraNavBar.NavBarHitTest.Glyph:
						_SelectedLibraryElement = null;
						break;

					case DevExpress.XtraNavBar.NavBarHitTest.LinkIndent:
					case DevExpress.XtraNavBar.NavBarHitTest.LinkArea:
					case DevExpress.XtraNavBar.NavBarHitTest.LinkCaption:
						// The element is looked up by the hit item's Name, the same
						// "group:caption" key LoadLibrary stored.
						_SelectedLibraryElement = (LibraryElement)Links[hitInfo.Link.Item.Name];
						if(LibraryItemClickEvent != null)
							LibraryItemClickEvent(sender, new LibraryItemClickEventArgs((Library)Groups[hitInfo.Group.Name],(LibraryElement)Links[hitInfo.Link.Item.Name],this.navBarControl1.PointToScreen(new Point(x,y))));
						break;

					default:
						_SelectedLibraryElement = null;
						break;
				}
			}
			else if(e.Button == MouseButtons.Left)
			{
				switch(hitInfo.HitTest)
				{
					case DevExpress.XtraNavBar.NavBarHitTest.LinkIndent:
					case DevExpress.XtraNavBar.NavBarHitTest.LinkArea:
					case DevExpress.XtraNavBar.NavBarHitTest.LinkCaption:
						_SelectedLibraryElement = (LibraryElement)Links[hitInfo.Link.Item.Name];
						
						ILibraryElement libElement;
						libElement = (ILibraryElement)Links[hitInfo.Link.Item.Name];

						System.Windows.Forms.IDataObject dropData;
						dropData = libElement.DropData;
						// The NavBarLink itself is added to the element's data object, so a drop
						// target can read both the element's own data and the link it came from.
						dropData.SetData(hitInfo.Link);
						System.Windows.Forms.DragDropEffects dropEffect;
						// DoDragDrop does not return until the drop completes or is cancelled, so
						// the finished event below fires only after the target has handled the
						// drop.
						dropEffect = this.DoDragDrop(dropData,System.Windows.Forms.DragDropEffects.All);
						if(dropEffect != DragDropEffects.None)
							if(LibraryItemOnDropFinishedEvent != null)
								LibraryItemOnDropFinishedEvent(sender, new EventArgs());

						// Returning here keeps the selection set by this press.
						return;

					default:
						_SelectedLibraryElement = null;
						break;
				}
			}
		}

		private void AddButton_Click(object sender, System.EventArgs e)
		{
			this.OnAddButtonClicked(EventArgs.Empty);
		}

		private void DeleteButton_Click(object sender, System.EventArgs e)
		{
			this.OnDeleteButtonClicked(EventArgs.Empty);
		}

		private void EditButton_Click(object sender, System.EventArgs e)
		{
			this.OnEditButtonClicked(EventArgs.Empty);
		}

		private void navBarItems_LinkClicked(object sender, DevExpress.XtraNavBar.NavBarLinkEventArgs e)
		{
			System.Diagnostics.Debug.WriteLine("clicked");
		}

		private void navBarItems_ItemChanged(object sender, System.EventArgs e)
		{
			System.Diagnostics.Debug.WriteLine("item changed");
		}

		public void ClearSelectedLink()
		{
			this.navBarControl1.SelectedLink = null;
		}

		/// <summary>
		/// Greys the bar by swapping the background and item text colours in its styles, since
		/// these custom styles set their own colours; enabling restores the designer values.
		/// </summary>
		private void LibraryExplorer_EnabledChanged(object sender, System.EventArgs e)
		{
			if(this.Enabled)
			{
				this.navBarControl1.Styles["GroupBackground"].BackColor = System.Drawing.SystemColors.Window;
				this.navBarControl1.Styles["Item"].ForeColor = System.Drawing.SystemColors.ControlText;
			}
			else
			{
				this.navBarControl1.Styles["GroupBackground"].BackColor = System.Drawing.SystemColors.Control;
				this.navBarControl1.Styles["Item"].ForeColor = System.Drawing.SystemColors.ControlDark;
			}
		}
	}

	/// <summary>
	/// Summary description for LibraryClickEventArgs.
	/// </summary>
	public class LibraryClickEventArgs : System.EventArgs
	{
		/// <summary>
		/// Location is the screen point built by LibraryExplorer; Library is null when the click
		/// landed on empty group area.
		/// </summary>
		private System.Drawing.Point _Location;
		public System.Drawing.Point Location
		{
			get
			{
				return _Location;
			}
		}

		private Library _Library;
		public Library Library
		{
			get
			{
				return _Library;
			}
		}

		public LibraryClickEventArgs(Library library, System.Drawing.Point p)
		{
			_Library = library;
			_Location = p;
		}
	}

	/// <summary>
	/// Summary description for LibraryItemClickEventArgs.
	/// </summary>
	public class LibraryItemClickEventArgs : System.EventArgs
	{
		private Library _Library;
		public Library Library
		{
			get
			{
				return _Library;
			}
		}

		private LibraryElement _LibraryElement;
		public LibraryElement LibraryElement
		{
			get
			{
				return _LibraryElement;
			}
		}

		private System.Drawing.Point _Location;
		public System.Drawing.Point Location
		{
			get
			{
				return _Location;
			}
		}

		/// <summary>
		/// Built on a right-click over an entry, with the library and element looked up by group
		/// and item name, so either can be null if the name is not registered.
		/// </summary>
		public LibraryItemClickEventArgs(Library library, LibraryElement libraryElement, System.Drawing.Point p)
		{
			_Library = library;
			_LibraryElement = libraryElement;
			_Location = p;
		}
	}
}
