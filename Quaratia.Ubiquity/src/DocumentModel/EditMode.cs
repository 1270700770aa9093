/*
 * Lists where an object's editor opens: in place or in a dialog.
 */
namespace Quaratia.Ubiquity.DocumentModel
{
	public enum EditMode
	{
		InPlace,
		ModalDialog,
		ModlessDialog
	}
}
