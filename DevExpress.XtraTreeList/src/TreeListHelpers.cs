/*
 * Holds two internal adapters over a TreeList. EventHelper forwards custom-draw calls, default
 * alignment, custom cell style and editor painter lookups to the tree list's internal members.
 * TreeListDataHelper gives a data layer node creation, moves, deletion, clearing, column lookup by
 * several kinds of ID, display text and binding information. Its Posting flag decides whether
 * invalid-value exceptions are thrown again or reported to the tree list.
 */
namespace DevExpress.XtraTreeList {
	#region using block
	using System;
	using System.Windows.Forms;
	using System.ComponentModel.Design;
	using System.ComponentModel.Design.Serialization;
	using System.Data;
	using System.Runtime.Serialization;
	using DevExpress.XtraTreeList.Nodes;
	using DevExpress.XtraTreeList.Columns;
	using DevExpress.Utils;
	using DevExpress.Utils.Drawing;
	using DevExpress.XtraTreeList.Scrolling;
	using DevExpress.XtraTreeList.ViewInfo;
	using DevExpress.XtraTreeList.Painter;
	using DevExpress.XtraEditors;
	using DevExpress.XtraEditors.Repository;
	using DevExpress.XtraEditors.Controls;
	using DevExpress.XtraEditors.ViewInfo;
	using DevExpress.XtraEditors.Drawing;

	#endregion

	#region EventHelper
	internal class EventHelper {
		TreeList treeList;
		public EventHelper(TreeList treeList) {
			this.treeList = treeList;
		}
		public void DrawIndicator(CustomDrawNodeIndicatorEventArgs e) {
			treeList.InternalCustomDrawNodeIndicator(e);
		}
		public void DrawColumnHeader(CustomDrawColumnHeaderEventArgs e) {
			treeList.InternalCustomDrawColumnHeader(e);
		}
		public void DrawNodePreview(CustomDrawNodePreviewEventArgs e) {
			treeList.InternalCustomDrawNodePreview(e);
		}
		public void DrawNodeImages(CustomDrawNodeImagesEventArgs e) {
			treeList.InternalCustomDrawNodeImages(e);
		}
		public void DrawNodeButton(CustomDrawNodeButtonEventArgs e) {
			treeList.InternalCustomDrawNodeButton(e);
		}
		public void DrawNodeCell(CustomDrawNodeCellEventArgs e) {
			treeList.InternalCustomDrawNodeCell(e);
		}
		public void DrawFooter(CustomDrawEventArgs e) {
			treeList.InternalCustomDrawFooter(e);
		}
		public void DrawRowFooter(CustomDrawRowFooterEventArgs e) {
			treeList.InternalCustomDrawRowFooter(e);
		}
		/// <summary>
		/// Unlike its neighbours, this one goes through RaiseCustomDrawFooterCell rather than an
		/// Internal member.
		/// </summary>
		public void DrawFooterCell(CustomDrawFooterCellEventArgs e) {
			treeList.RaiseCustomDrawFooterCell(e);
		}
		public void DrawRowFooterCell(CustomDrawRowFooterCellEventArgs e) {
			treeList.InternalCustomDrawRowFooterCell(e);
		}
		public void DrawEmptyArea(CustomDrawEmptyAreaEventArgs e) {
			treeList.InternalCustomDrawEmptyArea(e);
		}
		public HorzAlignment GetDefaultHorzAlignment(CellInfo cell) {
			return treeList.InternalGetNodeCellDefaultAlignment(cell);
		}
		public void DefaultPaintHelperChanged() {
			treeList.InternalDefaultPaintHelperChanged();
		}
		public BaseEditPainter GetPainter(RepositoryItem item) {
			return treeList.ContainerHelper.GetPainter(item);
		}
		public ViewStyle GetCustomCellStyle(CellInfo cell) {
			// The style is requested with the cell's column, its row's node and its current style.
			return treeList.InternalGetCustomNodeCellStyle(cell.ColumnInfo.Column, cell.RowInfo.Node, cell.Style);
		}
		public DevExpress.LookAndFeel.UserLookAndFeel LookAndFeel { get{ return treeList.LookAndFeel; } }
	}
	#endregion

	#region TreeListDataHelper
	
	internal class TreeListDataHelper {
		protected TreeList treeList;
		bool posting;
		public TreeListDataHelper(TreeList treeList) {
			this.treeList = treeList;
			this.posting = false;
		}
		public TreeListNode CreateNode(int nodeID, TreeListNode parentNode) {
			return treeList.InternalCreateNode(nodeID, parentNode);
		}
		/// <summary>
		/// MoveTo, DeleteNode and ClearNodes all pass false as the final argument to the tree
		/// list's node operations.
		/// </summary>
		public void MoveTo(TreeListNode sourceNode, TreeListNode destinationNode) {
			treeList.MoveNodeCore(sourceNode, destinationNode, false);
		}
		public void DeleteNode(TreeListNode node) {
			treeList.deleteNode(node, false);
		}
		public void ClearNodes() {
			treeList.clearNodes(false);
		}
		public void BeginUpdate() {
			treeList.BeginUpdate();
		}
		public void EndUpdate() {
			treeList.EndUpdate();
		}
		/// <summary>
		/// An out-of-range index returns null instead of throwing.
		/// </summary>
		public TreeListColumn GetColumn(int index) {
			if(index > -1 && index < treeList.Columns.Count)
				return treeList.Columns[index];
			return null;
		}
		/// <summary>
		/// Returns -1 when the ID does not resolve to a column.
		/// </summary>
		public int GetIndexByColumnID(object columnID) {
			TreeListColumn col = GetTreeListColumnByID(columnID);
			if(col != null) return col.AbsoluteIndex;
			return -1;
		}
		/// <summary>
		/// A string ID is returned as it is, without checking that such a column exists. Other IDs
		/// give the resolved column's FieldName, or an empty string.
		/// </summary>
		public string GetColumnNameByColumnID(object columnID) {
			if(columnID is string) return (string)columnID;
			TreeListColumn col = GetTreeListColumnByID(columnID);
			if(col != null) return col.FieldName;
			return String.Empty;
		}
		/// <summary>
		/// Null values show as an empty string; other values use the resolved column's format,
		/// or their own text when no column matches.
		/// </summary>
		public string GetDisplayText(object val, object columnID, TreeListNode node) {
			if(val == null) return String.Empty;
			TreeListColumn tlCol = GetTreeListColumnByID(columnID);
			if(tlCol == null) return val.ToString();
			return tlCol.Format.GetDisplayText(val);
		}
		/// <summary>
		/// Accepts a column itself, an int index, a string name, or a DataColumn looked up by its
		/// ColumnName. Null and any other type give null.
		/// </summary>
		public TreeListColumn GetTreeListColumnByID(object columnID) {
			if(columnID == null) return null;
			if(columnID is TreeListColumn) return (TreeListColumn)columnID;
			if(columnID is int) return treeList.Columns[(int)columnID];
			if(columnID is string) return treeList.Columns[(string)columnID];
			if(columnID is DataColumn) return treeList.Columns[((DataColumn)columnID).ColumnName];
			return null;
		}
		/// <summary>
		/// While Posting is set, the exception is thrown again to the caller; otherwise it goes to
		/// the container helper along with the value.
		/// </summary>
		public void InvalidValueException(Exception e, object value) {
			if(posting) throw e;
			treeList.ContainerHelper.OnInvalidValueException(e, value);
		}
		/// <summary>
		/// Detaches the tree list by clearing both its data source and its member.
		/// </summary>
		public void DataSourceDisposed() {
			treeList.DataSource = null;
			treeList.DataMember = String.Empty;
		}
		public void ItemChanged(int id) {
			treeList.InternalItemChanged(id);
		}
		public void PositionChanged() {
			treeList.PositionChanged();
		}
		public int ColumnCount { get { return treeList.Columns.Count; } }
		public bool Disposing { get{ return treeList.TreeListDisposing; } }
		/// <summary>
		/// Returns null when there is no data source or binding context. Otherwise it looks up the
		/// manager for the data source and member.
		/// </summary>
		public System.Windows.Forms.BindingManagerBase BindingManager { 
			get  { 
				if(treeList.DataSource == null) return null;
				if(treeList.BindingContext == null) return null;
				return treeList.BindingContext[treeList.DataSource, treeList.DataMember]; 
			} 
		}
		public bool Posting { get{ return posting;} set{ posting = value;} }
		public string KeyFieldName { get { return treeList.KeyFieldName; } }
		public string ParentFieldName { get { return treeList.ParentFieldName; } }
		public object RootValue { get { return treeList.RootValue; } }
	}
	#endregion
}
