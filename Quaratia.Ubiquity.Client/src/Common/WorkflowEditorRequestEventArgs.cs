/*
 * Signature for handlers that receive the sender and a WorkflowEditorRequestArgs.
 */
namespace Quaratia.Ubiquity.Client.Common
{
	public delegate void WorkflowEditorRequestHandler(object sender, WorkflowEditorRequestArgs wera);
}
