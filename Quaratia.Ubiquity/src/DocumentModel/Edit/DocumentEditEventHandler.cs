/*
 * Declares the delegate type for handlers of document edit events.
 */
using Quaratia.Ubiquity.Collections;

namespace Quaratia.Ubiquity.DocumentModel.Edit
{
	public delegate void DocumentEditEventHandler(object sender, DocumentEditEventArgs e);
}
