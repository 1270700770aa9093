/*
 * Lists the actions for adding workflow nodes: before, after, or as a child.
 */
namespace Quaratia.Ubiquity.DocumentModel
{
	public enum WorkflowNodeAction
	{
		None, InsertSiblingBefore, InsertSiblingAfter, InsertChild
	}
}
