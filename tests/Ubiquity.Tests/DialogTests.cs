/*
 * Drives the client's dialogs through the menus and commands that open them, and checks what each
 * dialog writes back into the document or onto disk. Answers are queued before the call that opens
 * the dialog. The constructor starts a timer that closes any visible message box and records its
 * text in _Messages. Tests can therefore assert how many refusals or errors appeared and what they
 * said. RunOnElement reaches library commands the way a right-click on a tool box entry does.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using DevExpress.XtraNavBar;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Client.ToolBoxes;
using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.Component.Commands;
using Quaratia.Ubiquity.Component.Dialogs;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.Libraries;
using Xunit;
using ImageBox = Quaratia.Ubiquity.DocumentModel.Objects.ImageBox;
using WidgetButton = Quaratia.Ubiquity.DocumentModel.Objects.Button;

namespace Ubiquity.Tests
{
	/// <summary>
	/// The dialogs as their callers open them; each modal dialog is answered from a timer once it
	/// shows, and message boxes are counted and closed.
	/// </summary>
	public class DialogTests : ClientFixture
	{
		/// <summary>
		/// A Windows Forms timer ticks only while messages are pumped. That happens inside a modal
		/// loop or at Application.DoEvents, which is why tests call DoEvents after a command that
		/// may end in a message box.
		/// </summary>
		Timer _MessageCloser = new Timer();
		List<string> _Messages = new List<string>();

		public DialogTests()
		{
			_MessageCloser.Interval = 50;
			_MessageCloser.Tick += delegate
			{
				// Closing a form changes Application.OpenForms. The handler therefore returns
				// after one box rather than keep enumerating, and a second box is caught on a
				// later tick.
				foreach (Form form in Application.OpenForms)
					if (form.GetType().Name == "MessageBoxForm" && form.Visible)
					{
						// The message box is found as a form by its type name, and its text is
						// read from the non-public field msgbox_text.
						_Messages.Add((string)form.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form));
						form.Close();
						return;
					}
			};
			_MessageCloser.Start();
		}

		public override void Dispose()
		{
			// Disposing the timer stops it, so no tick runs once the base fixture has torn down
			// its forms.
			_MessageCloser.Dispose();
			base.Dispose();
		}

		/// <summary>
		/// Right-clicks the element in the tool box's library and runs the command of its context
		/// menu as the menu item does.
		/// </summary>
		void RunOnElement(ToolBoxBase box, string element, string command)
		{
			_Client.BringToFront((IToolBox)box);
			// Pumping messages after bringing the tool box forward lets the nav bar lay out, so
			// the hit tests below see link positions.
			Application.DoEvents();
			NavBarControl nav = Find<NavBarControl>(box);
			// Scans down the nav bar at x = 40 in 2-pixel steps. The first link whose caption
			// matches gets a right-button mouse-down through the protected handler. If none
			// matches, no click is sent and the command still runs.
			for (int y = 0; y < nav.Height; y += 2)
			{
				NavBarHitInfo hit = nav.CalcHitInfo(new Point(40, y));
				if (hit.Link != null && hit.Link.Caption == element)
				{
					typeof(Control).GetMethod("OnMouseDown", BindingFlags.Instance | BindingFlags.NonPublic)
						.Invoke(nav, new object[] { new MouseEventArgs(MouseButtons.Right, 1, 40, y, 0) });
					break;
				}
			}
			CommandInfo info = box.Resources.GetCommandFromName(command).Info;
			// The command is run through CommandInfo's non-public Execute with a null argument, as
			// its menu item would run it.
			typeof(CommandInfo).GetMethod("Execute", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(info, new object[] { null });
		}

		[Fact]
		public void ReferenceAndTemplateAreRenamedAndAnEmptyNameIsRefused()
		{
			DesignDocument doc = _Client.Document;
			// As the tool boxes' Add makes them
			Reference reference = new Reference(doc);
			reference.Name = "Header";
			ReferenceLibraryElement referenceElement = new ReferenceLibraryElement(doc);
			referenceElement.ContainedReference = reference;
			doc.ReferenceLibrary.AddElement(referenceElement);
			referenceElement.Name = "Header";
			Template template = new Template(doc);
			template.Name = "Layout";
			TemplateLibraryElement templateElement = new TemplateLibraryElement(doc);
			templateElement.ContainedTemplate = template;
			doc.TemplateLibrary.AddElement(templateElement);
			templateElement.Name = "Layout";
			// Both tool boxes are refreshed so that the new reference and template appear as links
			// RunOnElement can find.
			_Client.RequestReferenceRefresh();
			TemplateToolbox templates = Find<TemplateToolbox>(_Client);
			Find<LibraryExplorer>(templates).LoadLibrary(doc.TemplateLibrary);

			Answer<NameChangeDialog>(d => Get<TextBox>(d, "NameTextBox").Text = "Page Header");
			RunOnElement(Find<ReferenceToolbox>(_Client), "Header", "RenameRefLibElement");
			Assert.Equal("Page Header", referenceElement.Name);
			Assert.Equal("Page Header", reference.Name);

			string shown = null;
			Answer<NameChangeDialog>(d =>
			{
				shown = Get<TextBox>(d, "NameTextBox").Text;
				Get<TextBox>(d, "NameTextBox").Text = "";
			});
			RunOnElement(templates, "Layout", "RenameTempLibElement");
			Application.DoEvents();
			// The dialog opened on the current name. Clearing it produced exactly one message and
			// left the template's name unchanged.
			Assert.Equal("Layout", shown);
			Assert.Single(_Messages);
			Assert.Equal("Layout", template.Name);
		}

		[Fact]
		public void CustomSelectListGetsItsOptionsAndAnEmptyFieldNameIsRefused()
		{
			DesignDocument doc = new DesignDocument();
			CustomFieldsDialog fields = new CustomFieldsDialog(doc, "Quaratia::DiagramObject");
			fields.Show();
			Get<TextBox>(fields, "FieldNameTextBox").Text = "Colour";
			Get<ComboBox>(fields, "DataTypeComboBox").SelectedItem = "SelectList";
			Get<Button>(fields, "AddButton").PerformClick();
			ListView keys = Get<ListView>(fields, "KeysListView");
			// The newly added field is taken as the last row of the keys list, and selecting it
			// enables the select-list editor.
			keys.Items[keys.Items.Count - 1].Selected = true;

			Answer<SelectListEditor>(d => Get<TextBox>(d, "ListTextBox").Text = "Red\r\nGreen\r\n\r\nBlue");
			Get<Button>(fields, "EditSelectListButton").PerformClick();
			DocumentPropertyKey key = doc.GetPropertyKey("Quaratia::DiagramObject");
			// The select-list text is stored verbatim, blank line included.
			Assert.Equal("Red\r\nGreen\r\n\r\nBlue", key.GetPropertySelectListText("Colour"));

			string shown = null;
			Answer<NameChangeDialog>(d =>
			{
				shown = Get<TextBox>(d, "NameTextBox").Text;
				Get<TextBox>(d, "NameTextBox").Text = "";
			});
			Get<Button>(fields, "renameButton").PerformClick();
			Application.DoEvents();
			// An empty field name is refused with one message, and Colour stays among the key
			// names.
			Assert.Equal("Colour", shown);
			Assert.Single(_Messages);
			Assert.Contains("Colour", key.KeyNames);
			fields.Close();
		}

		[Fact]
		public void LinkTargetIsEditedToAnotherPage()
		{
			DesignDocument doc = new DesignDocument();
			WidgetButton widget = new WidgetButton(doc);
			doc.Sitemap.RootPage.Diagram.DiagramObjects.Add(widget);
			Link link = widget.AddLink();
			Page[] pages = doc.DepthFirstPageList;
			LinkEditor editor = new LinkEditor();

			// A link without targets opens the editor on a new one at once.
			Answer<TargetEditor>(d => Get<ListBox>(d, "PageListBox").SelectedIndex = 2);
			editor.CurrentLink = link;
			Assert.Equal("page://" + pages[2].UniqueIdentifier, link.Targets[0].Hyperlink);

			Answer<TargetEditor>(d =>
			{
				// The editor reopens with the current target's page, index 2, selected.
				Assert.Equal(2, Get<ListBox>(d, "PageListBox").SelectedIndex);
				Get<ListBox>(d, "PageListBox").SelectedIndex = 3;
				Get<CheckBox>(d, "PageNameCheckBox").Checked = false;
				Get<TextBox>(d, "TextTextBox").Text = "Next step";
			});
			editor.EditTarget();
			Assert.Single(link.Targets);
			Assert.Equal(pages[3].Name + ".html", link.Targets[0].HyperlinkDisplay);
			Assert.Equal("Next step", link.Targets[0].Text);

			// Another link leaves no target of the old one to move.
			Link other = widget.AddLink();
			other.AddTarget();
			editor.CurrentLink = other;
			// No assertion follows. The test passes if MoveTargetUp throws nothing when the only
			// target belongs to the new link.
			editor.MoveTargetUp();
		}

		[Fact]
		public void GeneratePrototypeWritesIntoTheChosenFolderThenFailsToStartTheBrowser()
		{
			// The program's settings as a first run copies them
			string files = Path.Combine(ApplicationFiles.SettingsPath, "Prototype_Files");
			string shipped = Path.Combine(Path.GetDirectoryName(typeof(DialogTests).Assembly.Location), "DefaultSettings");
			foreach (string file in Directory.GetFiles(Path.Combine(shipped, "Prototype_Files"), "*", SearchOption.AllDirectories))
			{
				// 16 is the length of "Prototype_Files" plus one, so the copy keeps only the path
				// below that folder, without its leading separator.
				string copy = Path.Combine(files, file.Substring(file.IndexOf("Prototype_Files") + 16));
				Directory.CreateDirectory(Path.GetDirectoryName(copy));
				File.Copy(file, copy, true);
			}
			string folder = Path.Combine(ApplicationFiles.TemporaryPath, "proto");
			Directory.CreateDirectory(folder);
			_Client.Document.Name = "Shop";
			ImageBox image = new ImageBox(_Client.Document);
			image.DisplayedImage = new Bitmap(8, 8);
			_Client.Document.Sitemap.RootPage.Diagram.DiagramObjects.Add(image);
			Answer<PrototypeDialog>(d =>
			{
				// A Windows path, as the dialog's default is
				Get<TextBox>(d, "FolderTextBox").Text = ApplicationFiles.TemporaryPath + "\\proto\\";
				Get<CheckBox>(d, "AnnotationsCheckBox").Checked = false;
			});
			string path = Environment.GetEnvironmentVariable("PATH");
			// PATH is narrowed so that no browser can be started. It is restored right after the
			// menu command returns.
			Environment.SetEnvironmentVariable("PATH", "/usr/bin:/bin");
			Menu("&Generate", "&Prototype");
			Environment.SetEnvironmentVariable("PATH", path);
			Application.DoEvents();
			// The folder was typed with a trailing backslash but is stored without it.
			Assert.Equal(ApplicationFiles.TemporaryPath + "\\proto", _Client.Document.Prototype.DestinationFolder);
			Assert.False(_Client.Document.Prototype.ShowAnnotations);
			// The shipped templates' script and resources, written into the chosen folder
			Assert.Contains("highlight(\"Home\")", File.ReadAllText(Path.Combine(folder, "Home_files", "ubiquity_script.js")));
			Assert.True(File.Exists(Path.Combine(folder, "Resources", "plus.gif")));
			// The image widget's file, in the page's folder
			string[] images = Directory.GetFiles(Path.Combine(folder, "Home_files"), "*.png");
			Assert.Single(images);
			// The page refers to its image by a relative path with a backslash separator.
			Assert.Contains("src=\"Home_files\\" + Path.GetFileName(images[0]) + "\"", File.ReadAllText(Path.Combine(folder, "Home.html")));
			// No browser named iexplore here: the generator's own error message
			Assert.Single(_Messages);
		}

		[Fact]
		public void SpecificationRefusesABareFileName()
		{
			Answer<ReportDialog>(d => Get<TextBox>(d, "PathTextBox").Text = "Site.doc");
			Menu("&Generate", "&Specification");
			Application.DoEvents();
			// A bare file name with no folder is refused with this exact text, and nothing else is
			// shown.
			Assert.Equal(new[] { "The destination path is not valid.\nPlease try again." }, _Messages);
		}

		[Fact]
		public void PrintShowsThePagesDiagram()
		{
			WidgetButton widget = new WidgetButton(_Client.Document);
			widget.SetSize(new SizeF(2, 0.5f));
			widget.Move(new SizeF(1, 1));
			_Client.Document.Sitemap.RootPage.Diagram.DiagramObjects.Add(widget);
			Bitmap page = null;
			// The preview is copied into a new Bitmap while the dialog is still open, and the
			// print is then cancelled.
			Answer<PrintDiagramDialog>(d => page = new Bitmap(Get<PictureBox>(d, "DiagramPreview").Image), "ButtonCancel");
			Menu("&Wireframe", "&Print");
			// Hundredths of an inch, inside one-inch margins: the widget spans 2 to 4 inches
			// across and 2 to 2.5 down the page.
			Assert.Equal(Color.White.ToArgb(), page.GetPixel(150, 150).ToArgb());
			// 150 hundredths is 1.5 inches, left of the widget, so white. (300, 225) is 3 inches
			// across and 2.25 down, inside the widget.
			Assert.NotEqual(Color.White.ToArgb(), page.GetPixel(300, 225).ToArgb());
		}
	}
}
