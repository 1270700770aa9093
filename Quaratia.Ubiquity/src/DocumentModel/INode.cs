/*
 * Declares the delegate types for node events and for changes in node order.
 */
using Quaratia.Ubiquity.Collections;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	public delegate void NodeEventHandler(object sender, NodeEventArgs e);

	public delegate void OrderChangedEventHandler(object sender, OrderChangedEventArgs e);
}
