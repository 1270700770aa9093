/*
 * Workspace whose only addition to WorkspaceBase is listing "Quaratia:Sitemap" as its single
 * editor type name.
 */
using System.Windows.Forms;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Component;


namespace Quaratia.Ubiquity.Client.Workspaces
{
	public class PageExplorerWorkspace:WorkspaceBase
	{
		public PageExplorerWorkspace()
		{
		}

		
		public override string[] EditorTypeNames
		{
			get
			{
				return new string[] {"Quaratia:Sitemap",};
			}
		}
	}
}
