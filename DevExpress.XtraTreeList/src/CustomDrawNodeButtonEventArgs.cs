/*
 * Custom-draw event data for a node's expand/collapse button, whose object args are an open/close
 * button info set to match the node's expanded state when constructed.
 */
using System.Drawing;
using DevExpress.Utils.Drawing;
using DevExpress.Utils.Controls;
using System.Windows.Forms;
using DevExpress.Utils.Registrator;
using DevExpress.Utils;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList {
	#region CustomDrawNodeButtonEventArgs
	public class CustomDrawNodeButtonEventArgs : CustomDrawEventArgs {
		TreeListNode node;
		public CustomDrawNodeButtonEventArgs(GraphicsCache cache, Rectangle r, ViewStyle st, TreeListNode node, ObjectPainter painter) 
			: base(cache, r, st, painter) {
				// The node must be stored before Opened is synced on the next line, because
				// Expanded reads Node.
				this.node = node;
				((OpenCloseButtonInfoArgs)_objectArgs).Opened = Expanded;
		}
		protected override ObjectInfoArgs CreateObjectArgs() { return new OpenCloseButtonInfoArgs(Cache, Bounds, false, Style, ObjectState.Normal); }
		public TreeListNode Node { get { return node; } }
		/// <summary>
		/// Reads the node live on every call rather than caching it, so a null node throws here.
		/// </summary>
		public bool Expanded { get { return Node.Expanded; } }
	} 
	#endregion
}
