/*
 * A form subclass whose constructor does nothing; it adds no behavior.
 */
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;

namespace Quaratia.Ubiquity.Client.Common
{
	public class LinkingElementHyperlinkDialog : Form
	{
        public LinkingElementHyperlinkDialog()
		{
		}
    }
}
