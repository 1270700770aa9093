/*
 * A panel that passes one TextEditController to every child that implements IControlledEditor. It
 * also reports the capabilities those children have in common. Adding or removing an editor child
 * hooks or unhooks its CapabilitiesChanged event and then recomputes the shared value. A
 * capability change in any child also triggers a recompute, and each recompute raises the panel's
 * own CapabilitiesChanged.
 */
using System;
using System.Windows.Forms;

namespace Quaratia.Ubiquity
{
	/// <summary>
	/// Summary description for ControlledPanel.
	/// </summary>
	public class ControlledPanel : Panel, IControlledEditor
	{
		public event EventHandler CapabilitiesChanged = null;
		private void OnCapabilitiesChanged(EventArgs e)
		{
			if (CapabilitiesChanged != null)
				CapabilitiesChanged(this, e);
		}

		/// <summary>
		/// ANDs together the flags of every editor child. For example, a child with All and a child
		/// with a subset give that subset. With no editor children the result is None, not the
		/// starting All. Other controls are ignored.
		/// </summary>
		private void ResetCapabilities()
		{
			int children = 0;
			TextEditCapabilities capabilities = TextEditCapabilities.All;

			foreach(Control c in Controls)
			{
				IControlledEditor childControl = c as IControlledEditor;
				if (childControl != null)
				{
					children++;
					capabilities &= childControl.Capabilities;
				}
			}

			_Capabilities = (children == 0 ? TextEditCapabilities.None : capabilities);
			OnCapabilitiesChanged(EventArgs.Empty);
		}

		private void Control_CapabilitiesChanged(object sender, EventArgs e)
		{
			ResetCapabilities();
		}

		protected override void OnControlAdded(ControlEventArgs e)
		{
			IControlledEditor childControl = e.Control as IControlledEditor;
			if (childControl != null)
			{
				// The controller is handed over before the recompute, so the new child matches its
				// siblings from the start.
				childControl.Controller = _Controller;
				childControl.CapabilitiesChanged += new EventHandler(Control_CapabilitiesChanged);
				ResetCapabilities();
			}
			base.OnControlAdded (e);
		}

		protected override void OnControlRemoved(ControlEventArgs e)
		{
			IControlledEditor childControl = e.Control as IControlledEditor;
			if (childControl != null)
			{
				// A removed child loses the controller, so it no longer reacts to the panel's
				// controller.
				childControl.Controller = null;
				childControl.CapabilitiesChanged -= new EventHandler(Control_CapabilitiesChanged);
				ResetCapabilities();
			}
			base.OnControlRemoved (e);
		}

		/// <summary>
		/// Only ResetCapabilities writes this field. It starts at None to match an empty panel.
		/// </summary>
		TextEditCapabilities _Capabilities = TextEditCapabilities.None;
		public TextEditCapabilities Capabilities
		{
			get { return _Capabilities; }
		}

		private TextEditController _Controller;

		public TextEditController Controller
		{
			get { return _Controller; }
			set 
			{ 
				// Gives the same controller to every current editor child; children added later
				// get it in OnControlAdded. It raises CapabilitiesChanged without recomputing the
				// flags.
				_Controller = value;
				foreach(Control c in Controls)
				{
					IControlledEditor childControl = c as IControlledEditor;
					if (childControl != null)
					{
						childControl.Controller = value;
					}
				}
				OnCapabilitiesChanged(EventArgs.Empty);
			}
		}
	}
}
