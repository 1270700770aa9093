/*
 * Lists the four edits a tree node can undergo: add, delete, move, rename.
 */
namespace Quaratia.Ubiquity.DocumentModel.Edit
{
	public enum TreeEditType
	{
		AddNode,
		DeleteNode,
		MoveNode,
		RenameNode
	}
}
