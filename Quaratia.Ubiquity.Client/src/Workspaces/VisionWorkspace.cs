using System;
using System.Windows.Forms;
using Quaratia.Ubiquity.Client;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Client.ToolBoxes;
using Quaratia.Ubiquity.Component;

namespace Quaratia.Ubiquity.Client.Workspaces
{
	public class VisionWorkspace : WorkspaceBase
	{
		/// <summary>
		/// This instance is replaced in the constructor. Only the second one is docked and added to
		/// Controls.
		/// </summary>
		PropertyTree _PropertyTree = new PropertyTree();

		public VisionWorkspace()
		{
			_PropertyTree = new PropertyTree();
			_PropertyTree.Dock = DockStyle.Fill;
			Controls.Add(_PropertyTree);
		}

		public override string[] EditorTypeNames
		{
			get
			{
				return new string[] {"Quaratia:DesignDocument",};
			}
		}

		protected override void OnClientBound(EventArgs e)
		{
			this.Client.OuterObjectChanged += new EventHandler(Client_OuterObjectChanged);
			base.OnClientBound (e);
		}

		private void Client_OuterObjectChanged(object sender, EventArgs e)
		{
			// Only objects whose TypeName is in EditorTypeNames are shown. Any other outer object
			// (or none) leaves the previous one in the property tree.
			if (Client.OuterObject != null && System.Array.IndexOf(EditorTypeNames, Client.OuterObject.TypeName) >= 0)
				_PropertyTree.CurrentObject = this.Client.OuterObject;
		}
	}
}
