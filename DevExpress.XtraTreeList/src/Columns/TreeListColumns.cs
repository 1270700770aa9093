using System;
using System.Collections;

namespace DevExpress.XtraTreeList.Columns {
	/// <summary>
	/// The columns of a tree list in their absolute order. Adding and removing tells the tree
	/// list, which keeps its visible columns and unbound data in step.
	/// </summary>
	public class TreeListColumns : CollectionBase {
		TreeList treeList;
		public TreeListColumns(TreeList treeList) {
			this.treeList = treeList;
		}
		public TreeListColumn this[int index] {
			get {
				if(index < 0 || index >= Count) return null;
				return (TreeListColumn)InnerList[index];
			}
		}
		/// <summary>
		/// Looks a column up by FieldName, then by Name; null when none matches.
		/// </summary>
		public TreeListColumn this[string fieldName] {
			get {
				foreach(TreeListColumn col in InnerList)
					if(col.FieldName == fieldName) return col;
				foreach(TreeListColumn col in InnerList)
					if(col.Name == fieldName) return col;
				return null;
			}
		}
		public TreeListColumn Add() {
			TreeListColumn col = new TreeListColumn();
			Add(col);
			return col;
		}
		/// <summary>
		/// Builds a column for a data field; a null info gives no column.
		/// </summary>
		internal TreeListColumn Add(DataColumnInfo info) {
			if(info == null) return null;
			TreeListColumn col = new TreeListColumn();
			col.FieldName = info.ColumnName;
			col.Name = info.ColumnName;
			col.Caption = info.Caption;
			Add(col);
			return col;
		}
		public int Add(TreeListColumn column) {
			return List.Add(column);
		}
		public void AddRange(TreeListColumn[] columns) {
			treeList.BeginUpdate();
			try {
				foreach(TreeListColumn col in columns) Add(col);
			}
			finally {
				treeList.EndUpdate();
			}
		}
		public void Remove(TreeListColumn column) {
			List.Remove(column);
		}
		public int IndexOf(TreeListColumn column) {
			return InnerList.IndexOf(column);
		}
		/// <summary>
		/// Moves a column to another absolute position without removing it from the tree list.
		/// </summary>
		internal void SetItemIndex(TreeListColumn column, int newIndex) {
			int index = IndexOf(column);
			if(index == -1 || index == newIndex) return;
			newIndex = Math.Max(0, Math.Min(Count - 1, newIndex));
			InnerList.RemoveAt(index);
			InnerList.Insert(newIndex, column);
			treeList.InternalColumnChanged(column, this);
		}
		protected override void OnInsertComplete(int index, object value) {
			TreeListColumn col = (TreeListColumn)value;
			col.treeList = treeList;
			treeList.SetColumnHandle(col);
			treeList.InternalColumnChanged(col, this);
		}
		protected override void OnRemoveComplete(int index, object value) {
			TreeListColumn col = (TreeListColumn)value;
			treeList.InternalDeleteColumn(col);
			col.visibleIndex = -1;
			col.treeList = null;
			treeList.InternalColumnChanged(null, this);
		}
		protected override void OnClear() {
			foreach(TreeListColumn col in InnerList) {
				col.visibleIndex = -1;
				col.treeList = null;
			}
		}
		protected override void OnClearComplete() {
			treeList.VisibleColumns.Clear();
			treeList.InternalColumnChanged(null, this);
		}
	}
}
