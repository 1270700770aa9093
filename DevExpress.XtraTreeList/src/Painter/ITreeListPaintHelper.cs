using DevExpress.XtraTreeList.Drawing;
namespace DevExpress.XtraTreeList.Painter {
    /// <summary>
    /// Contains a collection of virtual methods required to override the TreeList's default drawing infrastructure. 
    /// </summary>
	public interface ITreeListPaintHelper {
		/// <summary>
		/// Each method draws one element from the given event args; an implementation replaces the
		/// default drawing for it.
		/// </summary>
		void DrawOpenCloseButton(CustomDrawNodeButtonEventArgs e);
		void DrawColumn(CustomDrawColumnHeaderEventArgs e);
		void DrawNodePreview(CustomDrawNodePreviewEventArgs e);
		void DrawNodeSelectImage(CustomDrawNodeImagesEventArgs e);
		void DrawNodeStateImage(CustomDrawNodeImagesEventArgs e);
		void DrawIndicator(CustomDrawNodeIndicatorEventArgs e);
		void DrawFooterBackGround(CustomDrawEventArgs e);
		void DrawRowFooterCell(CustomDrawRowFooterCellEventArgs e);
		void DrawFooterCell(CustomDrawFooterCellEventArgs e);
	}
}
