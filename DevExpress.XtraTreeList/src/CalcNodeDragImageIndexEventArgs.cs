/*
 * Event data for choosing the drag arrow image over a node, with the pointer already in client
 * coordinates.
 */
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList {
	public class CalcNodeDragImageIndexEventArgs : NodeEventArgs {
		private int imageIndex;
		private Point ptClient;
		public CalcNodeDragImageIndexEventArgs(TreeListNode overNode, int imageIndex, Point ptClient) : base(overNode) { 
			this.imageIndex = imageIndex;
			this.ptClient = ptClient;
		}
		public Point PtClient { get { return ptClient; } }
		/// <summary>
		/// StateData seeds this with 1 when inserting before the row and 0 otherwise, and a handler
		/// may replace it.
		/// </summary>
		public int ImageIndex {
			get { return imageIndex; }
			set { imageIndex = value; }
		}
	}
}
