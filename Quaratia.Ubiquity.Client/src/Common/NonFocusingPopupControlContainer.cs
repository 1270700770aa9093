/*
 * Subclass of the DevExpress popup container; its constructor only calls the base and adds
 * nothing.
 */
using System.Windows;
using System.Windows.Forms;
using DevExpress.XtraBars;
namespace Quaratia.Ubiquity.Client.Common
{
	public class NonFocusingPopupControlContainer : DevExpress.XtraBars.PopupControlContainer
	{
		#region Constructor
		public NonFocusingPopupControlContainer() : base()
		{
		}
	}
	#endregion
}
