/*
 * Lists the kinds of document data values and of page fragments.
 */
namespace Quaratia.Ubiquity.DocumentModel
{
	public enum DocumentDataType
	{
		Text,
		Number,
		Date,
		SelectList,
		Hyperlink,
		Workflow
	}

	public enum PageFragmentType
	{
		Reference,
		Page,
		Template		
	}
}
