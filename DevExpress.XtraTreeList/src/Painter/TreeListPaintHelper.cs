/*
 * Provides the default painting for tree list elements, each routine taking the custom-draw event
 * args for one element. Most hand the element's ObjectArgs to the supplied painter, while preview,
 * image and footer-cell routines fill the style's background and draw text or list images
 * themselves.
 */
namespace DevExpress.XtraTreeList.Painter {
	#region using block
	using System;
	using System.Drawing;
	using System.Windows.Forms;
	using DevExpress.Utils;
	using DevExpress.Utils.Drawing;
	using DevExpress.Utils.Drawing.Helpers;
	using DevExpress.Utils.Paint;
	using DevExpress.XtraEditors.ViewInfo;
	using DevExpress.XtraEditors.Drawing;
	using DevExpress.XtraTreeList.ViewInfo;
	#endregion

	public class TreeListPaintHelper : ITreeListPaintHelper {
		protected ImageList il_Indicator;
		public TreeListPaintHelper(ImageList il_Indicator) {
			this.il_Indicator = il_Indicator;
		}

		public virtual void DrawFooterBackGround(CustomDrawEventArgs e) {
			e.Painter.DrawObject(e.ObjectArgs);
		}

		public virtual void DrawOpenCloseButton(CustomDrawNodeButtonEventArgs e) {
			e.Painter.DrawObject(e.ObjectArgs);
		}

		public virtual void DrawIndicator(CustomDrawNodeIndicatorEventArgs e) {
			e.Painter.DrawObject(e.ObjectArgs);
			DrawIndicatorImage(e.Graphics, e.Bounds, e.ImageIndex);
		}

		/// <summary>
		/// The event's cache is attached to the object args only for this draw and cleared
		/// afterwards.
		/// </summary>
		public virtual void DrawColumn(CustomDrawColumnHeaderEventArgs e) {
			e.ObjectArgs.Cache = e.Cache;
			e.Painter.DrawObject(e.ObjectArgs);
			e.ObjectArgs.Cache = null;
		}

		public virtual void DrawNodePreview(CustomDrawNodePreviewEventArgs e) {
			XPaint.Graphics.FillRectangle(e.Graphics, e.Style.BackBrush, e.Bounds);
			// Preview text is inset 2 pixels on the left and right.
			Rectangle bound = Rectangle.Inflate(e.Bounds, -2, 0);
			XPaint.Graphics.DrawString(e.Graphics, e.PreviewText, e.Style.Font, e.Style.ForeBrush, bound, e.Style.StrFormat);
		}

		public virtual void DrawNodeSelectImage(CustomDrawNodeImagesEventArgs e) {
			XPaint.Graphics.FillRectangle(e.Graphics, e.Style.BackBrush, e.SelectRect);
			// An index of -1 means no image, but the background is still filled.
			if(e.SelectImageIndex != -1) {
				e.Node.TreeList.SelectImageList.Draw(e.Graphics, e.SelectImageLocation, e.SelectImageIndex);
			}
		}

		public virtual void DrawNodeStateImage(CustomDrawNodeImagesEventArgs e) {
			XPaint.Graphics.FillRectangle(e.Graphics, e.Style.BackBrush, e.StateRect);
			if(e.StateImageIndex != -1) {
				e.Node.TreeList.StateImageList.Draw(e.Graphics, e.StateImageLocation, e.StateImageIndex);
			}
		}

		/// <summary>
		/// Row-footer cells are drawn exactly like footer cells.
		/// </summary>
		public virtual void DrawRowFooterCell(CustomDrawRowFooterCellEventArgs e) { 
			DrawFooterCell(e);
		}
		
		public virtual void DrawFooterCell(CustomDrawFooterCellEventArgs e) {
			// For SummaryItemType.None nothing is drawn, not even the background. Otherwise the
			// text goes inside the painter's client rectangle, shrunk by 1 pixel on each side.
			if(e.ItemType != SummaryItemType.None) { 
				e.Painter.DrawObject(e.ObjectArgs);
				XPaint.Graphics.DrawString(e.Graphics, e.Text, e.Style.Font, e.Style.ForeBrush, Rectangle.Inflate(e.Painter.GetObjectClientRectangle(e.ObjectArgs), -1, -1), e.Style.StrFormat);
			}
		}
	
		/// <summary>
		/// Centres the image in the bounds. For example, a width of 20 with a 16-pixel image draws
		/// at Left + 2. A null list or an out-of-range index draws nothing.
		/// </summary>
		protected virtual void DrawIndicatorImage(Graphics g, Rectangle r, int imageIndex) {
			if(il_Indicator == null) return;
			if(imageIndex > -1 && imageIndex < il_Indicator.Images.Count) {
				il_Indicator.Draw(g, r.Left + (r.Width - il_Indicator.ImageSize.Width)/2, r.Top + (r.Height - il_Indicator.ImageSize.Height)/2, imageIndex);
			}
		}
	}
}
