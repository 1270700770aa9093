using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Client;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.Libraries;
using Xunit;

namespace Ubiquity.Tests
{
	/// <summary>
	/// The template library and the tool box tabs of the program's main window.
	/// </summary>
	public class TemplateAndToolBoxTests : IDisposable
	{
		MainForm _Client;

		public TemplateAndToolBoxTests()
		{
			Environment.CurrentDirectory = Path.GetDirectoryName(typeof(MainForm).Assembly.Location);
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

		void Drop(ILibraryElement element)
		{
			Control canvas = null;
			foreach (Control c in ((Control)_Client.ActiveWorkspace).Controls[0].Controls)
				if (c is Panel)
					canvas = c.Controls[0];
			typeof(Control).GetMethod("OnDragDrop", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(canvas,
				new object[] { new DragEventArgs(element.DropData, 0, 0, 0, DragDropEffects.All, DragDropEffects.Copy) });
		}

		[Fact]
		public void BlankTemplateTakesThePagesTemplateOff()
		{
			DesignDocument doc = _Client.Document;
			TemplateLibraryElement header = new TemplateLibraryElement(doc);
			header.ContainedTemplate = new Template(doc);
			doc.TemplateLibrary.AddElement(header);
			header.Name = "Header";
			Drop(header);
			Assert.EndsWith("Applied Template: Header", _Client.ActiveWorkspace.Caption);

			Drop(doc.TemplateLibrary.GetLibraryElement("Blank Template"));
			Assert.EndsWith("Applied Template: None", _Client.ActiveWorkspace.Caption);
			Assert.Null(doc.TemplateInUse(header));
		}

		[Fact]
		public void EveryToolBoxTabShowsWithoutScrolling()
		{
			foreach (Control c in _Client.Controls)
				if (c is TabControl)
				{
					TabControl tabs = (TabControl)c;
					for (int i = 0; i < tabs.TabCount; i++)
						Assert.True(tabs.GetTabRect(i).Right <= tabs.ClientSize.Width, tabs.TabPages[i].Text);
				}
		}
	}
}
