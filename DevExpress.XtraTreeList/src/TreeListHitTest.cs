/*
 * Holds the raw result of hit testing a point: the element type, the view infos found there, the
 * element bounds and the mouse point. Clear resets them all.
 */
using System;
using System.Drawing;
using DevExpress.XtraTreeList.ViewInfo;
namespace DevExpress.XtraTreeList {
	public class TreeListHitTest {
		public TreeListHitTest() {
			Clear();
		}
		public HitInfoType HitInfoType;
		public ColumnInfo ColumnInfo;
		public RowInfo RowInfo;
		public CellInfo CellInfo;
		public RowFooterInfo RowFooterInfo;
		public FooterItem FooterItem;
		public Rectangle MouseDest;
		public Point MousePoint;
		public void Clear() {			
			HitInfoType = global::DevExpress.XtraTreeList.HitInfoType.None;
			ColumnInfo = null;
			RowInfo = null;
			CellInfo = null;
			RowFooterInfo = null;
			FooterItem = null;
			MouseDest = Rectangle.Empty;
			MousePoint = Point.Empty;
		}
		/// <summary>
		/// Two hits count as equal when type and bounds match, even if their mouse points or infos
		/// differ.
		/// </summary>
		public bool IsEqual(TreeListHitTest ht) {
			if(HitInfoType != ht.HitInfoType) return false;
			return (MouseDest.Equals(ht.MouseDest));
		}
	}
}
