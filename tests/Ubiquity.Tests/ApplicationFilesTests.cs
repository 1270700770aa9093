using System;
using System.IO;
using Quaratia.Ubiquity;
using Xunit;

namespace Ubiquity.Tests
{
	/// <summary>
	/// ApplicationFiles as Main uses it around the main window: Cleanup removes the temporary
	/// folder that Initialize made, so a start and quit leave no folder in the system temp path.
	/// </summary>
	public class ApplicationFilesTests : ClientFixture
	{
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
