/*
 * Event data for a node click, adding the click point to the node carried by the base node event
 * data.
 */
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList {
	public class NodeClickEventArgs : NodeEventArgs {
		private Point point;
		public NodeClickEventArgs(TreeListNode node, Point point) : base(node) {
			this.point = point;
		}
		public Point Point { get { return point; } }
	}
}
