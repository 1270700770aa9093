using System.Windows.Forms;
namespace DevExpress.XtraTreeList.Scrolling {
	/// <summary>
	/// Raised with no arguments; handlers read the new scroll state themselves.
	/// </summary>
	internal delegate void ScrollInfoChangedHandler();
}
