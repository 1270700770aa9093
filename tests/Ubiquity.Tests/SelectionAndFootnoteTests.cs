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
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Xunit;
using Button = System.Windows.Forms.Button;
using ListBox = System.Windows.Forms.ListBox;

namespace Ubiquity.Tests
{
	/// <summary>
	/// The commands follow the selection however it changes, and the Footnotes tool box and the
	/// canvas's footnote numbers follow the footnotes, in the program's main window.
	/// </summary>
	public class SelectionAndFootnoteTests : IDisposable
	{
		MainForm _Client;
		DiagramEditor _Editor;
		Control _Canvas;

		public SelectionAndFootnoteTests()
		{
			Environment.CurrentDirectory = Path.GetDirectoryName(typeof(MainForm).Assembly.Location);
			Directory.CreateDirectory(Path.Combine(Application.LocalUserAppDataPath, "Libraries"));
			ApplicationFiles.Initialize();
			_Client = Program.CreateClient();
			_Client.Show();
			Application.DoEvents();
			foreach (object component in _Client.Workspaces)
				if (component is WireframeEditorWorkspace)
					_Editor = (DiagramEditor)((Control)component).Controls[0];
			foreach (Control c in _Editor.Controls)
				if (c is Panel)
					_Canvas = c.Controls[0];
		}

		public void Dispose()
		{
			_Client.Dispose();
		}

		static void Answer<T>(Action<T> fill, string button) where T : Form
		{
			Timer timer = new Timer();
			timer.Interval = 50;
			timer.Tick += delegate
			{
				foreach (Form form in new ArrayList(Application.OpenForms))
					if (form is T && form.Visible)
					{
						timer.Stop();
						fill((T)form);
						((Button)form.Controls.Find(button, true)[0]).PerformClick();
						return;
					}
			};
			timer.Start();
		}

		void Menu(params string[] path)
		{
			ToolStripItemCollection items = _Client.MainMenuStrip.Items;
			ToolStripMenuItem item = null;
			foreach (string text in path)
			{
				foreach (ToolStripItem candidate in items)
					if (candidate.Text == text)
						item = (ToolStripMenuItem)candidate;
				item.ShowDropDown();
				items = item.DropDownItems;
			}
			Assert.True(item.Enabled, path[path.Length - 1]);
			item.PerformClick();
			((ToolStripMenuItem)_Client.MainMenuStrip.Items[0]).HideDropDown();
		}

		void Click(float x, float y)
		{
			Point p = new Point((int)(x * 96), (int)(y * 96));
			foreach (string method in new string[] { "OnMouseDown", "OnMouseUp" })
				typeof(Control).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(_Canvas, new object[] { new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0) });
		}

		RectangularDiagramObject Add(string widget, float x, float y)
		{
			Point p = _Canvas.PointToScreen(new Point((int)(x * 96), (int)(y * 96)));
			typeof(Control).GetMethod("OnDragDrop", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(_Canvas,
				new object[] { new DragEventArgs(_Client.Document.HtmlLibrary.GetLibraryElement(widget).DropData, 0, p.X, p.Y, DragDropEffects.All, DragDropEffects.Copy) });
			Diagram d = _Editor.Diagram;
			return (RectangularDiagramObject)d.DiagramObjects[d.DiagramObjects.Count - 1];
		}

		[Fact]
		public void CommandsFollowTheSelectionAfterDropSelectAllAndPaste()
		{
			// A dropped widget is selected: Add Annotation applies to it without a click
			RectangularDiagramObject rect = Add("Rectangle", 2, 2);
			Menu("&Object", "Add &Annotation");
			Assert.NotNull(rect.Annotation);

			Click(6, 6);
			Menu("&Edit", "Select &All");
			Menu("&Edit", "&Copy");
			Click(6, 6);
			Menu("&Edit", "&Paste");
			Assert.Equal(2, _Editor.Diagram.DiagramObjects.Count);
			Menu("&Edit", "&Delete");
			Assert.Single(_Editor.Diagram.DiagramObjects);
		}

		[Fact]
		public void FootnotesFollowMovesLinksAndLabels()
		{
			RectangularDiagramObject a = Add("Rectangle", 1, 1);
			Click(1.5f, 1.5f);
			Menu("&Object", "Add &Annotation");
			Add("Rectangle", 3, 1);
			Click(3.5f, 1.5f);
			// A new link opens the target dialog at once; a page is picked there
			Answer<TargetEditor>(d => ((ListBox)d.Controls.Find("PageListBox", true)[0]).SelectedIndex = 0, "ButtonOK");
			Menu("&Object", "Add &Link");
			AnnLinkListToolbox box = null;
			foreach (object t in _Client.ToolBoxes)
				if (t is AnnLinkListToolbox)
					box = (AnnLinkListToolbox)t;
			_Client.BringToFront(box);
			ListView list = (ListView)box.Controls.Find("AnnLinkListView", true)[0];
			Assert.Equal(2, list.Items.Count);
			Assert.Equal("Home", list.Items[1].SubItems[2].Text);

			a.Annotation.Label = "Order";
			Assert.Equal("Order", list.Items[0].SubItems[1].Text);

			// The canvas repaints its footnote numbers after a move in the list
			bool repainted = false;
			_Canvas.Invalidated += delegate { repainted = true; };
			list.Items[0].Selected = true;
			((Button)box.Controls.Find("MoveDownButton", true)[0]).PerformClick();
			Assert.Same(a, _Editor.Diagram.AnnLinkListArray[1]);
			Assert.True(repainted);
		}
	}
}
