/*
 * Orders tree list nodes by a list of sort columns, and a CompareNodeValues handler, when
 * attached, may override the result for each column. Ties on every column fall back to each node's
 * position in its own parent collection.
 */
using System;
using System.Collections;
using DevExpress.XtraEditors.Controls;
namespace DevExpress.XtraTreeList {
	using DevExpress.XtraTreeList.Nodes;
	internal class NodesComparer : IComparer {
		ArrayList sortColumns;
		TreeList treeList;
		public NodesComparer(TreeList treeList, ArrayList sortColumns) {
			this.sortColumns = sortColumns;
			this.treeList = treeList;
		}
		/// <summary>
		/// Null and DBNull sort before any other value; if Comparer.Default throws, the two values
		/// count as equal.
		/// </summary>
		internal static int InternalCompare(object x, object y) {			
			if(x == y) return 0;
			if(x == null || x is System.DBNull) return -1;
			if(y == null || y is System.DBNull) return 1;
			int result = 0;
			try {
				result = Comparer.Default.Compare(x, y);
			} catch {
			}
			return result;
		}
		public int Compare(object x, object y) {
			int result = 0;
			TreeListNode n1 = x as TreeListNode, n2 = y as TreeListNode;
			foreach(DevExpress.XtraTreeList.Columns.TreeListColumn column in sortColumns) {
				object n1Value = n1[column], n2Value = n2[column];			
				result = InternalCompare(n1Value, n2Value);
				if(this.treeList.ExistsCompareNodeValuesHandler) {
					result = this.treeList.InternalGetCompareResult(
						new CompareNodeValuesEventArgs(n1, n2, n1Value, n2Value, 
							column, column.SortOrder, result));
				}
				// The first column with a nonzero result decides. Descending order flips the sign,
				// so a result of 5 becomes -1 and a result of -3 becomes 1.
				if(result != 0) return  column.SortOrder == System.Windows.Forms.SortOrder.Ascending ? result : (result > 0 ? -1 : 1);				
			}
			if(result == 0) {
				int r1 = n1.owner.IndexOf(n1), r2 = n2.owner.IndexOf(n2);
				result = r1 < r2 ? -1 : (r1 > r2 ? 1 : 0);
			}
			return result;
		}
	}
}
