using System.Drawing;
using DevExpress.Utils;
namespace DevExpress.XtraTreeList.ViewInfo {
	/// <summary>
	/// Cached brushes, styles and measured sizes for drawing; NeedsRestore starts true so the first
	/// pass fills them before use.
	/// </summary>
	public class ResourceInfo {
		public bool NeedsRestore = true;
		public Brush treeLineEvenBrush = null, treeLineOddBrush = null, treeLineFocusedBrush = null, treeLineHideBrush = null, 
			treeLineSelectionBrush = null, ControlBackBrush = null;
		public ViewStyle VertLineStyle = null, HorzLineStyle = null, EmptyStyle = null,
			OddRowStyle = null, EvenRowStyle = null, FocusedRowStyle = null, HideSelectionStyle = null, HeaderStyle = null, 
			FooterPanelStyle = null, GroupFooterStyle = null, SelectedRowStyle = null, PreviewStyle = null;
		public Size StateImageSize = Size.Empty, SelectImageSize = Size.Empty;
		internal int minRowHeight = 0, rowHeight = 0, previewRowHeight = 0, columnPanelHeight = 0, 
			footerPanelHeight = 0, groupFooterHeight = 0, PlusMinusButtonSize = 0, footerPanelCellHeight = 0, groupFooterCellHeight = 0;
		/// <summary>
		/// Widths of the horizontal and vertical grid lines: 1 while ShowHorzLines or ShowVertLines
		/// is set, otherwise 0. They stay zero until the resources are first restored.
		/// </summary>
		internal int horzLineWidth = 0, vertLineWidth = 0;
	}
}
