/*
 * Keeps the cell values of an unbound tree list in memory: each node owns one row, an ArrayList
 * stored at the node's id in DataStore, and each cell sits at the column index that the data
 * helper maps from a column id. Append creates a row and its node together. GetValue and
 * SetEditValue read and write cells, and edits are reported back through the helper. A snapshot of
 * the columns lets ColumnsChanged reshape every row to a new column layout before it takes a fresh
 * snapshot.
 */
using System;
using System.Collections;
using System.ComponentModel;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList {
	internal class NodesData : ITreeListDataEdit {
		protected ArrayList DataStore; 
		protected TreeListDataHelper dataHelper;
		/// <summary>
		/// Columns as they stood at the last synchronization; ColumnsChanged compares the current
		/// collection against it to find removed, added and moved columns.
		/// </summary>
		protected ArrayList synchColumns;
		
		public NodesData(TreeList treeList) {
			DataStore = new ArrayList();
			dataHelper = new TreeListDataHelper(treeList);
			synchColumns = new ArrayList();
			SynchronizeColumns(treeList.Columns);
		}

		#region ITreeListData Members
		public void Dispose() {
		}

		public void ResetBindingManager() {
		}

		public void Refresh() {
		}

		public void CancelCurrentEdit() { }

		public void EndCurrentEdit() {}

		public DataColumnInfo GetDataColumnInfo(string columnName) {
			TreeListColumn column = dataHelper.GetTreeListColumnByID(columnName);
			if(column != null) return new DataColumnInfo(column.FieldName, column.Caption, false, typeof(object), false);
			return null;
		}

		#endregion

		public int Position { 
			get { 
				return -1;
			}
			set {
			}
		}			

		public PropertyDescriptorCollection DescriptorCollection { get { return null; } }

		public PropertyDescriptor GetPropertyDescriptor(int index) { return null; }

		public TreeListDataHelper DataHelper { get { return dataHelper; }} 

		public string GetDisplayText(int nodeID, object columnID, TreeListNode node) {
			object cellValue = GetValue(nodeID, columnID);
			return dataHelper.GetDisplayText(cellValue, columnID, node);
		}

		/// <summary>
		/// Returns null when the node id is out of range or the column has no slot in the row.
		/// </summary>
		public object GetValue(int nodeID, object columnID) {
			if(nodeID > -1 && nodeID < DataStore.Count) {
				ArrayList values = DataStore[nodeID] as ArrayList;
				int index = dataHelper.GetIndexByColumnID(columnID);
				if(index > -1 && index < values.Count) {
					return values[index];
				}
			}
			return null; 
		}

		public bool SetValue(int nodeID, object columnID, object value) {			
			return SetEditValue(nodeID, columnID, value, true);
		}

		/// <summary>
		/// Writes and calls ItemChanged only when the new value differs from the stored one. It
		/// still returns true for an unchanged value, and returns false only when the node id or
		/// column index is out of range. Storing null over null counts as no change.
		/// </summary>
		public bool SetEditValue(int nodeID, object columnID, object value, bool initEdit) {
			if(nodeID > -1 && nodeID < DataStore.Count) {
				ArrayList values = DataStore[nodeID] as ArrayList;
				int index = dataHelper.GetIndexByColumnID(columnID);
				if(index > -1 && index < values.Count) {
					object prevValue = values[index];
					if(prevValue != null) {
						if(!prevValue.Equals(value)) {
							values[index] = value;
							dataHelper.ItemChanged(nodeID);
						}
					} else {						
						if(value != null && !value.Equals(prevValue)) {
							values[index] = value;
							dataHelper.ItemChanged(nodeID);
						}
					}
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// An index outside DataStore makes the indexer throw; the exception is swallowed and null
		/// is returned.
		/// </summary>
		public object GetValues(int nodeID) { 
			try {
				return DataStore[nodeID];
			} catch {}
			return null; 
		}

		/// <summary>
		/// Replaces the row with a copy of the given collection. A null or non-collection argument,
		/// or an out-of-range id, throws inside the try and yields false.
		/// </summary>
		public bool SetValues(int nodeID, object values) {
			try {
				DataStore[nodeID] = new ArrayList(values as ICollection);
			} catch {
				return false;
			}
			return true;
		}

		public void CreateNodes(TreeListNode parent) {}



		public IList DataList {	get { return DataStore; }}

		public int FieldCount { get { return synchColumns.Count; }}


		public bool CanAdd(TreeListNode parent) { return true; }

		public bool CanMove(TreeListNode source, TreeListNode parent) { return true; }

		public bool CanRemove(TreeListNode node) { return true; }

		public bool CanClear() { return true; }

		public bool CanPopulate(PropertyDescriptor p) { return true; }

		public string GetErrorText(int nodeID) { return null; }

		public string GetColumnErrorText(int nodeID, object columnID) { return null; }


		public TreeListNode Append(TreeListNode parent) {
			if(CanAdd(parent)) {
				// The new row holds one null value per column, so reads
				// return null until values are set.
				ArrayList values = new ArrayList(new object[dataHelper.ColumnCount]);
				// The row's position in DataStore becomes the new node's id.
				int index = DataStore.Add(values);
				return dataHelper.CreateNode(index, parent);
			}
			return null;
		}

		public void Move(TreeListNode source, TreeListNode parent) {
		}

		public void Remove(TreeListNode node) {
			if(CanRemove(node)) {
				// Rows after the removed one move down one index.
				DataStore.RemoveAt(node.Id);
			}
		}
			
		public void Clear() {
			DataStore.Clear();
		}

		/// <summary>
		/// Compares the snapshot with the new columns to find old positions that vanished, new
		/// positions with no old column, and surviving columns that changed position. A move is
		/// recorded only while no deletion has been seen. For old [A,B,C] and new [A,C], B yields
		/// delete 1 and C is not recorded as a move, so each row [a,b,c] becomes [a,c].
		/// </summary>
		internal void ColumnsChanged(TreeListColumns columns) {
			ArrayList columnsToAdd = new ArrayList();
			ArrayList columnsToDelete = new ArrayList();
			ArrayList columnsToMove = new ArrayList();
			
			for(int i = 0; i < synchColumns.Count; i++) {
				TreeListColumn column = (TreeListColumn)synchColumns[i];
				int index = columns.IndexOf(column);
				if(index == -1) {
					columnsToDelete.Add(i);
				} else if(index != i) {
					if(columnsToDelete.Count == 0) {
						columnsToMove.Add(new int[] { i, index });
					}
				}
			}

			for(int i = 0; i < columns.Count; i++) {
				TreeListColumn column = columns[i];
				int index = synchColumns.IndexOf(column);
				if(index == -1) {
					columnsToAdd.Add(i);
				}
			}

			SynchronizeDataStorage(columnsToAdd, columnsToDelete, columnsToMove);
			SynchronizeColumns(columns);
		}

		/// <summary>
		/// Applies the changes to every row in a fixed order. Deletions run from the highest index
		/// down so earlier indexes stay valid. Then nulls are inserted at the new column positions,
		/// appended when a position is past the row's end. Moves copy from a clone last, so no move
		/// reads a slot that another move already overwrote; swapping [A,B] to [B,A] records (0,1)
		/// and (1,0), which turns [a,b] into [b,a].
		/// </summary>
		private void SynchronizeDataStorage(ArrayList indexesToAdd, ArrayList indexesToDelete, ArrayList indexesToMove) {
			foreach(ArrayList rowStore in DataStore) {
				if(indexesToDelete.Count > 0) {
					for(int i = indexesToDelete.Count - 1; i >= 0; i--) {
						rowStore.RemoveAt((int)indexesToDelete[i]);
					}
				}
				if(indexesToAdd.Count > 0) {
					foreach(int index in indexesToAdd) {
						if(index > rowStore.Count) {
							rowStore.Add(null);
						} else {
							rowStore.Insert(index, null);
						}
					}
				}
				if(indexesToMove.Count > 0) {
					ArrayList prevRow = (ArrayList)rowStore.Clone();
					foreach(int[] index in indexesToMove) {
						rowStore[index[1]] = prevRow[index[0]];
					}
				}
			}
		}

		private void SynchronizeColumns(TreeListColumns columns) {
			synchColumns.Clear();
			synchColumns.AddRange(columns);
		}
	}
}
