/*
 * Lists how the diagram's background grid is drawn: dots, lines or none.
 */
namespace Quaratia.Ubiquity.DocumentModel
{
	public enum GridStyle
	{
		Dots,
		Lines,
		None
	}
}
