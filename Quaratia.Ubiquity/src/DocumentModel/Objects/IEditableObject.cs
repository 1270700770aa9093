/*
 * Declares an object that reports whether it can be edited and supplies its editor and edit mode.
 */
namespace Quaratia.Ubiquity.DocumentModel.Objects
{
	public interface IEditableObject
	{
		bool CanEdit { get; }

		object GetEditor(IDiagramEditor diagEd, out EditMode mode);
	}
}
