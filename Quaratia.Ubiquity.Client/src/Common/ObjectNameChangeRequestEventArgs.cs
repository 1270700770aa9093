/*
 * Signature for handlers that receive the sender and an ObjectNameChangeRequestArgs.
 */
namespace Quaratia.Ubiquity.Client.Common
{
	public delegate void ObjectNameChangeRequestHandler(object sender, ObjectNameChangeRequestArgs e);
}
