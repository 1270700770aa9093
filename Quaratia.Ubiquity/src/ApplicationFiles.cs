/*
 * Finds the per-user settings folder and makes a new temporary folder for each run. If the
 * Libraries subfolder of the settings folder is missing, it first fills the settings folder from a
 * DefaultSettings folder next to the executable. Initialize must run before any path property is
 * read, because SettingsPath and TemporaryPath read static fields that only it sets. Cleanup and
 * ResetTemporaryPath act only on the temporary folder.
 */
using System;
using System.IO;
using System.Windows.Forms;

namespace Quaratia.Ubiquity
{
	/// <summary>
	/// Summary description for ApplicationFiles.
	/// </summary>
	public class ApplicationFiles
	{
		/// <summary>
		/// Set from Application.LocalUserAppDataPath; LibraryPath and the folders under it are
		/// built from this path.
		/// </summary>
		private static DirectoryInfo _SettingsDirectory;
		/// <summary>
		/// A folder with a GUID name under the system temp path, created by each call to
		/// Initialize.
		/// </summary>
		private static DirectoryInfo _TemporaryDirectory;

		/// <summary>
		/// Private constructor because every member is static.
		/// </summary>
		private ApplicationFiles()
		{
		}

		public static void Initialize()
		{
			// Paths must be set before LibraryPath is read. The copy runs only while Libraries is
			// missing, so later runs keep the user's files.
			InitializePaths();
			if (!Directory.Exists(LibraryPath))
				CopyDirectory(DefaultSettingsPath, SettingsPath);
			
			DirectoryInfo temp = new DirectoryInfo(Path.GetTempPath());
			DirectoryInfo[] tempDirs = temp.GetDirectories("Ubiquity");

			// The new GUID name keeps this run's temporary files apart from those of other runs.
			_TemporaryDirectory = temp.CreateSubdirectory(Guid.NewGuid().ToString());
		}

		private static void InitializePaths()
		{
			_SettingsDirectory = new DirectoryInfo(Application.LocalUserAppDataPath);
			
			if (!Directory.Exists(LibraryPath))
				CopyDirectory(DefaultSettingsPath, SettingsPath);

			DirectoryInfo temp = new DirectoryInfo(Path.GetTempPath());
			DirectoryInfo[] tempDirs = temp.GetDirectories("Ubiquity");
		}

		public static void Cleanup()
		{
			// The true flag deletes the folder together with all files and subfolders in it.
			Directory.Delete(TemporaryPath, true);
		}

		/// <summary>
		/// Empties the temporary folder by deleting it and creating it again at the same path.
		/// </summary>
		public static void ResetTemporaryPath()
		{
			if (Directory.Exists(TemporaryPath))
				Directory.Delete(TemporaryPath, true);

			Directory.CreateDirectory(TemporaryPath);
		}

		/// <summary>
		/// Copies the tree recursively. Files already in dest are overwritten, and each subfolder
		/// is created before the method recurses into it.
		/// </summary>
		private static void CopyDirectory(string src, string dest)
		{
			DirectoryInfo di = new DirectoryInfo(src);
			foreach(FileSystemInfo info in di.GetFileSystemInfos())
			{
				string newDest = System.IO.Path.Combine(dest, info.Name);
				if (info is FileInfo)
					File.Copy(info.FullName, newDest, true);
				else
					// directory
				{
					Directory.CreateDirectory(newDest);
					CopyDirectory(info.FullName, newDest);
				}

			}
		}
		public static string SettingsPath
		{
			get { return _SettingsDirectory.FullName; }
		}
		/// <summary>
		/// Initialize checks whether this folder exists to decide whether the defaults were already
		/// copied.
		/// </summary>
		public static string LibraryPath
		{
			get { return Path.Combine(SettingsPath, "Libraries"); }
		}
		public static string HtmlLibraryPath
		{
			get { return Path.Combine(LibraryPath, "Html"); }
		}
		public static string WorkflowLibraryPath
		{
			get { return Path.Combine(LibraryPath, "Workflow"); }
		}
		public static string DefaultSettingsPath
		{
			get { return Path.Combine(Application.StartupPath, "DefaultSettings"); }
		}
		public static string TemporaryPath
		{
			get { return _TemporaryDirectory.FullName; }
		}
	}
}
