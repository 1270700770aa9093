/*
 * Lists the two ways a diagram can be rendered: graphics or HTML.
 */
namespace Quaratia.Ubiquity.DocumentModel.DiagramEditor
{
	public enum DiagramRenderType
	{
		Graphics,
		Html
	}
}
