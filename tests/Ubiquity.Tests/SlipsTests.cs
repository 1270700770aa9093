using System;
using System.IO;
using Quaratia.Ubiquity;
using Xunit;

namespace Ubiquity.Tests
{
	/// <summary>
	/// Slips that compiled but gave wrong results, seen through the program's main window.
	/// </summary>
	public class SlipsTests : ClientFixture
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
