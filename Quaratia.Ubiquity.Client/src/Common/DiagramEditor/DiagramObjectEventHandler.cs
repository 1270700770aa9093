/*
 * Signature for handlers that receive the sender and a DiagramObjectEventArgs.
 */
namespace Quaratia.Ubiquity.Client.Common.DiagramEditor
{
	public delegate void DiagramObjectEventHandler(object sender, DiagramObjectEventArgs e);
	

}
