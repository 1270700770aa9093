/*
 * Declares internal read access to tree list data, with nodes addressed by integer ID and columns
 * by an object key. It covers cell values, display texts, row and column error texts, property
 * descriptors, field count and child node creation under a parent. It also inherits IDisposable.
 */
using System;
using System.Collections;
using System.ComponentModel;

namespace DevExpress.XtraTreeList 
{
	internal interface ITreeListData : IDisposable {
		string GetDisplayText(int nodeID, object columnID, DevExpress.XtraTreeList.Nodes.TreeListNode node);
		object GetValue(int nodeID, object columnID);
		object GetValues(int nodeID);
		string GetErrorText(int nodeID);
		string GetColumnErrorText(int nodeID, object columnID);
		DataColumnInfo GetDataColumnInfo(string columnName);
		PropertyDescriptorCollection DescriptorCollection { get; }
		PropertyDescriptor GetPropertyDescriptor(int index);
		void CreateNodes(DevExpress.XtraTreeList.Nodes.TreeListNode parent);
		IList DataList { get; }
		int FieldCount { get; }
		TreeListDataHelper DataHelper { get;}
	}
}
