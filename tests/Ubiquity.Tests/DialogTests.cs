using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using DevExpress.XtraNavBar;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Client;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Client.ToolBoxes;
using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.Component.Commands;
using Quaratia.Ubiquity.Component.Dialogs;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.Libraries;
using Xunit;
using DiagramEditor = Quaratia.Ubiquity.Client.Common.DiagramEditor.DiagramEditor;
using WidgetButton = Quaratia.Ubiquity.DocumentModel.Objects.Button;

namespace Ubiquity.Tests
{
	/// <summary>
	/// The dialogs as their callers open them; each modal dialog is answered from a timer once it
	/// shows, and message boxes are counted and closed.
	/// </summary>
	public class DialogTests : IDisposable
	{
		Timer _MessageCloser = new Timer();
		int _Messages;

		public DialogTests()
		{
			// An existing Libraries folder tells Initialize the default settings were copied before.
			Directory.CreateDirectory(Path.Combine(Application.LocalUserAppDataPath, "Libraries"));
			ApplicationFiles.Initialize();
			_MessageCloser.Interval = 50;
			_MessageCloser.Tick += delegate
			{
				foreach (Form form in Application.OpenForms)
					if (form.GetType().Name == "MessageBoxForm" && form.Visible)
					{
						_Messages++;
						form.Close();
						return;
					}
			};
			_MessageCloser.Start();
		}

		public void Dispose()
		{
			_MessageCloser.Dispose();
		}

		/// <summary>
		/// Answers the next dialog of type T once it shows: fill sets its controls, then the
		/// button is clicked.
		/// </summary>
		static void Answer<T>(Action<T> fill, string button = "ButtonOK") where T : Form
		{
			Timer timer = new Timer();
			timer.Interval = 50;
			timer.Tick += delegate
			{
				foreach (Form form in Application.OpenForms)
					if (form is T && form.Visible)
					{
						timer.Stop();
						fill((T)form);
						Get<Button>(form, button).PerformClick();
						return;
					}
			};
			timer.Start();
		}

		static C Get<C>(Control parent, string name) where C : Control
		{
			return (C)parent.Controls.Find(name, true)[0];
		}

		static C Find<C>(Control parent) where C : Control
		{
			foreach (Control child in parent.Controls)
			{
				C found = child as C ?? Find<C>(child);
				if (found != null)
					return found;
			}
			return null;
		}

		static void ClickMenu(Form client, string menu, string item)
		{
			foreach (ToolStripMenuItem top in client.MainMenuStrip.Items)
				if (top.Text.Replace("&", "") == menu)
					foreach (ToolStripItem sub in top.DropDownItems)
						if (sub.Text.Replace("&", "") == item)
							sub.PerformClick();
		}

		static MainForm ShowClient()
		{
			MainForm client = Program.CreateClient();
			client.Show();
			Application.DoEvents();
			return client;
		}

		/// <summary>
		/// Right-clicks the element in the tool box's library and runs the command of its context
		/// menu as the menu item does.
		/// </summary>
		static void RunOnElement(MainForm client, ToolBoxBase box, string element, string command)
		{
			client.BringToFront((IToolBox)box);
			Application.DoEvents();
			NavBarControl nav = Find<NavBarControl>(box);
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
			typeof(CommandInfo).GetMethod("Execute", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(info, new object[] { null });
		}

		[Fact]
		public void ReferenceAndTemplateAreRenamedAndAnEmptyNameIsRefused()
		{
			MainForm client = ShowClient();
			DesignDocument doc = client.Document;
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
			client.RequestReferenceRefresh();
			TemplateToolbox templates = Find<TemplateToolbox>(client);
			Find<LibraryExplorer>(templates).LoadLibrary(doc.TemplateLibrary);

			Answer<NameChangeDialog>(d => Get<TextBox>(d, "NameTextBox").Text = "Page Header");
			RunOnElement(client, Find<ReferenceToolbox>(client), "Header", "RenameRefLibElement");
			Assert.Equal("Page Header", referenceElement.Name);
			Assert.Equal("Page Header", reference.Name);

			string shown = null;
			Answer<NameChangeDialog>(d =>
			{
				shown = Get<TextBox>(d, "NameTextBox").Text;
				Get<TextBox>(d, "NameTextBox").Text = "";
			});
			RunOnElement(client, templates, "Layout", "RenameTempLibElement");
			Application.DoEvents();
			Assert.Equal("Layout", shown);
			Assert.Equal(1, _Messages);
			Assert.Equal("Layout", template.Name);
			client.Dispose();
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
			keys.Items[keys.Items.Count - 1].Selected = true;

			Answer<SelectListEditor>(d => Get<TextBox>(d, "ListTextBox").Text = "Red\r\nGreen\r\n\r\nBlue");
			Get<Button>(fields, "EditSelectListButton").PerformClick();
			DocumentPropertyKey key = doc.GetPropertyKey("Quaratia::DiagramObject");
			Assert.Equal("Red\r\nGreen\r\n\r\nBlue", key.GetPropertySelectListText("Colour"));

			string shown = null;
			Answer<NameChangeDialog>(d =>
			{
				shown = Get<TextBox>(d, "NameTextBox").Text;
				Get<TextBox>(d, "NameTextBox").Text = "";
			});
			Get<Button>(fields, "renameButton").PerformClick();
			Application.DoEvents();
			Assert.Equal("Colour", shown);
			Assert.Equal(1, _Messages);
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
				Assert.Equal(2, Get<ListBox>(d, "PageListBox").SelectedIndex);
				Get<ListBox>(d, "PageListBox").SelectedIndex = 3;
				Get<CheckBox>(d, "PageNameCheckBox").Checked = false;
				Get<TextBox>(d, "TextTextBox").Text = "Next step";
			});
			editor.EditTarget();
			Assert.Single(link.Targets);
			Assert.Equal(pages[3].Name + ".html", link.Targets[0].HyperlinkDisplay);
			Assert.Equal("Next step", link.Targets[0].Text);
		}

		[Fact]
		public void GridChangesStyleSizeAndSnapForThisAndTheNextRun()
		{
			GridStyle style = UbiquityRegistry.GridStyle;
			SizeF size = UbiquityRegistry.GridSize;
			bool snap = UbiquityRegistry.SnapToGrid;
			MainForm client = ShowClient();
			Answer<WireframeEditorGridDialog>(d =>
			{
				Get<ComboBox>(d, "StyleComboBox").SelectedItem = GridStyle.Dots;
				Get<NumericUpDown>(d, "WidthUpDown").Value = 0.5m;
				Get<NumericUpDown>(d, "HeightUpDown").Value = 0.375m;
				Get<CheckBox>(d, "SnapCheckBox").Checked = !snap;
			});
			ClickMenu(client, "Wireframe", "Grid");
			DiagramEditor changed = Find<DiagramEditor>(client);
			client.Dispose();
			MainForm next = ShowClient();
			foreach (DiagramEditor editor in new DiagramEditor[] { changed, Find<DiagramEditor>(next) })
			{
				Assert.Equal(GridStyle.Dots, editor.GridStyle);
				Assert.Equal(new SizeF(0.5f, 0.375f), editor.GridSize);
				Assert.Equal(!snap, editor.SnapToGrid);
			}
			next.Dispose();
			UbiquityRegistry.GridStyle = style;
			UbiquityRegistry.GridSize = size;
			UbiquityRegistry.SnapToGrid = snap;
		}

		[Fact]
		public void GeneratePrototypeWritesIntoTheChosenFolderThenFailsToStartTheBrowser()
		{
			// The program's settings as a first run copies them
			string files = Path.Combine(ApplicationFiles.SettingsPath, "Prototype_Files");
			string shipped = Path.Combine(Path.GetDirectoryName(typeof(DialogTests).Assembly.Location), "DefaultSettings");
			foreach (string file in Directory.GetFiles(Path.Combine(shipped, "Prototype_Files"), "*", SearchOption.AllDirectories))
			{
				string copy = Path.Combine(files, file.Substring(file.IndexOf("Prototype_Files") + 16));
				Directory.CreateDirectory(Path.GetDirectoryName(copy));
				File.Copy(file, copy, true);
			}
			string folder = Path.Combine(ApplicationFiles.TemporaryPath, "proto");
			Directory.CreateDirectory(folder);
			MainForm client = ShowClient();
			client.Document.Name = "Shop";
			Answer<PrototypeDialog>(d =>
			{
				Get<TextBox>(d, "FolderTextBox").Text = folder + "/";
				Get<CheckBox>(d, "AnnotationsCheckBox").Checked = false;
			});
			string path = Environment.GetEnvironmentVariable("PATH");
			Environment.SetEnvironmentVariable("PATH", "/usr/bin:/bin");
			ClickMenu(client, "Generate", "Prototype");
			Environment.SetEnvironmentVariable("PATH", path);
			Application.DoEvents();
			client.Dispose();
			Assert.Equal(folder, client.Document.Prototype.DestinationFolder);
			Assert.False(client.Document.Prototype.ShowAnnotations);
			Assert.Contains("src=\"Home.html\"", File.ReadAllText(Path.Combine(folder, "Shop_Start.html")));
			Assert.Contains("Page 3.html", File.ReadAllText(Path.Combine(folder, "SiteTree.html")));
			Assert.Contains("highlight(\"Home\")", File.ReadAllText(Path.Combine(folder, "Home_files", "ubiquity_script.js")));
			Assert.True(File.Exists(Path.Combine(folder, "Resources", "plus.gif")));
			// No browser named iexplore here: the generator's own error message
			Assert.Equal(1, _Messages);
		}

		[Fact]
		public void PrintShowsThePagesDiagram()
		{
			MainForm client = ShowClient();
			WidgetButton widget = new WidgetButton(client.Document);
			widget.SetSize(new SizeF(2, 0.5f));
			widget.Move(new SizeF(1, 1));
			client.Document.Sitemap.RootPage.Diagram.DiagramObjects.Add(widget);
			Bitmap page = null;
			Answer<PrintDiagramDialog>(d => page = new Bitmap(Get<PictureBox>(d, "DiagramPreview").Image), "ButtonCancel");
			ClickMenu(client, "Wireframe", "Print");
			client.Dispose();
			// Hundredths of an inch, inside one-inch margins: the widget spans 2 to 4 inches
			// across and 2 to 2.5 down the page.
			Assert.Equal(Color.White.ToArgb(), page.GetPixel(150, 150).ToArgb());
			Assert.NotEqual(Color.White.ToArgb(), page.GetPixel(300, 225).ToArgb());
		}
	}
}
