/*
 * Drives the main window that the fixture builds through its menus, tool boxes and dialogs, then
 * checks the effects on the document, the page tree, the undo history and the stored settings.
 * Each test starts from a new window with Home open. The helpers here answer message boxes, rename
 * tree nodes and write the sitemap as a nested text outline, so states can be compared as strings.
 * A dialog is answered by arming Answer before the call that opens it, because that call blocks
 * while the dialog is modal.
 */
using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Client;
using Quaratia.Ubiquity.Client.Common.DiagramEditor;
using Quaratia.Ubiquity.Client.ToolBoxes;
using Quaratia.Ubiquity.Client.Workspaces;
using Quaratia.Ubiquity.Component.Dialogs;
using Quaratia.Ubiquity.DocumentModel;
using Xunit;

namespace Ubiquity.Tests
{
	/// <summary>
	/// The program's main window as Main builds it: menus, toolbars, tool boxes, workspaces, the
	/// page tree with undo, documents and settings.
	/// </summary>
	public class ClientTests : ClientFixture
	{
		/// <summary>
		/// Answers the next message box with its button of that text.
		/// </summary>
		static void AnswerMessage(string button)
		{
			// The window is matched only as Form, so the first visible modal form of any kind is
			// taken. A null button tells Answer to click nothing itself, and the delegate clicks
			// the button whose text matches.
			Answer<Form>(delegate(Form form)
			{
				// Only the form's direct children are searched, so the wanted button must sit
				// straight on the form.
				foreach (Control control in form.Controls)
					if (control.Text == button)
						((Button)control).PerformClick();
			}, null);
		}

		/// <summary>
		/// Edits a node's label as the user does: type the name, then leave the editor.
		/// </summary>
		static void Rename(TreeView tree, TreeNode node, string name)
		{
			// Setting the text of the label editor's TextBox, which is a child of the tree while
			// editing, takes the place of typing. EndEdit(false) then commits rather than cancels,
			// so the tree's label-edit handling runs as it does for a user.
			node.BeginEdit();
			foreach (Control control in tree.Controls)
				if (control is TextBox)
					control.Text = name;
			node.EndEdit(false);
		}

		/// <summary>
		/// Collects each item's Text in order, so menus compare as string arrays with their
		/// mnemonic ampersands kept.
		/// </summary>
		static string[] Texts(IList items)
		{
			ArrayList texts = new ArrayList();
			foreach (ToolStripItem item in items)
				texts.Add(item.Text);
			return (string[])texts.ToArray(typeof(string));
		}

		/// <summary>
		/// The sitemap as "Home(Page 1,Page 2)".
		/// </summary>
		string Outline(Node node)
		{
			// The Tree root has no page, so it gives an empty name. A new document therefore reads
			// "(Home(Page 1,Page 2,Page 3))".
			string text = node is Tree ? "" : _Client.Document.Sitemap.GetPage(node).Name;
			// Leaves print their bare name, without empty parentheses.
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
			// Only the first ten characters are compared, so whatever the caption adds after
			// "Page: Home" is ignored.
			Assert.Equal("Page: Home", _Client.ActiveWorkspace.Caption.Substring(0, 10));
			// Every tool box's tab shows without scrolling
			foreach (Control c in _Client.Controls)
				for (int i = 0; c is TabControl && i < ((TabControl)c).TabCount; i++)
					Assert.True(((TabControl)c).GetTabRect(i).Right <= c.ClientSize.Width, ((TabControl)c).TabPages[i].Text);
		}

		[Fact]
		public void FilesRoundTripTheDocumentAndExitAsksToSave()
		{
			string path = Path.Combine(ApplicationFiles.TemporaryPath, "site.ubx");
			_Client.Document.Sitemap.RootPage.Name = "Start";
			_Client.SaveDocument(path);
			// Armed before New because the click blocks while a message is up. Whatever message
			// box New raises gets "No", and New then gives a fresh Home with no file path.
			AnswerMessage("No");
			Menu("&File", "&New");
			Assert.Equal("Home", ((Page)_Client.OuterObject).Name);
			Assert.Equal("", _Client.CurrentFilePath);

			// The renamed root and the three default children come back, so the save wrote the
			// whole sitemap.
			_Client.LoadDocument(path);
			Assert.Equal(path, _Client.CurrentFilePath);
			Assert.Equal("Start", ((Page)_Client.OuterObject).Name);
			Assert.Equal("(Start(Page 1,Page 2,Page 3))", Outline(_Client.Document.Sitemap.Tree));

			// Exit asks whether to save; Cancel keeps the window open
			AnswerMessage("Cancel");
			Menu("&File", "E&xit");
			// After Cancel the window stays up.
			Assert.True(_Client.Visible);
		}

		[Fact]
		public void PageTreeEditsAreUndoneAndRedone()
		{
			PageListToolbox box = Find<PageListToolbox>(_Client);
			TreeView tree = Get<TreeView>(box, "pageListTreeView");
			TreeNode home = tree.Nodes[0];
			// Eight buttons are applied in turn, one outline each, so outlines holds nine states
			// and index 0 is the start.
			string[] buttons = { "AddChildButton", "AddSiblingBeforeButton", "AddSiblingAfterButton", "DownButton", "UpButton", "IndentButton", "OutdentButton", "DeleteButton" };
			ArrayList outlines = new ArrayList();
			outlines.Add(Outline(_Client.Document.Sitemap.Tree));
			foreach (string button in buttons)
			{
				// Outdent the page the indent moved
				tree.SelectedNode = button == "OutdentButton" ? home.Nodes[0].Nodes[0] : home.Nodes[1];
				// Every button except Outdent acts on Home's second child. After Indent has moved
				// that page under the first child, Outdent picks it at home.Nodes[0].Nodes[0].
				Get<Button>(box, button).PerformClick();
				outlines.Add(Outline(_Client.Document.Sitemap.Tree));
			}
			// outlines[8] is the state after Delete, the last of the eight buttons.
			Assert.Equal("(Home(Page 6,Page 5,Page 2(Page 4),Page 3))", outlines[8]);

			// Renames through the label editor: an empty or taken name is refused
			Rename(tree, home.Nodes[1], "");
			AnswerMessage("OK");
			Rename(tree, home.Nodes[1], "Page 3");
			// Neither refused name changes the outline.
			Assert.Equal(outlines[8], Outline(_Client.Document.Sitemap.Tree));
			Rename(tree, home.Nodes[1], "Contact");
			outlines.Add(Outline(_Client.Document.Sitemap.Tree));
			Assert.Equal("(Home(Page 6,Contact,Page 2(Page 4),Page 3))", outlines[9]);

			// Nine undos take the ten recorded outlines back to the start. AllowUndo being false
			// afterwards shows that the refused renames recorded no step.
			for (int i = outlines.Count - 2; i >= 0; i--)
			{
				_Client.Undo();
				Assert.Equal(outlines[i], Outline(_Client.Document.Sitemap.Tree));
			}
			Assert.False(_Client.AllowUndo);
			for (int i = 1; i < outlines.Count; i++)
			{
				// Redo replays the same steps forward, state by state.
				_Client.Redo();
				Assert.Equal(outlines[i], Outline(_Client.Document.Sitemap.Tree));
			}
			// The node's text follows the redone rename, so the tool box view is refreshed by Redo
			// as well as the model.
			Assert.Equal("Contact", home.Nodes[1].Text);
		}

		[Fact]
		public void ViewHidesToolBoxesAndToolbarsAndResetRestoresThem()
		{
			PageListToolbox box = Find<PageListToolbox>(_Client);
			Menu("&View", "Sitemap");
			Assert.False(box.BoxVisible);
			// Hiding detaches the tool box: its host's parent becomes null.
			Assert.Null(box.Parent.Parent);
			Menu("&View", "&Toolbars", "Formatting");
			// The toolbar is found by its control name anywhere in the window.
			Control formatting = _Client.Controls.Find("Formatting", true)[0];
			Assert.False(formatting.Visible);

			Menu("&View", "&Reset Windows");
			Assert.True(box.BoxVisible);
			Assert.NotNull(box.Parent.Parent);
			Assert.True(formatting.Visible);
			// The View menu shows the check as it opens
			MenuItem("&View").ShowDropDown();
			// The check is read before the menu is hidden.
			bool check = MenuItem("&View", "Sitemap").Checked;
			MenuItem("&View").HideDropDown();
			Assert.True(check);
		}

		[Fact]
		public void GridAndWindowPositionPersistBetweenRuns()
		{
			// The stored grid settings are kept so they can be put back at the end.
			GridStyle style = UbiquityRegistry.GridStyle;
			SizeF size = UbiquityRegistry.GridSize;
			bool snap = UbiquityRegistry.SnapToGrid;
			// Normal state makes the bounds set below the window's own size and position rather
			// than a maximized size.
			_Client.WindowState = FormWindowState.Normal;
			_Client.Bounds = new Rectangle(40, 30, 900, 700);
			// Snap is flipped from the stored value, so a change shows whatever that value was.
			Answer<WireframeEditorGridDialog>(d =>
			{
				Get<ComboBox>(d, "StyleComboBox").SelectedItem = GridStyle.Dots;
				Get<NumericUpDown>(d, "WidthUpDown").Value = 0.5m;
				Get<NumericUpDown>(d, "HeightUpDown").Value = 0.375m;
				Get<CheckBox>(d, "SnapCheckBox").Checked = !snap;
			});
			Menu("&Wireframe", "&Grid");
			// The first window's editor is kept to check that the dialog applied to it too.
			DiagramEditor changed = Find<DiagramEditor>(_Client);
			// Whatever message box Close raises gets "No".
			AnswerMessage("No");
			_Client.Close();

			// A second window built the same way reads the bounds and the grid back from the
			// stored settings.
			MainForm next = Program.CreateClient();
			Assert.Equal(new Rectangle(40, 30, 900, 700), next.Bounds);
			foreach (DiagramEditor editor in new DiagramEditor[] { changed, Find<DiagramEditor>(next) })
			{
				Assert.Equal(GridStyle.Dots, editor.GridStyle);
				Assert.Equal(new SizeF(0.5f, 0.375f), editor.GridSize);
				Assert.Equal(!snap, editor.SnapToGrid);
			}
			next.Dispose();
			// Puts the stored settings back so later runs start from the earlier grid.
			UbiquityRegistry.GridStyle = style;
			UbiquityRegistry.GridSize = size;
			UbiquityRegistry.SnapToGrid = snap;
		}
	}
}
