/*
 * Signature for handlers that receive the sender and a PageSelectEventArgs.
 */
namespace Quaratia.Ubiquity.Client.Common
{
	public delegate void PageSelectEventHandler(object sender, PageSelectEventArgs psea);
}
