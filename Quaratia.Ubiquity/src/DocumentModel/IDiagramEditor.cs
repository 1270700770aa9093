/*
 * Declares what a diagram editor must do: apply its current transform to a graphics surface and
 * apply a document edit.
 */
using System.Drawing;

using Quaratia.Ubiquity.DocumentModel.Edit;

namespace Quaratia.Ubiquity.DocumentModel
{
	public interface IDiagramEditor
	{
		void ApplyCurrentTransform(Graphics gfx);

		void ApplyEdit(DocumentEdit edit);
	}
}
