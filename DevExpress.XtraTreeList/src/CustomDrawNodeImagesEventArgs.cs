/*
 * Custom-draw event data for a node's select and state images, carrying their indexes, rectangles
 * and draw locations. The two index setters check a new value against the tree list's image lists,
 * reached through the node. With no list the write is ignored, and an out-of-range index becomes
 * -1.
 */
using System.Drawing;
using DevExpress.Utils.Drawing;
using DevExpress.Utils.Controls;
using System.Windows.Forms;
using DevExpress.Utils.Registrator;
using DevExpress.Utils;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList {
	#region CustomDrawNodeImagesEventArgs
	public class CustomDrawNodeImagesEventArgs : CustomDrawEventArgs {
		TreeListNode node;
		int selectImageIndex;
		int stateImageIndex;
		Rectangle selectRect;
		Rectangle stateRect;
		Point selectImageLocation;
		Point stateImageLocation;
		public CustomDrawNodeImagesEventArgs(GraphicsCache cache, Rectangle r, ViewStyle st, TreeListNode node, 
			int selectImageIndex, int stateImageIndex,
			Rectangle selectRect, Rectangle stateRect,
			Point selectImageLocation, Point stateImageLocation) : base(cache, r, st) {
				this.node = node;
				this.selectImageIndex = selectImageIndex;
				this.stateImageIndex = stateImageIndex;
				this.selectRect = selectRect;
				this.stateRect = stateRect;
				this.selectImageLocation = selectImageLocation;
				this.stateImageLocation = stateImageLocation;
		}
		/// <summary>
		/// Requires a non-null Node, since both index setters dereference it.
		/// </summary>
		private TreeList TreeList { get { return Node.TreeList; } }
		public TreeListNode Node { get { return node; } }
		public Rectangle SelectRect { get { return selectRect; } }
		public Rectangle StateRect { get { return stateRect; } }
		public Point SelectImageLocation { get { return selectImageLocation; } }
		public Point StateImageLocation { get { return stateImageLocation; } }
		public int SelectImageIndex { get { return selectImageIndex; } set {
			if(TreeList.SelectImageList == null) return;
			// Example: with 3 images, 2 is kept while 3 or -5 become -1, so the stored index is
			// either valid or -1.
			if(value < 0 || value > TreeList.SelectImageList.Images.Count - 1) value = -1;
			selectImageIndex = value;
		}}
		public int StateImageIndex { get { return stateImageIndex; } set {
			// Same rule as SelectImageIndex, checked against the state image list.
			if(TreeList.StateImageList == null) return;
			if(value < 0 || value > TreeList.StateImageList.Images.Count - 1) value = -1;
			stateImageIndex = value;
		}}
	} 
	#endregion
}
