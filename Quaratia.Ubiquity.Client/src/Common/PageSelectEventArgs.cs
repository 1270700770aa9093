/*
 * Holds the Page passed to its constructor and exposes it read-only, so the selected page cannot
 * be replaced after creation.
 */
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;

namespace Quaratia.Ubiquity.Client.Common
{
	public class PageSelectEventArgs
	{
		private Quaratia.Ubiquity.DocumentModel.Page _SelectedPage;
		public PageSelectEventArgs(Quaratia.Ubiquity.DocumentModel.Page selectedPage)
		{
			_SelectedPage = selectedPage;
		}

		public Quaratia.Ubiquity.DocumentModel.Page SelectedPage
		{
			get{return _SelectedPage;}
		}
	}	
}
