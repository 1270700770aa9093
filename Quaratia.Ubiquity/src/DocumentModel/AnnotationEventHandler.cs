/*
 * Declares the delegate type that handlers of annotation events must match.
 */
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Edit;

namespace Quaratia.Ubiquity.DocumentModel
{
	public delegate void AnnotationEventHandler(object sender, AnnotationEventArgs e);
}
