/*
 * Signature for handlers that receive the sender and a ColorSelectedEventArgs.
 */
namespace Quaratia.Ubiquity.Client.Common.ColorSelector
{
	public delegate void ColorSelectedEventHandler(object sender, ColorSelectedEventArgs ea);
}
