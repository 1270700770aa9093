/*
 * Base for tool boxes: it keeps the component's resources, the bound client and a visibility flag
 * whose real changes raise BoxVisibleChanged.
 */
using System;
using System.Windows.Forms;

namespace Quaratia.Ubiquity.Component
{
	/// <summary>
	/// A component shown as a docked tool box; ImageIndex picks its tab image in the client's
	/// tool box image list.
	/// </summary>
	public class ToolBoxBase : UserControl, IToolBox
	{
		private ComponentResources _Resources = new ComponentResources();
		private IClient _Client;
		private int _ImageIndex = -1;
		private bool _BoxVisible = true;

		public event EventHandler BoxVisibleChanged;

		public ComponentResources Resources
		{
			get
			{
				return _Resources;
			}
		}

		public IClient Client
		{
			get
			{
				return _Client;
			}
			set
			{
				_Client = value;
				// Runs after the field is stored, so an override can use Client. It runs on every
				// assignment, even a repeated or null one.
				OnClientBound(EventArgs.Empty);
			}
		}

		protected virtual void OnClientBound(EventArgs e)
		{
		}

		public virtual string Caption
		{
			get
			{
				return "";
			}
		}

		public int ImageIndex
		{
			get
			{
				return _ImageIndex;
			}
			set
			{
				_ImageIndex = value;
			}
		}

		public bool BoxVisible
		{
			get
			{
				return _BoxVisible;
			}
			set
			{
				// Setting the current value again raises nothing.
				if (_BoxVisible == value)
					return;
				_BoxVisible = value;
				if (BoxVisibleChanged != null)
					BoxVisibleChanged(this, EventArgs.Empty);
			}
		}
	}
}
