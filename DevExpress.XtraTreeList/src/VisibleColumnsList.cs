/*
 * A column list whose indexers return null instead of throwing, either for an out-of-range index
 * or when no column has that exact FieldName; the first match wins.
 */
using System.Collections;

namespace DevExpress.XtraTreeList {
	using DevExpress.XtraTreeList.Columns;
	class VisibleColumnsList : ArrayList {
		public new TreeListColumn this[int index] { 
			get { 
				if(index < 0 || index > Count-1) return null; 
				return base[index] as TreeListColumn; 
			} 
		}
		public TreeListColumn this[string columnName] { 
			get { 
				foreach(TreeListColumn col in this) {
					if(col.FieldName == columnName) return col;
				}
				return null; 
			} 
		}
	}
}
