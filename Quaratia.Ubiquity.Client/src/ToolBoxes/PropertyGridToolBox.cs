/*
 * Shows a PropertyTree for the client's current inner object and replaces its object on each
 * InnerObjectChanged. When the client requests that editors be cleared, the tree saves its values.
 * When focus leaves this toolbox, its repository is cleared.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Component;

using Quaratia.Ubiquity.Client.Common;

namespace Quaratia.Ubiquity.Client.ToolBoxes
{
	/// <summary>
	/// This class displays the ToolBox
	/// </summary>
	public class PropertyGridToolBox : Quaratia.Ubiquity.Component.ToolBoxBase
	{
		private PropertyTree _PropertyTree = new PropertyTree();

		public PropertyGridToolBox() : base()
		{
			this.ImageIndex = 2;

			// 
			// _PropertyTree 
			// 

			_PropertyTree.Dock = DockStyle.Fill;

			// The tree is the toolbox's only child and fills it.
			this.Controls.Add(_PropertyTree);

			// Leave is this toolbox's own event, not the tree's.
			this.Leave+=new EventHandler(PropertyGridToolBox_Leave);
		}

		// Overridden method
		override protected void OnClientBound(EventArgs e)
		{
			this.Client.InnerObjectChanged += new EventHandler(Client_InnerObjectChanged);
			this.Client.ClearEditorsRequested+=new EventHandler(Client_ClearEditorsRequested);

			base.OnClientBound (e);
		}

		public override string Caption
		{
			get { return "Annotations"; }
		}

		private void Client_InnerObjectChanged(object sender, EventArgs e)
		{
			_PropertyTree.CurrentObject = Client.InnerObject;
		}

		private void PropertyGridToolBox_Leave(object sender, EventArgs e)
		{
			_PropertyTree.ClearRepository();
		}

		private void Client_ClearEditorsRequested(object sender, EventArgs e)
		{
			_PropertyTree.HandleSave();
		}
	}
}
