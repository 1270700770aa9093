using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Client;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Client.Common.DiagramEditor;
using Quaratia.Ubiquity.Client.ToolBoxes;
using Quaratia.Ubiquity.Client.Workspaces;
using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.DocumentModel;
using Xunit;

namespace Ubiquity.Tests
{
	/// <summary>
	/// The program's main window as Main builds it: menus, toolbars, tool boxes, workspaces, the
	/// page tree with undo, documents and settings.
	/// </summary>
	public class ClientTests : IDisposable
	{
		MainForm _Client;

		public ClientTests()
		{
			// An existing Libraries folder tells Initialize the default settings were copied before.
			Directory.CreateDirectory(Path.Combine(Application.LocalUserAppDataPath, "Libraries"));
			ApplicationFiles.Initialize();
			_Client = Program.CreateClient();
			_Client.Show();
			Application.DoEvents();
		}

		public void Dispose()
		{
			_Client.Dispose();
		}

		static C Get<C>(Control parent, string name) where C : Control
		{
			return (C)parent.Controls.Find(name, true)[0];
		}

		/// <summary>
		/// Answers the next modal window holding a control named name, once it shows.
		/// </summary>
		static void Answer(string name, Action<Form> answer)
		{
			Timer timer = new Timer();
			timer.Interval = 50;
			timer.Tick += delegate
			{
				foreach (Form form in new ArrayList(Application.OpenForms))
					if (form.Visible && form.Modal && (form.Text == name || name.Length > 0 && form.Controls.Find(name, true).Length > 0))
					{
						timer.Stop();
						answer(form);
					}
			};
			timer.Start();
		}

		/// <summary>
		/// Answers the next message box with its button of that text.
		/// </summary>
		static void AnswerMessage(string button)
		{
			Answer("", delegate(Form form)
			{
				foreach (Control control in form.Controls)
					if (control.Text == button)
						((Button)control).PerformClick();
			});
		}

		/// <summary>
		/// Edits a node's label as the user does: type the name, then leave the editor.
		/// </summary>
		static void Rename(TreeView tree, TreeNode node, string name)
		{
			node.BeginEdit();
			foreach (Control control in tree.Controls)
				if (control is TextBox)
					control.Text = name;
			node.EndEdit(false);
		}

		static string[] Texts(IList items)
		{
			ArrayList texts = new ArrayList();
			foreach (ToolStripItem item in items)
				texts.Add(item.Text);
			return (string[])texts.ToArray(typeof(string));
		}

		ToolStripMenuItem MenuItem(params string[] path)
		{
			ToolStripItemCollection items = _Client.MainMenuStrip.Items;
			ToolStripMenuItem item = null;
			foreach (string text in path)
			{
				foreach (ToolStripItem candidate in items)
					if (candidate.Text == text)
						item = (ToolStripMenuItem)candidate;
				items = item.DropDownItems;
			}
			return item;
		}

		T Find<T>(ComponentCollection components)
		{
			foreach (object component in components)
				if (component is T)
					return (T)component;
			return default(T);
		}

		/// <summary>
		/// The sitemap as "Home(Page 1,Page 2)".
		/// </summary>
		string Outline(Node node)
		{
			string text = node is Tree ? "" : _Client.Document.Sitemap.GetPage(node).Name;
			if (node.IsLeafNode)
				return text;
			string[] children = new string[node.Children.Length];
			for (int i = 0; i < children.Length; i++)
				children[i] = Outline(node.Children[i]);
			return text + "(" + string.Join(",", children) + ")";
		}

		[Fact]
		public void StartShowsMenusToolbarsToolBoxesAndHomeInTheWireframe()
		{
			Assert.Equal(new string[] { "&File", "&Edit", "&View", "&Wireframe", "&Object", "&Generate", "&Help" }, Texts(_Client.MainMenuStrip.Items));
			Assert.Equal(new string[] { "&Toolbars", "&Reset Windows", "Sitemap", "Widgets", "References", "Templates", "Annotations", "Links", "Footnotes" },
				Texts(MenuItem("&View").DropDownItems));
			Assert.Equal(new string[] { "Main", "Generate", "Formatting" }, Texts(MenuItem("&View", "&Toolbars").DropDownItems));
			Assert.IsType<WireframeEditorWorkspace>(_Client.ActiveWorkspace);
			Assert.Equal("Home", ((Page)_Client.OuterObject).Name);
			Assert.Equal("Page: Home", _Client.ActiveWorkspace.Caption.Substring(0, 10));
		}

		[Fact]
		public void FilesRoundTripTheDocumentAndExitAsksToSave()
		{
			string path = Path.Combine(ApplicationFiles.TemporaryPath, "site.ubx");
			_Client.Document.Sitemap.RootPage.Name = "Start";
			_Client.SaveDocument(path);
			AnswerMessage("No");
			MenuItem("&File", "&New").PerformClick();
			Assert.Equal("Home", ((Page)_Client.OuterObject).Name);
			Assert.Equal("", _Client.CurrentFilePath);

			_Client.LoadDocument(path);
			Assert.Equal(path, _Client.CurrentFilePath);
			Assert.Equal("Start", ((Page)_Client.OuterObject).Name);
			Assert.Equal("(Start(Page 1,Page 2,Page 3))", Outline(_Client.Document.Sitemap.Tree));

			// Exit asks whether to save; Cancel keeps the window open
			AnswerMessage("Cancel");
			MenuItem("&File", "E&xit").PerformClick();
			Assert.True(_Client.Visible);
		}

		[Fact]
		public void PageTreeEditsAreUndoneAndRedone()
		{
			PageListToolbox box = Find<PageListToolbox>(_Client.ToolBoxes);
			TreeView tree = Get<TreeView>(box, "pageListTreeView");
			TreeNode home = tree.Nodes[0];
			string[] buttons = { "AddChildButton", "AddSiblingBeforeButton", "AddSiblingAfterButton", "DownButton", "UpButton", "IndentButton", "OutdentButton", "DeleteButton" };
			ArrayList outlines = new ArrayList();
			outlines.Add(Outline(_Client.Document.Sitemap.Tree));
			foreach (string button in buttons)
			{
				// Outdent the page the indent moved
				tree.SelectedNode = button == "OutdentButton" ? home.Nodes[0].Nodes[0] : home.Nodes[1];
				Get<Button>(box, button).PerformClick();
				outlines.Add(Outline(_Client.Document.Sitemap.Tree));
			}
			Assert.Equal("(Home(Page 6,Page 5,Page 2(Page 4),Page 3))", outlines[8]);

			// Renames through the label editor: an empty or taken name is refused
			Rename(tree, home.Nodes[1], "");
			AnswerMessage("OK");
			Rename(tree, home.Nodes[1], "Page 3");
			Assert.Equal(outlines[8], Outline(_Client.Document.Sitemap.Tree));
			Rename(tree, home.Nodes[1], "Contact");
			outlines.Add(Outline(_Client.Document.Sitemap.Tree));
			Assert.Equal("(Home(Page 6,Contact,Page 2(Page 4),Page 3))", outlines[9]);

			for (int i = outlines.Count - 2; i >= 0; i--)
			{
				_Client.Undo();
				Assert.Equal(outlines[i], Outline(_Client.Document.Sitemap.Tree));
			}
			Assert.False(_Client.AllowUndo);
			for (int i = 1; i < outlines.Count; i++)
			{
				_Client.Redo();
				Assert.Equal(outlines[i], Outline(_Client.Document.Sitemap.Tree));
			}
			Assert.Equal("Contact", home.Nodes[1].Text);
		}

		[Fact]
		public void ViewHidesToolBoxesAndToolbarsAndResetRestoresThem()
		{
			PageListToolbox box = Find<PageListToolbox>(_Client.ToolBoxes);
			MenuItem("&View", "Sitemap").PerformClick();
			Assert.False(box.BoxVisible);
			Assert.Null(box.Parent.Parent);
			MenuItem("&View", "&Toolbars", "Formatting").PerformClick();
			Control formatting = _Client.Controls.Find("Formatting", true)[0];
			Assert.False(formatting.Visible);

			MenuItem("&View", "&Reset Windows").PerformClick();
			Assert.True(box.BoxVisible);
			Assert.NotNull(box.Parent.Parent);
			Assert.True(formatting.Visible);
			Assert.True(MenuItem("&View", "Sitemap").Checked);
		}

		[Fact]
		public void GridSnapAndWindowPositionPersistBetweenRuns()
		{
			_Client.WindowState = FormWindowState.Normal;
			_Client.Bounds = new Rectangle(40, 30, 900, 700);
			// Wireframe > Grid, answered when the dialog shows
			Answer("SnapCheckBox", delegate(Form form)
			{
				Get<NumericUpDown>(form, "WidthUpDown").Value = 0.25m;
				Get<CheckBox>(form, "SnapCheckBox").Checked = false;
				Get<Button>(form, "ButtonOK").PerformClick();
			});
			MenuItem("&Wireframe", "&Grid").PerformClick();
			AnswerMessage("No");
			_Client.Close();

			MainForm next = Program.CreateClient();
			try
			{
				Assert.Equal(new Rectangle(40, 30, 900, 700), next.Bounds);
				DiagramEditor editor = (DiagramEditor)Find<WireframeEditorWorkspace>(next.Workspaces).Controls[0];
				Assert.False(editor.SnapToGrid);
				Assert.Equal(0.25f, editor.GridSize.Width);
			}
			finally
			{
				UbiquityRegistry.SnapToGrid = true;
				next.Dispose();
			}
		}
	}
}
