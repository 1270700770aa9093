using System.Drawing;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.ViewInfo;
namespace DevExpress.XtraTreeList {
	/// <summary>
	/// Provides information about the treelist’s user interface component located at a specific point within the treelist.
	/// </summary>
	public class TreeListHitInfo {
		/// <summary>
		/// Initializes a new instance of the TreeListHitInfo class.
		/// </summary>
		public TreeListHitInfo() {
			Clear();
		}
		internal TreeListHitInfo(TreeListHitTest ht) {
			// Clear runs first because Parse does not reset Column or Node for hit types that
			// leave them unset.
			Clear();
			Parse(ht);
		}
		internal void Clear() {
			Column = null;
			Node = null;
			HitInfoType =HitInfoType.None;
			MousePoint = Point.Empty;
			Bounds = Rectangle.Empty;
		}
		internal void Parse(TreeListHitTest ht) {			
			// The point, type and bounds are copied for every hit type. Only Column and Node
			// depend on the type.
			MousePoint = ht.MousePoint;
			HitInfoType = ht.HitInfoType;
			Bounds = ht.MouseDest;
			switch(ht.HitInfoType) {
				case HitInfoType.Column:
				case HitInfoType.ColumnEdge:
					// Column hits expect ColumnInfo to be set. The customization form tolerates a
					// null ColumnInfo.
					Column = ht.ColumnInfo.Column;
					break;
				case HitInfoType.CustomizationForm:
					if(ht.ColumnInfo == null) break;
					Column = ht.ColumnInfo.Column;
					break;
				case HitInfoType.RowIndicator:
				case HitInfoType.RowIndicatorEdge:
				case HitInfoType.RowIndent:
				case HitInfoType.Row:
				case HitInfoType.RowPreview:
				case HitInfoType.Button:
				case HitInfoType.StateImage:
				case HitInfoType.SelectImage:
					// Row-area hits expect RowInfo to be set and give a node but no column.
					Node = ht.RowInfo.Node;
					break;
				case HitInfoType.RowFooter:
					// A row footer always yields a node, and yields a column only when a footer
					// item was hit.
					Node = ht.RowFooterInfo.Node;
					if(ht.FooterItem == null) break;
					Column = ht.FooterItem.Column;
					break;
				case HitInfoType.Cell:
					Node = ht.RowInfo.Node;
					Column = ht.ColumnInfo.Column;
					break;
				// A summary footer gives at most a column and never a node.
				case HitInfoType.SummaryFooter:
					if(ht.FooterItem == null) break;
					Column = ht.FooterItem.Column;
					break;
				// These hit types leave both Column and Node null.
				case HitInfoType.Empty:
				case HitInfoType.ColumnButton:
				case HitInfoType.BehindColumn:
				default:
					break;
			}
		}

		/// <summary>
		/// Gets the column at the checked position.
		/// </summary>
		public TreeListColumn Column;
		/// <summary>
		/// Gets the node at the checked position.
		/// </summary>
		public TreeListNode Node;
		/// <summary>
		/// Gets the type of the element at the checked position.
		/// </summary>
		public HitInfoType HitInfoType;
		/// <summary>
		/// Gets the point that is being checked.
		/// </summary>
		public Point MousePoint;
		/// <summary>
		/// Gets the checked element’s bounds.
		/// </summary>
		public Rectangle Bounds;
	}
}
