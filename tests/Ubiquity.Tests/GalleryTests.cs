using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using DevExpress.XtraNavBar;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Client;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Client.Common.ColorSelector;
using Quaratia.Ubiquity.Client.ToolBoxes;
using Xunit;

namespace Ubiquity.Tests
{
	/// <summary>
	/// The widget gallery (LibraryExplorer in the Widgets tool box) and the colour popup.
	/// </summary>
	public class GalleryTests
	{
		public GalleryTests()
		{
			ApplicationFiles.Initialize();
		}

		static C Get<C>(Control parent, string name) where C : Control
		{
			return (C)parent.Controls.Find(name, true)[0];
		}

		/// <summary>
		/// The program's main window with its Widgets tool box, shown so that its controls are laid
		/// out.
		/// </summary>
		static LibraryToolbox ShowWidgets(MainForm client)
		{
			LibraryToolbox box = null;
			foreach (object toolBox in client.ToolBoxes)
				if (toolBox is LibraryToolbox)
					box = (LibraryToolbox)toolBox;
			client.Show();
			Application.DoEvents();
			return box;
		}

		[Fact]
		public void WidgetsShowTheDefaultHtmlLibrary()
		{
			MainForm client = Program.CreateClient();
			try
			{
				NavBarControl nav = Get<NavBarControl>(ShowWidgets(client), "navBarControl1");
				Assert.Equal(1, nav.Groups.Count);
				NavLinkCollection links = nav.Groups[0].ItemLinks;
				string[] captions = new string[links.Count];
				for (int i = 0; i < links.Count; i++)
					captions[i] = links[i].Caption;
				Assert.Equal(new string[] { "Image", "Text Panel", "Hyperlink", "Rectangle", "Button", "Text Field",
					"Text Area", "Droplist", "List Box", "Checkbox", "Radio Button" }, captions);
			}
			finally
			{
				client.Dispose();
			}
		}

		[Fact]
		public void ClickingAWidgetRaisesTheItemClickWithItsElement()
		{
			MainForm client = Program.CreateClient();
			try
			{
				LibraryExplorer explorer = Get<LibraryExplorer>(ShowWidgets(client), "LibraryExplorer");
				NavBarControl nav = Get<NavBarControl>(explorer, "navBarControl1");
				Point p = Point.Empty;
				for (int y = 0; y < nav.Height && p.IsEmpty; y += 2)
				{
					NavBarHitInfo hit = nav.CalcHitInfo(new Point(60, y));
					if (hit.Link != null && hit.Link.Caption == "Button")
						p = new Point(60, y);
				}
				LibraryItemClickEventArgs clicked = null;
				explorer.LibraryItemClickEvent += delegate(object sender, LibraryItemClickEventArgs e) { clicked = e; };
				// The nav bar's own mouse-down, as a right click at the link raises it.
				typeof(Control).GetMethod("OnMouseDown", BindingFlags.Instance | BindingFlags.NonPublic)
					.Invoke(nav, new object[] { new MouseEventArgs(MouseButtons.Right, 1, p.X, p.Y, 0) });
				Assert.NotNull(clicked);
				Assert.Equal("Button", clicked.LibraryElement.Name);
				Assert.Same(client.Document.HtmlLibrary, clicked.Library);
				Assert.Same(clicked.LibraryElement, explorer.SelectedLibraryElement);
			}
			finally
			{
				client.Dispose();
			}
		}

		[Fact]
		public void ColourPopupHandsBackThePickedColour()
		{
			Form owner = new Form();
			NonFocusingPopupControlContainer popup = new NonFocusingPopupControlContainer();
			ColorSelectorPanel panel = new ColorSelectorPanel();
			popup.Size = panel.Size;
			popup.Controls.Add(panel);
			owner.Controls.Add(popup);
			Color picked = Color.Empty;
			panel.ColorSelected += delegate(object sender, ColorSelectedEventArgs e)
			{
				picked = e.Color;
				popup.HidePopup();
			};
			try
			{
				owner.Show();
				popup.ShowPopup(owner.PointToScreen(new Point(10, 10)));
				Application.DoEvents();
				Assert.True(popup.Visible);
				Assert.NotSame(owner, popup.FindForm());
				int n = 0;
				foreach (Control c in panel.Controls)
					if (c is ColorButton && n++ == 2)
						((ColorButton)c).PerformClick();
				Assert.Equal(ColorSelectorPanel.Colors[2], picked);
				Assert.False(popup.Visible);
			}
			finally
			{
				owner.Dispose();
			}
		}
	}
}
