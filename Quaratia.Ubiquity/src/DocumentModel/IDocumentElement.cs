/*
 * Declares the delegate type for handlers notified when a property is deleted.
 */
namespace Quaratia.Ubiquity.DocumentModel
{
	public delegate void PropertyDeletedEventHandler(object sender, PropertyDeletedEventArgs pdea);
}
