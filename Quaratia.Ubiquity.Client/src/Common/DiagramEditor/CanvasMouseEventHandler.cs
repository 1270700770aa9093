/*
 * Declares a canvas mouse handler signature and a four-value MouseAction enum.
 */
namespace Quaratia.Ubiquity.Client.Common.DiagramEditor
{
	public delegate void CanvasMouseEventHandler(object sender, CanvasMouseEventArgs e);
	public enum MouseAction { Down, Up, Click, DoubleClick }

}
