using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Client;
using Xunit;

namespace Ubiquity.Tests
{
	/// <summary>
	/// The program's main window as Main builds it, shown for each test, with the helpers the tests
	/// share to find controls, click the menus and answer dialogs.
	/// </summary>
	public class ClientFixture : IDisposable
	{
		protected MainForm _Client;

		public ClientFixture()
		{
			Environment.CurrentDirectory = Path.GetDirectoryName(typeof(MainForm).Assembly.Location);
			// An existing Libraries folder tells Initialize the default settings were copied before.
			Directory.CreateDirectory(Path.Combine(Application.LocalUserAppDataPath, "Libraries"));
			ApplicationFiles.Initialize();
			_Client = Program.CreateClient();
			_Client.Show();
			Application.DoEvents();
		}

		public virtual void Dispose()
		{
			_Client.Dispose();
		}

		protected static C Get<C>(Control parent, string name) where C : Control
		{
			return (C)parent.Controls.Find(name, true)[0];
		}

		/// <summary>
		/// The first control of type C under parent, depth first.
		/// </summary>
		protected static C Find<C>(Control parent) where C : Control
		{
			foreach (Control child in parent.Controls)
			{
				C found = child as C ?? Find<C>(child);
				if (found != null)
					return found;
			}
			return null;
		}

		/// <summary>
		/// The main menu's item at the path.
		/// </summary>
		protected ToolStripMenuItem MenuItem(params string[] path)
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

		/// <summary>
		/// Clicks the main menu's item at the path, which must be enabled; each menu is opened on
		/// the way, since a menu fills itself as it opens.
		/// </summary>
		protected void Menu(params string[] path)
		{
			for (int i = 1; i < path.Length; i++)
				MenuItem(path.Take(i).ToArray()).ShowDropDown();
			ToolStripMenuItem item = MenuItem(path);
			Assert.True(item.Enabled, path[path.Length - 1]);
			item.PerformClick();
			((ToolStripMenuItem)_Client.MainMenuStrip.Items[0]).HideDropDown();
		}

		/// <summary>
		/// Answers the next modal window of type T once it shows: fill sets its controls, then the
		/// button of that name is clicked (none when button is null).
		/// </summary>
		protected static void Answer<T>(Action<T> fill, string button = "ButtonOK") where T : Form
		{
			Timer timer = new Timer();
			timer.Interval = 50;
			timer.Tick += delegate
			{
				foreach (Form form in new ArrayList(Application.OpenForms))
					if (form is T && form.Visible && form.Modal)
					{
						timer.Stop();
						fill((T)form);
						if (button != null)
							Get<Button>(form, button).PerformClick();
						return;
					}
			};
			timer.Start();
		}
	}
}
