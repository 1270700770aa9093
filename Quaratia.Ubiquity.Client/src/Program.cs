using System;
using System.Windows.Forms;

using Quaratia.Ubiquity.Client.Menus;
using Quaratia.Ubiquity.Client.ToolBoxes;
using Quaratia.Ubiquity.Client.Workspaces;

namespace Quaratia.Ubiquity.Client
{
	/// <summary>
	/// The program's start.
	/// </summary>
	public class Program
	{
		[STAThread]
		public static void Main()
		{
			Application.EnableVisualStyles();
			ApplicationFiles.Initialize();

			MainForm client = CreateClient();
			Application.Run(client);

			ApplicationFiles.Cleanup();
		}

		/// <summary>
		/// The main window with its default document and every component. The document comes
		/// first, as the tool boxes read it when bound; BaseMenus comes before the other
		/// components, as it lists only those added after it. The window announces the document
		/// again when it opens, so the page tree selects Home.
		/// </summary>
		public static MainForm CreateClient()
		{
			MainForm client = new MainForm();
			client.LoadDefaultDocument();

			client.Components.Add(new BaseMenus());
			client.Components.Add(new FileEditMenus());
			client.Components.Add(new TextEditingMenus());

			client.ToolBoxes.Add(new PageListToolbox());
			client.ToolBoxes.Add(new LibraryToolbox());
			client.ToolBoxes.Add(new ReferenceToolbox());
			client.ToolBoxes.Add(new TemplateToolbox());
			client.ToolBoxes.Add(new PropertyGridToolBox());
			client.ToolBoxes.Add(new LinkEditToolbox());
			client.ToolBoxes.Add(new AnnLinkListToolbox());

			client.Workspaces.Add(new WireframeEditorWorkspace());
			client.Workspaces.Add(new PageExplorerWorkspace());
			client.Workspaces.Add(new VisionWorkspace());

			return client;
		}
	}
}
