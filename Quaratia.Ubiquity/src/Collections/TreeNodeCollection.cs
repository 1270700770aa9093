/*
 * Declares the delegate type for handlers of collection-change events.
 */
namespace Quaratia.Ubiquity.Collections
{
	public delegate void CollectionChangedEventHandler(object sender, CollectionChangedEventArgs e);
}
