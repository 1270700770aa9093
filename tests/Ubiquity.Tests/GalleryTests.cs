/*
 * Checks the Widgets tool box's gallery and the colour popup. The gallery is expected to list the
 * HTML library's eleven widgets, in order, in a single group. A right-click on a widget link must
 * raise LibraryItemClickEvent and select that element. The colour popup must show in a form of its
 * own, hand back the clicked colour and hide itself.
 */
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using DevExpress.XtraNavBar;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Client.Common.ColorSelector;
using Quaratia.Ubiquity.Client.ToolBoxes;
using Xunit;

namespace Ubiquity.Tests
{
	/// <summary>
	/// The widget gallery (LibraryExplorer in the Widgets tool box) and the colour popup.
	/// </summary>
	public class GalleryTests : ClientFixture
	{
		[Fact]
		public void WidgetsShowTheDefaultHtmlLibrary()
		{
			NavBarControl nav = Get<NavBarControl>(Find<LibraryToolbox>(_Client), "navBarControl1");
			Assert.Single(nav.Groups);
			NavLinkCollection links = nav.Groups[0].ItemLinks;
			string[] captions = new string[links.Count];
			for (int i = 0; i < links.Count; i++)
				captions[i] = links[i].Caption;
			Assert.Equal(new string[] { "Image", "Text Panel", "Hyperlink", "Rectangle", "Button", "Text Field",
				"Text Area", "Droplist", "List Box", "Checkbox", "Radio Button" }, captions);
		}

		[Fact]
		public void ClickingAWidgetRaisesTheItemClickWithItsElement()
		{
			LibraryExplorer explorer = Get<LibraryExplorer>(Find<LibraryToolbox>(_Client), "LibraryExplorer");
			NavBarControl nav = Get<NavBarControl>(explorer, "navBarControl1");
			Point p = Point.Empty;
			// Scans down at x = 60 in 2-pixel steps and stops at the first link captioned Button.
			// If none is found, p stays empty and the click lands at (0, 0).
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
			Assert.Same(_Client.Document.HtmlLibrary, clicked.Library);
			// The click also makes the clicked element the explorer's selection.
			Assert.Same(clicked.LibraryElement, explorer.SelectedLibraryElement);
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
				// The popup is hosted in a form of its own, not inside its owner.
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
				// The owner is disposed even if an assert fails, which takes the popup inside it
				// with it.
				owner.Dispose();
			}
		}
	}
}
