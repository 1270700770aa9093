using System.Data;

namespace DevExpress.XtraTreeList {
	/// <summary>
	/// Binds the tree list to a DataView: the list part is ListData's, and the error texts come
	/// from the rows.
	/// </summary>
	class DataViewData : ListData, ITreeListDataEdit {
		public DataViewData(TreeList treeList, DataView view) : base(treeList, view) {}
		DataRow GetRow(int nodeID) {
			DataView view = (DataView)list;
			if(nodeID < 0 || nodeID >= view.Count) return null;
			return view[nodeID].Row;
		}
		public new string GetErrorText(int nodeID) {
			DataRow row = GetRow(nodeID);
			return row == null ? null : row.RowError;
		}
		/// <summary>
		/// The tree list asks by column handle, the position of the column's field in the view.
		/// </summary>
		public new string GetColumnErrorText(int nodeID, object columnID) {
			DataRow row = GetRow(nodeID);
			if(row == null) return null;
			string name = dataHelper.GetColumnNameByColumnID(columnID);
			if(columnID is int && (int)columnID >= 0 && (int)columnID < FieldCount) name = GetPropertyDescriptor((int)columnID).Name;
			if(!row.Table.Columns.Contains(name)) return null;
			return row.GetColumnError(name);
		}
	}
}
