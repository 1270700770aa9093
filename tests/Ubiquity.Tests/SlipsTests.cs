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
using Quaratia.Ubiquity.DocumentModel.Objects;
using Xunit;
using Button = System.Windows.Forms.Button;

namespace Ubiquity.Tests
{
	/// <summary>
	/// Slips that compiled but gave wrong results, seen through the program's main window.
	/// </summary>
	public class SlipsTests : IDisposable
	{
		MainForm _Client;
		DiagramEditor _Editor;
		Control _Canvas;

		public SlipsTests()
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

		T ToolBox<T>()
		{
			foreach (object box in _Client.ToolBoxes)
				if (box is T)
					return (T)box;
			return default(T);
		}

		[Fact]
		public void StartAndQuitLeaveNoTemporaryFolderBehind()
		{
			// Main's start and end around the window
			string[] before = Directory.GetDirectories(Path.GetTempPath());
			ApplicationFiles.Initialize();
			ApplicationFiles.Cleanup();
			string[] after = Directory.GetDirectories(Path.GetTempPath());
			Assert.Empty(Array.FindAll(after, d => Array.IndexOf(before, d) < 0));
			ApplicationFiles.Initialize();
		}

		[Fact]
		public void LeavingAReferenceOrTemplateKeepsTheToolBoxTheUserChose()
		{
			LibraryToolbox widgets = ToolBox<LibraryToolbox>();
			TabControl tabs = (TabControl)widgets.Parent.Parent;
			WorkspaceHeader header = null;
			foreach (Control c in _Client.ActiveWorkspace.Parent.Controls)
				if (c is WorkspaceHeader)
					header = (WorkspaceHeader)c;
			foreach (ToolBoxBase box in new ToolBoxBase[] { ToolBox<ReferenceToolbox>(), ToolBox<TemplateToolbox>() })
			{
				_Client.BringToFront((IToolBox)box);
				Answer<NameChangeDialog>(d => d.Controls.Find("NameTextBox", true)[0].Text = "Header", "ButtonOK");
				((Button)box.Controls.Find("AddButton", true)[0]).PerformClick();
				Assert.IsAssignableFrom<PageFragment>(_Client.OuterObject);
				Assert.IsNotType<Page>(_Client.OuterObject);

				// The user goes on to the widgets while editing, then clicks Done
				_Client.BringToFront(widgets);
				((Button)header.Controls[0].Controls[0]).PerformClick();
				Assert.IsType<Page>(_Client.OuterObject);
				Assert.Same(widgets.Parent, tabs.SelectedTab);
			}
		}

		[Fact]
		public void CancelledTargetIsNotLeftInTheLink()
		{
			RectangularDiagramObject rect = Add("Rectangle", 2, 2);
			Click(2.5f, 2.5f);
			// A new link opens the target dialog at once; cancelled, the link keeps its one target
			Answer<TargetEditor>(d => { }, "ButtonCancel");
			Menu("&Object", "Add &Link");
			Assert.Single(rect.GetEditingLink().Targets);

			_Client.BringToFront(ToolBox<LinkEditToolbox>());
			Answer<TargetEditor>(d => { }, "ButtonCancel");
			((Button)ToolBox<LinkEditToolbox>().Controls.Find("AddTargetButton", true)[0]).PerformClick();
			Assert.Single(rect.GetEditingLink().Targets);
		}
	}
}
