/*
 * Extends the read contract with editing. It pairs Can-prefixed queries with Append, Move, Remove
 * and Clear, has value setters that return success as bool, and adds a current Position and edit
 * control: end, cancel, refresh and binding reset. Listing IDisposable again adds nothing, since
 * ITreeListData already inherits it.
 */
using System;
using System.ComponentModel;
namespace DevExpress.XtraTreeList {
	internal interface ITreeListDataEdit : ITreeListData, IDisposable {
		bool CanAdd(DevExpress.XtraTreeList.Nodes.TreeListNode parent);
		bool CanMove(DevExpress.XtraTreeList.Nodes.TreeListNode source, DevExpress.XtraTreeList.Nodes.TreeListNode parent);
		bool CanRemove(DevExpress.XtraTreeList.Nodes.TreeListNode node);
		bool CanClear();
		bool CanPopulate(PropertyDescriptor p);		
		bool SetValue(int nodeID, object columnID, object value);
		bool SetEditValue(int nodeID, object columnID, object value, bool initEdit);
		bool SetValues(int nodeID, object values);
		DevExpress.XtraTreeList.Nodes.TreeListNode Append(DevExpress.XtraTreeList.Nodes.TreeListNode parent);
		void Move(DevExpress.XtraTreeList.Nodes.TreeListNode source, DevExpress.XtraTreeList.Nodes.TreeListNode parent);
		void Remove(DevExpress.XtraTreeList.Nodes.TreeListNode node);
		void Clear();
		int Position { get; set; }
		void ResetBindingManager();
		void CancelCurrentEdit();
		void EndCurrentEdit();
		void Refresh();
	}
}
