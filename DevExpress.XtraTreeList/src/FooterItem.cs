/*
 * Describes one footer cell by its rectangle, display text, column and summary type; the
 * parameterless constructor gives an empty rectangle, empty text, no column and
 * SummaryItemType.None.
 */
using System.Drawing;
using DevExpress.XtraTreeList.Columns;

namespace DevExpress.XtraTreeList {
	public class FooterItem {
		public Rectangle ItemRect;
		public string ItemText;
		public TreeListColumn Column;
		public SummaryItemType ItemType;
		public FooterItem() : this(Rectangle.Empty, string.Empty, null, SummaryItemType.None) {}
		public FooterItem(Rectangle itemRect, string itemText, TreeListColumn column, SummaryItemType itemType) {
			ItemRect = itemRect;
			ItemText = itemText;
			Column = column;
			ItemType = itemType;
		}
	}
}
