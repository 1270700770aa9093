using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Client;
using Quaratia.Ubiquity.Component.Dialogs;
using ImageBox = Quaratia.Ubiquity.DocumentModel.Objects.ImageBox;
using Xunit;

namespace Ubiquity.Tests
{
	/// <summary>
	/// Generate > Prototype and Generate > Specification from the main window; each dialog is
	/// answered from a timer once it shows, and the texts of message boxes are kept as they close.
	/// </summary>
	public class PrototypeAndReportTests : IDisposable
	{
		Timer _MessageCloser = new Timer();
		List<string> _Messages = new List<string>();
		MainForm _Client;

		public PrototypeAndReportTests()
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
						_Messages.Add((string)form.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form));
						form.Close();
						return;
					}
			};
			_MessageCloser.Start();
			_Client = Program.CreateClient();
			_Client.Show();
			Application.DoEvents();
		}

		public void Dispose()
		{
			_Client.Dispose();
			_MessageCloser.Dispose();
		}

		static void Answer<T>(Action<T> fill) where T : Form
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
						((Button)form.Controls.Find("ButtonOK", true)[0]).PerformClick();
						return;
					}
			};
			timer.Start();
		}

		static void SetText(Form form, string box, string text)
		{
			form.Controls.Find(box, true)[0].Text = text;
		}

		void ClickMenu(string menu, string item)
		{
			foreach (ToolStripMenuItem top in _Client.MainMenuStrip.Items)
				if (top.Text.Replace("&", "") == menu)
					foreach (ToolStripItem sub in top.DropDownItems)
						if (sub.Text.Replace("&", "") == item)
							sub.PerformClick();
			Application.DoEvents();
		}

		[Fact]
		public void PrototypeSavesAnImageWidgetsFileInThePagesFolder()
		{
			// The program's settings as a first run copies them
			string shipped = Path.Combine(Path.GetDirectoryName(typeof(PrototypeAndReportTests).Assembly.Location), "DefaultSettings");
			foreach (string file in Directory.GetFiles(Path.Combine(shipped, "Prototype_Files"), "*", SearchOption.AllDirectories))
			{
				string copy = ApplicationFiles.SettingsPath + file.Substring(shipped.Length);
				Directory.CreateDirectory(Path.GetDirectoryName(copy));
				File.Copy(file, copy, true);
			}
			ImageBox image = new ImageBox(_Client.Document);
			image.DisplayedImage = new Bitmap(8, 8);
			_Client.Document.Sitemap.RootPage.Diagram.DiagramObjects.Add(image);
			// A Windows path, as the dialog's default is
			string folder = Path.Combine(ApplicationFiles.TemporaryPath, "proto");
			Directory.CreateDirectory(folder);
			Answer<PrototypeDialog>(d => SetText(d, "FolderTextBox", ApplicationFiles.TemporaryPath + "\\proto"));
			string path = Environment.GetEnvironmentVariable("PATH");
			Environment.SetEnvironmentVariable("PATH", "/usr/bin:/bin");
			ClickMenu("Generate", "Prototype");
			Environment.SetEnvironmentVariable("PATH", path);

			string[] images = Directory.GetFiles(Path.Combine(folder, "Home_files"), "*.png");
			Assert.Single(images);
			Assert.Contains("src=\"Home_files\\" + Path.GetFileName(images[0]) + "\"", File.ReadAllText(Path.Combine(folder, "Home.html")));
		}

		[Fact]
		public void SpecificationRefusesABareFileName()
		{
			Answer<ReportDialog>(d => SetText(d, "PathTextBox", "Site.doc"));
			ClickMenu("Generate", "Specification");

			Assert.Equal(new[] { "The destination path is not valid.\nPlease try again." }, _Messages);
		}
	}
}
