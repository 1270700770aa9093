/*
 * Renders a page's widgets to HTML, to a bitmap and, through the prototype, to a folder of files.
 * It checks the output for inch positions, option text, button values, formatting tags, pixel
 * colours and generated scripts. Bitmaps here are 96 pixels per inch, so 0.5 inches is pixel 48.
 * The prototype test writes its own template files and an executable on the PATH before Render,
 * then waits for that executable to record the file it was asked to open.
 */
using System;
using System.Drawing;
using System.IO;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Xunit;

namespace Ubiquity.Tests
{
	public class CoreRenderingTests
	{
		[Fact]
		public void PageObjectsRenderToHtmlAndToABitmap()
		{
			DesignDocument doc = CoreSetup.NewDocument();
			Page home = doc.DepthFirstPageList[0];
			Quaratia.Ubiquity.DocumentModel.Objects.Button ok = CoreSetup.Place(new Quaratia.Ubiquity.DocumentModel.Objects.Button(doc), home, 0.5f, 0.5f, 1, 0.3f);
			ok.Text = "Order";
			// The frame spans 0.25 to 2.25 inches across and 1 to 2 down. Its right and bottom
			// edges bound the page bitmap.
			RectangleObject frame = CoreSetup.Place(new RectangleObject(doc), home, 0.25f, 1, 2, 1);
			// With zero border width the border is still drawn in red: pixel (24, 144) is 0.25
			// inches across, the left edge, and 1.5 inches down, its middle.
			frame.BorderWidth = 0;
			frame.BorderColor = Color.Red;
			doc.Annotate(frame);

			RichTextPanel notes = CoreSetup.Place(new RichTextPanel(doc), home, 3, 0.5f, 1, 0.5f);
			// The bold group around "now" must come out as a strong element.
			notes.Rtf = @"{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0\fs20 Pay {\b now}\par}";
			ListBox list = CoreSetup.Place(new ListBox(doc), home, 1.5f, 0.5f, 0.75f, 0.4f);
			list.FillColor = Color.Red;
			// Braces in the option text must reach the HTML unchanged.
			list.Options.Add(new SelectObject(doc, "a{x}", false));

			// Styles keep a decimal point under a culture with a decimal comma.
			System.Globalization.CultureInfo culture = System.Threading.Thread.CurrentThread.CurrentCulture;
			System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
			HtmlRenderingContext hrc = new HtmlRenderingContext();
			try
			{
				home.Diagram.Render(new DiagramRenderingContext(hrc, DiagramRenderType.Html));
			}
			finally
			{
				// Restored even if Render throws, so later code keeps the thread's own culture.
				System.Threading.Thread.CurrentThread.CurrentCulture = culture;
			}
			string html = hrc.Html.ToString();
			Assert.Contains("left:1.5in", html);
			Assert.Contains("<OPTION >a{x}</OPTION>", html);
			Assert.Contains("type=submit value=\"Order\"", html);
			// The id in the HTML is the one the context hands out for the button.
			Assert.Contains("id=" + hrc.GetScriptObjectId(null, ok), html);
			Assert.Contains("<strong>now</strong>", html);
			// Removed straight from the collection, so the bitmap is bounded by the other three
			// objects: 2.25 by 2 inches.
			home.Diagram.DiagramObjects.Remove(notes);

			Bitmap page = (Bitmap) home.Diagram.RenderBitmap(false, true);
			// 2.25 × 96 = 216, plus one gives 217 pixels wide; 2 × 96 + 1 gives 193 high.
			Assert.Equal(2.25 * 96 + 1, page.Width);
			Assert.Equal(2 * 96 + 1, page.Height);
			Assert.Equal(Color.Red.ToArgb(), page.GetPixel(24, 96 + 48).ToArgb());
			// (10, 10) lies outside every object, on the white background.
			Assert.Equal(Color.White.ToArgb(), page.GetPixel(10, 10).ToArgb());
			// (156, 78) is 1.625 inches across and 0.8125 down, inside the red-filled list box
			// (1.5 to 2.25 by 0.5 to 0.9).
			Assert.Equal(Color.Red.ToArgb(), page.GetPixel(156, 78).ToArgb());
			using (Graphics gfx = Graphics.FromImage(page))
			{
				// Inch units make the selection border use the same coordinates as the diagram.
				gfx.PageUnit = GraphicsUnit.Inch;
				frame.DrawSelectionBorder(gfx);
			}
			// (20, 92) lies just above and left of the frame's top-left corner at (24, 96), where
			// the selection border draws black.
			Assert.Equal(Color.Black.ToArgb(), page.GetPixel(20, 92).ToArgb());

			home.Diagram.ShowFootnotes = true;
			Bitmap cropped = (Bitmap) home.Diagram.RenderBitmap(true, false);
			Assert.True(cropped.Width < page.Width);
			Assert.Equal(Color.Yellow.ToArgb(), cropped.GetPixel(4, (int) (0.5 * 96) + 4).ToArgb());
		}

		[Fact]
		public void ButtonLabelIsDrawnInsideTheButton()
		{
			DesignDocument doc = CoreSetup.NewDocument();
			Page home = doc.DepthFirstPageList[0];
			CoreSetup.Place(new Quaratia.Ubiquity.DocumentModel.Objects.Button(doc), home, 0.5f, 0.5f, 1, 0.3f).Text = "Order";

			// The button covers pixels 48 to 144 across and 48 to 77 down; its border is left out.
			Bitmap page = (Bitmap) home.Diagram.RenderBitmap(false, true);
			// Counts pixels with brightness under 0.3, four pixels inside each edge so the border
			// is not counted. More than 20 means the label was drawn there.
			int dark = 0;
			for (int x = 52; x < 140; x++)
				for (int y = 52; y < 73; y++)
					if (page.GetPixel(x, y).GetBrightness() < 0.3f)
						dark++;
			Assert.True(dark > 20, dark + " dark pixels");
		}

		[Fact]
		public void PrototypeRenderWritesFramesetSiteTreePagesAndScriptsIntoTheFolder()
		{
			DesignDocument doc = CoreSetup.NewDocument();
			// The document name sets the start file's name, Shop_Start.html.
			doc.Name = "Shop";
			Page home = doc.DepthFirstPageList[0];
			Quaratia.Ubiquity.DocumentModel.Objects.Button ok = CoreSetup.Place(new Quaratia.Ubiquity.DocumentModel.Objects.Button(doc), home, 0.5f, 0.5f, 1, 0.3f);
			ok.Text = "Order";
			doc.Annotate(ok).Label = "Order button";

			// Render takes its templates from Prototype_Files under the settings path. The test
			// writes minimal ones: a frameset whose main frame gets the first page's path, and a
			// script template with one part per page and one per annotated element.
			string files = Path.Combine(ApplicationFiles.SettingsPath, "Prototype_Files");
			Directory.CreateDirectory(Path.Combine(files, "Resources"));
			File.WriteAllText(Path.Combine(files, "Resources", "doc.gif"), "GIF89a");
			File.WriteAllText(Path.Combine(files, "FrameTemplate.html"), "<FRAMESET><FRAME src=\"SiteTree.html\"><FRAME name=mainFrame src=\"{Ubiquity:FirstPage.Path}\"></FRAMESET>");
			File.WriteAllText(Path.Combine(files, "PrototypeTemplate.xml"), "<Prototype><Page_Each><![CDATA[page('{Ubiquity:Page:ID}');]]></Page_Each><Element_Each><![CDATA[note('{Ubiquity:Element:ID}','{Ubiquity:Element:Label}');]]></Element_Each></Prototype>");

			// The prototype opens in the browser named iexplore; a stand-in on the PATH notes what it is given.
			string bin = Path.Combine(ApplicationFiles.TemporaryPath, "bin");
			Directory.CreateDirectory(bin);
			string opened = Path.Combine(ApplicationFiles.TemporaryPath, "opened.txt");
			// The script writes its first argument to opened.txt, so the path the prototype opens
			// can be read back.
			File.WriteAllText(Path.Combine(bin, "iexplore"), "#!/bin/sh\necho \"$1\" > '" + opened + "'\n");
			// Made executable with chmod, and put first on the PATH with the ':' separator used on
			// Unix.
			System.Diagnostics.Process.Start("chmod", "+x " + Path.Combine(bin, "iexplore")).WaitForExit();
			Environment.SetEnvironmentVariable("PATH", bin + ":" + Environment.GetEnvironmentVariable("PATH"));

			string dest = Path.Combine(ApplicationFiles.TemporaryPath, "proto");
			Directory.CreateDirectory(dest);
			// Render writes into DestinationFolder, which is created beforehand.
			doc.Prototype.DestinationFolder = dest;
			doc.Prototype.Render();

			// The first page's path placeholder became Home.html.
			Assert.Contains("src=\"Home.html\"", File.ReadAllText(Path.Combine(dest, "Shop_Start.html")));
			Assert.Contains("Page 3.html", File.ReadAllText(Path.Combine(dest, "SiteTree.html")));
			Assert.True(File.Exists(Path.Combine(dest, "Resources", "doc.gif")));
			string homeHtml = File.ReadAllText(Path.Combine(dest, "Home.html"));
			Assert.Contains("value=\"Order\"", homeHtml);
			// The script tag sits just before </BODY> and points into the page's own _files
			// folder.
			Assert.Contains("<SCRIPT src=\"Home_files/ubiquity_script.js\"></SCRIPT></BODY>", homeHtml);
			Assert.True(File.Exists(Path.Combine(dest, "Page 2.html")));
			// Page_Each ran once for Home and Element_Each once for the annotated button, which
			// has id u0 and its label.
			Assert.Equal("page('Home');note('u0','Order button');", File.ReadAllText(Path.Combine(dest, "Home_files", "ubiquity_script.js")));
			// Polls up to 50 times, 100 ms apart (about five seconds), since the script may finish
			// after Render returns.
			for (int i = 0; i < 50 && !File.Exists(opened); i++)
				System.Threading.Thread.Sleep(100);
			Assert.Equal(Path.Combine(dest, "Shop_Start.html"), File.ReadAllText(opened).Trim());
		}
	}
}
