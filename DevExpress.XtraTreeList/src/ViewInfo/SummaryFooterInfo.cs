/*
 * Holds footer layout. SummaryFooterInfo has a rectangle, footer items found by column through a
 * linear scan, and two recalculation flags. RowFooterInfo adds the node, the row above it, a level
 * and indent data. IndentInfo carries the tree-line brush, indent items and level width.
 */
using System.Collections;
using System.Drawing;
using DevExpress.XtraEditors;
using DevExpress.Utils.Drawing;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.Columns;
namespace DevExpress.XtraTreeList.ViewInfo {
	public class SummaryFooterInfo : DevExpress.Utils.Drawing.StyleObjectInfoArgs {
		public Rectangle FooterRect;
		public ArrayList FooterItems;
		public bool NeedsRecalcAll, NeedsRecalcRects;
		internal SummaryFooterInfo() {
			FooterRect = Rectangle.Empty;
			FooterItems = new ArrayList();
			// Both flags start true, so a new footer is marked for recalculation.
			NeedsRecalcAll = NeedsRecalcRects = true;
		}
		internal FooterItem this[TreeListColumn column] {
			get {
				foreach(FooterItem current in FooterItems) {
					// Returns the first item for the column, or null if none matches.
					if(current.Column == column) return current;
				}
				return null;
			}
		}
	}
	public class RowFooterInfo : SummaryFooterInfo {
		public IndentInfo IndentInfo;
		public Rectangle IndicatorRect;
		public TreeListNode Node;
		public RowInfo RowAbove;
		public int Level;
		/// <summary>
		/// Level starts at 0, and the caller assigns the node and the row above.
		/// </summary>
		internal RowFooterInfo(TreeListNode node, RowInfo rowAbove) {
			IndentInfo = new IndentInfo();
			IndicatorRect = Rectangle.Empty;
			this.Node = node;
			this.RowAbove = rowAbove;
			Level = 0;
		}
	}
	public class IndentInfo : DevExpress.Utils.Drawing.StyleObjectInfoArgs {
		public Brush TreeLineBrush;
		public ArrayList IndentItems;
		public int LevelWidth;
		internal IndentInfo() {
			TreeLineBrush = null;
			IndentItems = new ArrayList();
			LevelWidth = 0;
		}
		public Brush IndentBrush {
			// Uses the inherited Style's back brush and has no brush field of its own.
			get { return Style.BackBrush; }
		}
	}
}
