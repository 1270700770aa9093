/*
 * Lists the edit actions on a diagram: shape edits, z-order moves, links, annotations and setting
 * a template.
 */
namespace Quaratia.Ubiquity.DocumentModel.Edit
{
	public enum DiagramEditAction
	{
		Delete,
		Move,
		Resize,
		Add,
		Group,
		Ungroup,
		BringToFront,
		SendToBack,
		BringForward,
		SendBackward,

		AddLink,
		RemoveLink,

		AddAnnotation,
		RemoveAnnotation,

		SetTemplate
	}
}
