/*
 * Signature for handlers that receive the sender and an ObjectNameChangedEventArgs.
 */
namespace Quaratia.Ubiquity.Client.Common
{
	public delegate void ObjectNameChangedHandler(object sender, ObjectNameChangedEventArgs e);
}
