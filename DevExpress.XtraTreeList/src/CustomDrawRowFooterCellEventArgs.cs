/*
 * Custom-draw event data for a summary footer cell tied to a particular node, adding that node to
 * the footer-cell context of column, summary type, text and painter.
 */
using System;
using System.Drawing;
using DevExpress.Utils.Drawing;
using DevExpress.Utils.Controls;
using System.Windows.Forms;
using DevExpress.Utils.Registrator;
using DevExpress.Utils;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList {
	#region CustomDrawRowFooterCellEventArgs
	public class CustomDrawRowFooterCellEventArgs : CustomDrawFooterCellEventArgs {
		TreeListNode node;
		public CustomDrawRowFooterCellEventArgs(GraphicsCache cache, Rectangle r, ViewStyle st, DevExpress.XtraTreeList.Columns.TreeListColumn column,
			TreeListNode node, SummaryItemType itemType, String text, ObjectPainter painter) : base(cache, r, st, column, itemType, text, painter) {
				this.node = node;
		}
		public TreeListNode Node { get { return node; } }
	} 
	#endregion
}
