using System;
using System.IO;
using System.Windows.Forms;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Client;
using Xunit;

namespace Ubiquity.Tests
{
	/// <summary>
	/// Slips that compiled but gave wrong results, seen through the program's main window.
	/// </summary>
	public class SlipsTests : IDisposable
	{
		MainForm _Client;

		public SlipsTests()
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
	}
}
