namespace Quaratia.Ubiquity.DocumentModel
{
	/// <summary>
	/// Marks diagram objects that belong to the editor itself rather than to the page.
	/// </summary>
	public interface IInternalDiagramObject
	{
	}
}
