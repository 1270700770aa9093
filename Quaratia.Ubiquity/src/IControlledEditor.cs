/*
 * Declares a text editor that exposes its current capabilities and a settable controller, and
 * raises an event when its capabilities change.
 */
using System;
using System.Windows.Forms;

namespace Quaratia.Ubiquity
{
	public interface IControlledEditor
	{
		event EventHandler CapabilitiesChanged;

		TextEditCapabilities Capabilities { get; }

		TextEditController Controller { get; set; }
	}
}
