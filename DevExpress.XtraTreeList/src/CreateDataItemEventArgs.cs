/*
 * Event data that lets a handler supply the object for a new data item: ItemSourceId is -1 when no
 * source id is given, and DataItem starts null until set.
 */
using System;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Data;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList {
	public class CreateDataItemEventArgs : EventArgs {
		int itemSourceId;
		object dataItem;
		public CreateDataItemEventArgs() : this(-1) { }
		public CreateDataItemEventArgs(int itemSourceId) {
			this.itemSourceId = itemSourceId;
			this.dataItem = null;
		}
		public int ItemSourceId { get { return itemSourceId; } }
		public object DataItem { get { return dataItem; } set { dataItem = value; } }
	}
}
