using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Collections;
using System.IO;
using System.Drawing.Text;
using System.Drawing.Printing;
using System.Data;
using System.Xml;

using DevExpress.Utils;
using DevExpress.Utils.Serializing;
using DevExpress.XtraTreeList;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Scrolling;
using DevExpress.XtraTreeList.Localization;
using DevExpress.XtraTreeList.Design;
using DevExpress.XtraTreeList.Events;
using DevExpress.XtraTreeList.Handler;
using DevExpress.XtraTreeList.Nodes.Operations;
using DevExpress.XtraTreeList.ViewInfo;
using DevExpress.XtraTreeList.Customization;
using XtraEditors = DevExpress.XtraEditors;
using PrivateTreeListNodes = DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.Data;
using DevExpress.Data.Filtering;
using DevExpress.XtraTreeList.FilterEditor;
using System.ComponentModel.Design;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.Printing;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Links;
using DevExpress.Utils.About;

namespace DevExpress.XtraTreeList {
	/// <summary>
	/// Represents a control to display a hierarchical list of data.
	/// </summary>
	public partial class TreeList : XtraEditors.Container.EditorContainer, IPrintable, IXtraSerializable, XtraEditors.INavigatableControl, DevExpress.Utils.IToolTipControlClient {
		#region for Data Handler
		/// <summary>
		/// The footer is marked dirty before the lockUpdate check, so changes made while updates
		/// are locked are still summed later.
		/// </summary>
		protected virtual void OnItemChanged(int index) {
			viewInfo.SummaryFooterInfo.NeedsRecalcAll = true;
			if(lockUpdate != 0) return;
			TreeListNode node = FindNodeByID(index);
			CheckParentIDChanging(node);
			viewInfo.CalcSummaryFooterInfo();
			if(IsSetOption(ViewOptionsFlags.ShowSummaryFooter))
				Invalidate(viewInfo.ViewRects.Footer);
			if(node != null)
				DoSort(node.owner);
			RefreshRowsInfo();
		}
		/// <summary>
		/// Reloads the whole tree when a node's data no longer matches its place in it: its
		/// ParentFieldName value must equal its parent's key, or RootValue at the top level. Only
		/// the first child is checked for a changed key. Nothing happens unless both KeyFieldName
		/// and ParentFieldName name valid columns.
		/// </summary>
		private void CheckParentIDChanging(TreeListNode node) {
			if(!IsValidColumnName(KeyFieldName) ||
				!IsValidColumnName(ParentFieldName)) return;
			if(node == null) return;
			object parentID = node[ParentFieldName];
			object nodeParentID = node.ParentNode == null ? RootValue : node.ParentNode[KeyFieldName];
			bool needReload = !_objectsAreEqual(parentID, nodeParentID);
			if(!needReload && node.HasChildren && node.Nodes.Count > 0) {
				parentID = node.Nodes[0][ParentFieldName];
				nodeParentID = node[KeyFieldName];
				needReload = !_objectsAreEqual(parentID, nodeParentID);
			}
			if(needReload) {
				ReloadNodes();
			}
		}
		/// <summary>
		/// Null-safe equality where two nulls count as equal. It uses obj1.Equals, so a boxed int 5
		/// and a boxed long 5 compare as different and force a reload.
		/// </summary>
		private bool _objectsAreEqual(object obj1, object obj2) {
			if(obj1 == null)
				return obj2 == null;
			else
				return obj1.Equals(obj2);
		}
		protected virtual void OnPropertyDescriptorAdded() {
			RefreshColumnHandles(Data.DescriptorCollection);
		}
		protected virtual void OnPropertyDescriptorDeleted() {
			PropertyDescriptorCollection props = Data.DescriptorCollection;
			for(int i = Columns.Count - 1; i >= 0; i--) {
				TreeListColumn column = Columns[i];
				// Handles still describe the collection as it was before the removal, so a column
				// that sat at the last old position now holds a handle equal to props.Count. That
				// is why that value also counts here.
				if(props[column.FieldName] == null) {
					if(IsValidColumnHandle(column.columnHandle) ||
						column.ColumnHandle == props.Count)
						column.Dispose();
				}
			}
			RefreshColumnHandles(Data.DescriptorCollection);
			RefreshCustomizationForm();
		}
		/// <summary>
		/// Columns are matched by handle, so a renamed property renames the column's FieldName.
		/// ReadOnly is only ever added here, never removed.
		/// </summary>
		protected virtual void OnPropertyDescriptorChanged() {
			PropertyDescriptorCollection props = Data.DescriptorCollection;
			for(int i = 0; i < props.Count; i++) {
				TreeListColumn column = GetColumnByColumnHandle(i);
				if(column != null) {
					PropertyDescriptor prop = props[i];
					column.FieldName = prop.Name;
					if(prop.IsReadOnly) column.Options |= ColumnOptions.ReadOnly;
					column.Format.ApplyColumnType(prop.PropertyType);
				}
			}
			RefreshCustomizationForm();
		}
		/// <summary>
		/// A position change raised while the focused node is being deleted is ignored, so focus
		/// does not jump away mid-delete. That early return also skips handler.OnPositionChanged.
		/// </summary>
		protected internal virtual void PositionChanged() {
			int id = FocusedNode == null ? -1 : FocusedNode.Id;
			if(id != Data.Position) {
				if(FocusedNode != null && FocusedNode.Id == deletingNodeID)
					return;
				FocusedNode = FindNodeByID(Data.Position);
			}
			handler.OnPositionChanged();
		}
		/// <summary>
		/// Each BeginLockDataSource must be paired with CancelLockDataSource, because
		/// lockDataSource is a plain counter.
		/// </summary>
		protected internal virtual void BeginLockDataSource() {
			lockDataSource++;
		}
		protected internal virtual void CancelLockDataSource() {
			lockDataSource--;
		}
		protected internal virtual void RejectCurrentChanges() {
			if(!isFocusedNodeDataModified) return;
			Data.CancelCurrentEdit();
			isFocusedNodeDataModified = false;
			RefreshRowsInfo();
		}
		/// <summary>
		/// All handles are reset first, so columns without a matching descriptor end at -1. The
		/// rest take their descriptor's position.
		/// </summary>
		private void RefreshColumnHandles(PropertyDescriptorCollection props) {
			if(props == null) return;
			foreach(TreeListColumn column in this.Columns) {
				column.columnHandle = -1;
			}
			for(int i = 0; i < props.Count; i++) {
				PropertyDescriptor property = props[i];
				TreeListColumn column = this.Columns[property.Name];
				if(column != null) column.SetColumnHandle(i);
			}
		}
		protected TreeListColumn CreateColumn(PropertyDescriptor p) {
			// Service columns are skipped unless PopulateServiceColumns is set. A null result
			// means no column was created.
			if(!IsSetOption(BehaviorOptionsFlags.PopulateServiceColumns) && InServiceColumns(p.Name)) 
				return null;
			DataColumnInfo cInfo = GetDataColumnInfo(p.Name);
			TreeListColumn c = Columns.Add(cInfo);
			if(c == null) return null;
			if(cInfo != null && cInfo.ReadOnly) c.Options |= ColumnOptions.ReadOnly;
			c.Format.ApplyColumnType(cInfo.Type);
			return c;
		}
		#endregion for Data Handler
		#region for IDesigner
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		public object InternalGetService(Type service) {
			if(service != null && service.Equals(typeof(DataView)) && Data is DataViewData)
				return Data.DataList as DataView;
			return GetService(service);
		}
		#endregion for IDesigner
		#region for BindingManager
		/// <summary>
		/// During initialization the binding manager is left as it is.
		/// </summary>
		protected void ResetBindingManager() {
			if(!IsIniting) Data.ResetBindingManager();
		}
		#endregion for BindingManager
		#region for IPrintable
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		void DevExpress.XtraPrinting.IBasePrintable.Initialize(DevExpress.XtraPrinting.IPrintingSystem ps, DevExpress.XtraPrinting.ILink link) {
			printer.Initialize(ps, link, viewInfo);
		}
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		void DevExpress.XtraPrinting.IBasePrintable.CreateArea(string areaName, IBrickGraphics graph) {
			printer.CreateArea(areaName, graph);
		}
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		void IPrintable.AcceptChanges() { printer.AcceptChanges(); }
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		void IPrintable.RejectChanges() { printer.RejectChanges(); }
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		void IPrintable.ShowHelp() { printer.ShowHelp(); }
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		bool IPrintable.SupportsHelp() { return printer.SupportsHelp(); }
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		bool IPrintable.HasPropertyEditor() { return printer.HasPropertyEditor(); }
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		UserControl IPrintable.PropertyEditorControl { get { return printer.PropertyEditorControl; } }		
		internal DevExpress.XtraTreeList.ViewInfo.CellInfo PrintingCell {
			set { painter.drawnCell = value; }
		}
		#endregion for IPrintable
		#region for IXtraSerializable
		/// <summary>
		/// Deserializing inside BeginInit and EndInit applies the layout as a batch instead of
		/// relayouting after each property.
		/// </summary>
		void DevExpress.Utils.Serializing.IXtraSerializable.OnStartDeserializing() {
			BeginInit();
		}
		void DevExpress.Utils.Serializing.IXtraSerializable.OnEndDeserializing() {
			EndInit();
		}
		void DevExpress.Utils.Serializing.IXtraSerializable.OnStartSerializing() {
		}
		void DevExpress.Utils.Serializing.IXtraSerializable.OnEndSerializing() {
		}
		/// <summary>
		/// Stores the layout of TreeList to an XML file.
		/// </summary>
		/// <param name="xmlFile">The name of the Xml file where the layout of TreeList should be stored.</param>
		public virtual void SaveLayoutToXml(string xmlFile) {
			SaveLayoutCore(new DevExpress.Utils.Serializing.XmlXtraSerializer(), xmlFile);
		}
		/// <summary>
		/// Loads the layout of TreeList from an XML file.
		/// </summary>
		/// <param name="xmlFile">The name of the Xml file where the layout of TreeList should be loaded from.</param>
		public virtual void RestoreLayoutFromXml(string xmlFile) {
			RestoreLayoutCore(new DevExpress.Utils.Serializing.XmlXtraSerializer(), xmlFile);
		}
		/// <summary>
		/// Stores the layout of TreeList to the Windows registry.
		/// </summary>
		/// <param name="path">The path in which to store.</param>
		public virtual void SaveLayoutToRegistry(string path) {
			SaveLayoutCore(new DevExpress.Utils.Serializing.RegistryXtraSerializer(), path);
		}
		/// <summary>
		/// Loads the layout of TreeList from the Windows registry.
		/// </summary>
		/// <param name="path">The path from which to load.</param>
		public virtual void RestoreLayoutFromRegistry(string path) {
			RestoreLayoutCore(new DevExpress.Utils.Serializing.RegistryXtraSerializer(), path);
		}
		/// <summary>
		/// Stores the layout of TreeList to the specified Stream.
		/// </summary>
		/// <param name="stream">A Stream to store the layout to.</param>
		public virtual void SaveLayoutToStream(Stream stream) {
			SaveLayoutCore(new DevExpress.Utils.Serializing.XmlXtraSerializer(), stream);
		}
		/// <summary>
		/// Loads the layout of TreeList from the specified Stream.
		/// </summary>
		/// <param name="stream">The Stream from which to load.</param>
		public virtual void RestoreLayoutFromStream(Stream stream) {
			RestoreLayoutCore(new DevExpress.Utils.Serializing.XmlXtraSerializer(), stream);
		}
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		protected virtual void SaveLayoutCore(DevExpress.Utils.Serializing.XtraSerializer serializer, object path) {
			Stream stream = path as Stream;
			if(stream != null) {
				serializer.SerializeObject(this, stream, this.GetType().Name);
			}
			else {
				serializer.SerializeObject(this, path.ToString(), this.GetType().Name);
			}
		}
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		protected virtual void RestoreLayoutCore(DevExpress.Utils.Serializing.XtraSerializer serializer, object path) {
			Stream stream = path as Stream;
			if(stream != null) {
				serializer.DeserializeObject(this, stream, this.GetType().Name);
			}
			else {
				serializer.DeserializeObject(this, path.ToString(), this.GetType().Name);
			}
			FitColumns();
			LayoutChanged();
		}
		#endregion for IXtraSerializable
		#region for Navigator
		void DevExpress.XtraEditors.INavigatableControl.AddNavigator(DevExpress.XtraEditors.INavigatorOwner owner) {
			navigationHelper.AddNavigator(owner);
		}
		void DevExpress.XtraEditors.INavigatableControl.RemoveNavigator(DevExpress.XtraEditors.INavigatorOwner owner) {
			navigationHelper.RemoveNavigator(owner);
		}
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		int DevExpress.XtraEditors.INavigatableControl.RecordCount { get { return VisibleNodesCount; } }
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		int DevExpress.XtraEditors.INavigatableControl.Position { get { return FocusedRowIndex; } }
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		bool DevExpress.XtraEditors.INavigatableControl.IsActionEnabled(DevExpress.XtraEditors.NavigatorButtonType type) {
			switch(type) {
				case XtraEditors.NavigatorButtonType.First:
				case XtraEditors.NavigatorButtonType.Prev: return FocusedRowIndex > 0;
				case XtraEditors.NavigatorButtonType.Next:
				case XtraEditors.NavigatorButtonType.Last: return FocusedRowIndex < ((XtraEditors.INavigatableControl)this).RecordCount - 1;
				// NextPage needs a full page below the current row. At position 0 with 10 visible
				// rows and 25 records, 10 < 24, so it is enabled.
				case XtraEditors.NavigatorButtonType.NextPage: return ((XtraEditors.INavigatableControl)this).Position + ViewInfo.VisibleRowCount < ((XtraEditors.INavigatableControl)this).RecordCount - 1;
				// PrevPage needs a full page above. At position 10 with 10 visible rows, 0 > -1
				// enables it; at position 9 it is disabled.
				case XtraEditors.NavigatorButtonType.PrevPage: return ((XtraEditors.INavigatableControl)this).Position - ViewInfo.VisibleRowCount > -1;
				case XtraEditors.NavigatorButtonType.Append: return Data.CanAdd(AppendParent);
				case XtraEditors.NavigatorButtonType.Remove: return FocusedNode != null && Data.CanRemove(FocusedNode);
				case XtraEditors.NavigatorButtonType.Edit: return CanShowEditor;
				case XtraEditors.NavigatorButtonType.CancelEdit:
				case XtraEditors.NavigatorButtonType.EndEdit: return ActiveEditor != null;
			}
			return false;
		}
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		void DevExpress.XtraEditors.INavigatableControl.DoAction(DevExpress.XtraEditors.NavigatorButtonType type) {
			switch(type) {
				case XtraEditors.NavigatorButtonType.First: FocusedRowIndex = 0;break;
				case XtraEditors.NavigatorButtonType.Last: FocusedRowIndex = ((XtraEditors.INavigatableControl)this).RecordCount - 1; break;
				case XtraEditors.NavigatorButtonType.Next: FocusedRowIndex++; break;
				case XtraEditors.NavigatorButtonType.Prev: FocusedRowIndex--; break;
				case XtraEditors.NavigatorButtonType.PrevPage: FocusedRowIndex -= ViewInfo.VisibleRowCount; break;
				case XtraEditors.NavigatorButtonType.NextPage: FocusedRowIndex += ViewInfo.VisibleRowCount; break;
				case XtraEditors.NavigatorButtonType.Append: AppendNode(GetObjectArrayByNodeData(null), 
						AppendParent == null ? -1 : AppendParent.Id); break;
				case XtraEditors.NavigatorButtonType.Remove: DeleteNode(FocusedNode); break;
				case XtraEditors.NavigatorButtonType.CancelEdit: HideEditor(); break;
				case XtraEditors.NavigatorButtonType.EndEdit: CloseEditor(); break;
				case XtraEditors.NavigatorButtonType.Edit: ShowEditor(); break;
			}
		}
		/// <summary>
		/// Holding Shift while the navigator appends makes the new node a child of the focused
		/// node. Otherwise the parent is null and the node goes to the root level, passed on as id
		/// -1.
		/// </summary>
		TreeListNode AppendParent {
			get {
				if((Control.ModifierKeys & Keys.Shift) == 0) return null; 
				return FocusedNode;
			}
		}
		#endregion for Navigator
		#region for ToolTip
		bool IToolTipControlClient.ShowToolTips { get { return IsSetOption(BehaviorOptionsFlags.ShowToolTips); } }
		ToolTipControlInfo IToolTipControlClient.GetObjectInfo(Point point) { return handler.GetObjectTipInfo(point); }
		#endregion for ToolTip
		#region errors and misc.
		/// <summary>
		/// Gets or sets the column with which you are currently working.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public TreeListColumn FocusedColumn { 
			get { 
				return VisibleColumns[focusedCellIndex];
			}
			// Same, null, non-focusable, hidden or foreign columns are ignored. The editor is
			// closed before focus leaves the current cell.
			set {
				if(FocusedColumn == value || value == null ||
					!value.IsOption(ColumnOptions.CanFocused) || 
					value.TreeList != this ||
					value.VisibleIndex == -1) return;
				CloseEditor();
				FocusedCellIndex = value.VisibleIndex;
			}
		}
		/// <summary>
		/// Returns the number of columns with the Visible option set to true.
		/// </summary>
		[Browsable(false)]
		public int VisibleColumnCount { get { return VisibleColumns.Count; } }
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		[Browsable(false)]
		public virtual bool HasColumnErrors { get { return ErrorInfo.HasErrors; } }
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		protected virtual DevExpress.Utils.ErrorInfo ErrorInfo { get { return errorInfo; } }
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		protected internal virtual string GetColumnError(TreeListColumn column, TreeListNode node) {
			// The focused node, or a null node, goes through the overload that also sees
			// SetColumnError text. Other nodes get only the data source's errors.
			if(node == FocusedNode || node == null) return GetColumnError(column);
			if(column == null) return Data.GetErrorText(node.Id);
			return Data.GetColumnErrorText(node.Id, column.ColumnHandle);
		}
		/// <summary>
		/// Gets the error text associated with the specific column for the focused node.
		/// </summary>
		/// <param name="column">The column associated with the specific error text.</param>
		/// <returns>The error text for the focused node.</returns>
		public virtual string GetColumnError(TreeListColumn column) {
			if(FocusedNode == null) return null;
			string res = ErrorInfo[column];
			if(res != null && res.Length > 0) return res;
			if(column == null) return Data.GetErrorText(FocusedNode.Id);
			return Data.GetColumnErrorText(FocusedNode.Id, column.ColumnHandle);
		}
		/// <summary>
		/// Sets the error text for the specific column for the focused node.
		/// </summary>
		/// <param name="column">The column associated with the specific error text.</param>
		/// <param name="errorText">The error text for the focused node.</param>
		public virtual void SetColumnError(TreeListColumn column, string errorText) {
			if(FocusedNode == null) return;
			ErrorInfo[column] = errorText;
		}
		/// <summary>
		/// Cleans the column error text.
		/// </summary>
		public virtual void ClearColumnErrors() {
			ErrorInfo.ClearErrors();
		}
		protected virtual void OnErrorInfo_Changed(object sender, EventArgs e) {
			RefreshRowsInfo();
		}
		/// <summary>
		/// Updates the TreeList's columns collection, including primary details columns if patterns are specified 
		/// (see the help for more information about the KeyFieldName and ParentFieldName properties). 
		/// </summary>
		public virtual void PopulateColumns() {
			BeginUpdate();
			try {
				VisibleColumns.Clear();
				LoadDataColumns();
				RefreshVisibleColumnsList();
				FitColumns();
			}
			finally {
				RestoreColumnsWidthes();
				EndUpdate();
			}
			if(!IsIniting) FocusedCellIndex = 0;
		}
		/// <summary>
		/// Resizes the displayed columns to best fit the data displayed within the TreeList.
		/// </summary>
		public virtual void BestFitColumns() {
			BestFitColumns(false);
		}
		/// <summary>
		/// Resizes the displayed columns to best fit the data displayed within the TreeList, optionally enabling the autofit feature.
		/// </summary>
		/// <param name="applyAutoWidth">true to enable the TreeList's autofit feature; otherwise, false.</param>
		public virtual void BestFitColumns(bool applyAutoWidth) {
			if(VisibleColumns.Count == 0) return;
			int total = viewInfo.ViewRects.IndicatorWidth;
			foreach(TreeListColumn c in VisibleColumns) {
				c.visibleWidth = CalcColumnBestWidth(c);
				total += c.visibleWidth;
			}
			BeginUpdate();
			try {
				if(IsAutoWidth) applyAutoWidth = true;
				// If even the minimum widths overflow, columns stay minimized behind a scrollbar
				// and no autofit is done.
				if(!CheckMinColumnWidthes()) {
					if(applyAutoWidth) {
						ArrayList wi = CreateColumnWidthesList(0);
						// With a client width of 600, an indicator of 20 and best widths of 100
						// and 150, 330 pixels are spread over the columns. A negative value
						// shrinks them instead.
						int right = ClientWidth - total;
						ResizeColumns(0, right, wi);
						RestoreColumnsVisibleWidthes(0, wi);
					}
				}
			}
			finally {
				RestoreColumnsWidthes();
				viewInfo.CalcColumnTotalWidth();
				viewInfo.SummaryFooterInfo.NeedsRecalcRects = true;
				EndUpdate();
			}
		}
		/// <summary>
		/// Shows the treelist customization form and enables you to perform runtime changes in the representation of the treelist.
		/// </summary>
		public virtual void CreateCustomization() {
			DestroyCustomization();
			customizationForm = new TreeListCustomizationForm(this, handler);
			customizationForm.Disposed += new EventHandler(RaiseHideCustomizationForm);
			Form owner = FindForm();
			if (owner != null) owner.AddOwnedForm(CustomizationForm);
			customizationForm.ShowCustomization(new Point(-1, -1));
			RaiseShowCustomizationForm();
		}
		/// <summary>
		/// Closes the treelist customization form and enables you to show it later using CreateCustomization method.
		/// </summary>
		public virtual void DestroyCustomization() {
			if(customizationForm != null) {
				Form owner = FindForm();
				if (owner != null) owner.RemoveOwnedForm(CustomizationForm);
				customizationForm.Dispose();
				customizationForm = null;
			}
		}
		/// <summary>
		/// Returns a TreeListColumn object that has a specific ColumnHandle value.
		/// </summary>
		/// <param name="columnHandle">An integer value indicating a column handle.</param>
		/// <returns>A TreeListColumn with the specified column handle.</returns>
		public TreeListColumn GetColumnByColumnHandle(int columnHandle) {
			foreach(TreeListColumn column in this.Columns) {
				if(column.ColumnHandle == columnHandle) return column;
			}
			return null;
		}
		/// <summary>
		/// Returns a TreeListColumn object that has a specified visible order position.
		/// </summary>
		/// <param name="visibleIndex">An integer value indicating a visible index.</param>
		/// <returns>A TreeListColumn located at the specified position.</returns>
		public TreeListColumn GetColumnByVisibleIndex(int visibleIndex) {
			return VisibleColumns[visibleIndex];
		}
		/// <summary>
		/// Returns a TreeListColumn object that is sorted by a specific column.
		/// </summary>
		/// <param name="sortIndex">An integer values representing an index of a sorted column.</param>
		/// <returns>A TreeListColumn object sorted by a specific column sort.</returns>
		public TreeListColumn GetSortColumn(int sortIndex) {
			if(lockSort == 0) return SortedColumns[sortIndex];
			int cc = 0;
			foreach(TreeListColumn column in this.Columns) {
				if(column.SortOrder != SortOrder.None) {
					if(sortIndex == cc) return column;
					cc ++;
				}
			}
			return null;
		}
		#endregion
		#region for Column's Serialization
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		protected virtual void XtraClearColumns(XtraItemEventArgs e) {
			if(e.Item.ChildProperties == null || e.Item.ChildProperties.Count == 0) {
				Columns.Clear();
				return;
			}
			ArrayList columns = new ArrayList();
			foreach(DevExpress.Utils.Serializing.Helpers.XtraPropertyInfo xpi in e.Item.ChildProperties) {
				object column = XtraFindColumnsItem(new XtraItemEventArgs(this, Columns, xpi));
				if(column != null) columns.Add(column);
			}
			for(int i = Columns.Count - 1; i >= 0; i--) {
				TreeListColumn column = Columns[i];
				if(!columns.Contains(column)) column.Dispose();
			}
		}
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		protected virtual object XtraCreateColumnsItem(XtraItemEventArgs e) {
			return Columns.Add();
		}
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		protected virtual object XtraFindColumnsItem(XtraItemEventArgs e) {
			if(e.Item.ChildProperties == null) return null;
			string name = null;
			DevExpress.Utils.Serializing.Helpers.XtraPropertyInfo xpi = e.Item.ChildProperties["Name"];
			if(xpi != null && xpi.Value != null) name = xpi.Value.ToString();
			// Columns without a stored Name cannot be matched, and null is returned.
			if(name == null || name == string.Empty) return null;
			return Columns[name];
		}
		#endregion
		#region misc
		/// <summary>
		/// Unbound mode, missing descriptors or an unknown FieldName all leave the handle at -1.
		/// </summary>
		internal void SetColumnHandle(TreeListColumn column) {
			int ch = -1;
			if(!IsUnboundMode) {
				PropertyDescriptorCollection props = Data.DescriptorCollection;
				if(props != null) {
					PropertyDescriptor prop = props[column.FieldName];
					ch = props.IndexOf(prop);
				}
			}
			column.SetColumnHandle(ch);
		}
		private void RefreshCustomizationForm() {
			if(CustomizationForm != null)
				CustomizationForm.FillListBox();
		}
		internal int CalcColumnBestWidth(TreeListColumn column) {
			TreeListOperationColumnBestWidth op = new TreeListOperationColumnBestWidth(this, column);
			nodesIterator.DoOperation(op);
			return op.BestWidth;
		}
		/// <summary>
		/// Only the column at visible index 0 carries the tree indent.
		/// </summary>
		internal int GetColumnIndent(TreeListColumn column) {
			int cIndent = 0;
			if(column.VisibleIndex == 0) cIndent += viewInfo.FirstColumnIndent;
			return cIndent;
		}
		/// <summary>
		/// The minimum is 20 pixels plus any indent, so a first column with an indent of 18 needs
		/// 38.
		/// </summary>
		internal int GetColumnMinWidth(TreeListColumn column) {
			int minWidth = 20;
			return minWidth + GetColumnIndent(column);
		}		
		/// <summary>
		/// Obtains the TreeListColumn's index within the collection of columns.
		/// </summary>
		/// <param name="column">A TreeListColumn specifying the column to look for.</param>
		/// <returns>An integer value indicating the specified column's index.</returns>
		internal int GetColumnAbsoluteIndex(TreeListColumn column) {
			return Columns.IndexOf(column);
		}
		/// <summary>
		/// Moves the specified column within the collection of columns to the position specified.
		/// </summary>
		/// <param name="column">A TreeListColumn to specify the column to be moved.</param>
		/// <param name="newValue">An integer value specifying the column's new index.</param>
		internal void SetColumnAbsoluteIndex(TreeListColumn column, int newValue) {
			Columns.SetItemIndex(column, newValue);
		}
		/// <summary>
		/// Checks whether the specified column corresponds to a valid handle.
		/// </summary>
		/// <param name="columnHandle">An integer value specifying the column handle to be checked for validity.</param>
		/// <returns>true, if the specified handle corresponds to a valid column; otherwise, false.</returns>
		internal bool IsValidColumnHandle(int columnHandle) {
			if(IsUnboundMode) return true;
			if(columnHandle > -1) {
				PropertyDescriptorCollection props = Data.DescriptorCollection;
				if(props != null) return columnHandle < props.Count;
			}
			return false;
		}
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		internal void InternalDeleteColumn(TreeListColumn column) {
			int index = VisibleColumns.IndexOf(column);
			int currentFocusedIndex = FocusedCellIndex;
			if(index != -1) {
				VisibleColumns.RemoveAt(index);
				if(currentFocusedIndex == index) currentFocusedIndex = -1;
				else if(index < currentFocusedIndex) currentFocusedIndex --;
			}
			if(Container != null)
				Container.Remove(column);
			RefreshVisibleColumnsIndexes();
			// While the tree itself is being disposed, the customization form and column widths
			// are left alone.
			if(!TreeListDisposing) {
				RefreshCustomizationForm();
				FitColumns();
			}
			if(currentFocusedIndex == -1) {
				int prevFocusedIndex = FocusedCellIndex;
				focusedCellIndex = -1;
				RaiseFocusedColumnChanged(-1, prevFocusedIndex);
			}
			else {
				focusedCellIndex = currentFocusedIndex;
			}
		}
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		internal void ColumnMoved(int visibleIndexTo, int visibleIndexFrom, TreeListColumn focusCol) {
			int indent = viewInfo.FirstColumnIndent;
			BeginUpdate();
			if(visibleIndexTo == 0) {
				if(VisibleColumns.Count > 0) {
					TreeListColumn c = VisibleColumns[0];
					c.visibleWidth += indent;
					if(VisibleColumns.Count > 1) {
						TreeListColumn f = VisibleColumns[1];
						f.visibleWidth -= indent;
					}
				}
				RestoreColumnsWidthes();
			}
			else {
				if(visibleIndexFrom == 0) {
					if(visibleIndexTo > -1 && visibleIndexTo < VisibleColumns.Count) {
						TreeListColumn del = VisibleColumns[visibleIndexTo];
						del.visibleWidth -= indent;
					}
					if(VisibleColumns.Count > 0) {
						TreeListColumn add = VisibleColumns[0];
						add.visibleWidth += indent;
					}
					RestoreColumnsWidthes();
				}
			}
			// An index of -1 means the column was just shown or hidden, so the total width changed
			// and columns must be refitted.
			if(visibleIndexTo == -1 || visibleIndexFrom == -1)
				FitColumns();
			CancelUpdate();
			// Focus follows focusCol to its new position, and the event reports both old and new
			// indexes.
			int newFocusedCellIndex = VisibleColumns.IndexOf(focusCol);
			int prevFocusedCellIndex = VisibleColumns.IndexOf(FocusedColumn);
			focusedCellIndex = newFocusedCellIndex;
			RaiseFocusedColumnChanged(newFocusedCellIndex, prevFocusedCellIndex);
		}
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		internal void RefreshVisibleColumnsIndexes() {
			TreeListColumn column;
			for(int i = 0; i < Columns.Count; i ++) {
				column = Columns[i];
				column.visibleIndex = -1;
			}
			for(int i = 0; i < VisibleColumns.Count; i ++) {
				column = VisibleColumns[i];
				column.visibleIndex = i;
			}
		}
		/// <summary>
		/// Supports the treelist control infrustructure and is not intented to be used directly from your code.
		/// </summary>
		protected void RefreshVisibleColumnsList() {
			VisibleColumns.Clear();
			int cnt = Columns.Count;
			int pos, j = 0;
			for(pos = 0; pos != cnt && j <= cnt; ) {
				TreeListColumn column = j < cnt ? Columns[j] : null;
				j ++;
				if(column != null && column.VisibleIndex == pos) {
					VisibleColumns.Add(column);
					pos ++;
					j = 0;
				}
			}
		}
		/// <summary>
		/// Returns null when indexFrom is past the last visible column. ResizeColumns treats that
		/// as nothing to resize.
		/// </summary>
		internal ArrayList CreateColumnWidthesList(int indexFrom) {
			if(indexFrom >= VisibleColumns.Count) return null;
			ArrayList wi = new ArrayList();
			for(int i = indexFrom; i < VisibleColumns.Count; i ++) {
				wi.Add(new ColumnWidthInfo(VisibleColumns[i]));
			}
			return wi;
		}
		/// <summary>
		/// Always restores visible widths from the stored widths. Only in auto-width mode is the
		/// free client width then spread over all columns. The scroll and update locks are released
		/// in finally, even on the early return.
		/// </summary>
		internal void FitColumns() {
			BeginUpdate();
			lockScrollUpdate ++;
			try {
				RestoreColumnsVisibleWidthes();
				if(!IsAutoWidth) return;
				if(!CheckMinColumnWidthes()) {
					viewInfo.CalcColumnTotalWidth();
					int right = ClientWidth - viewInfo.ViewRects.ColumnTotalWidth;
					ResizeColumns(0, right);
				}
			}
			finally {
				viewInfo.SummaryFooterInfo.NeedsRecalcRects = true;
				lockScrollUpdate --;
				CancelUpdate();
			}
		}
		/// <summary>
		/// Returns true when the minimum widths plus the indicator exceed the client width. A
		/// client width of 300, an indicator of 20 and minimums totalling 320 give -40. In that
		/// case it shows the horizontal scrollbar, sizes its range to the minimum total and
		/// minimizes every column.
		/// </summary>
		private bool CheckMinColumnWidthes() {
			bool res = false;
			int minRight = GetMinColumnsWidthRight(0);
			int right = ClientWidth - minRight- viewInfo.ViewRects.IndicatorWidth;
			if(right < 0) {
				scrollInfo.HScroll.Visible = true;
				scrollInfo.HScrollRange = minRight;
				scrollInfo.HScroll.LargeChange = ClientWidth;
				MinimizeVisibleWidthes();
				res = true;
			}
			return res;
		}
		/// <summary>
		/// In auto-width mode the last visible column absorbs the change and cannot be dragged
		/// itself, and nothing resizes while the horizontal scrollbar is shown.
		/// </summary>
		internal void ResizeColumn(int index, int byUnits, int maxPossibleWidth) {
			if(byUnits == 0) return;
			if(index < 0 || index > VisibleColumns.Count - (IsAutoWidth ? 2 : 1)) return;
			TreeListColumn column = VisibleColumns[index];
			if(IsAutoWidth && scrollInfo.HScrollVisible) return;
			BeginUpdate();
			try {
				// Clamps shrinking at MinWidth: width 50, MinWidth 20 and byUnits -40 become -30.
				if(column.VisibleWidth + byUnits < column.MinWidth)
					byUnits = column.MinWidth - column.VisibleWidth;
				// Growth is capped so the columns to the right keep at least their minimum widths
				// within maxPossibleWidth.
				if(IsAutoWidth && byUnits > 0) {
					int minRight = GetMinColumnsWidthRight(index + 1);
					byUnits = Math.Min(byUnits, maxPossibleWidth - minRight);
				}
				column.visibleWidth = column.VisibleWidth + byUnits;
				// The columns to the right give back exactly what this column gained.
				if(IsAutoWidth)
					ResizeColumns(index + 1, -byUnits);
				RestoreColumnsWidthes(); 
			}
			finally {
				viewInfo.SummaryFooterInfo.NeedsRecalcRects = true;
				EndUpdate();
			}
		}
		protected void ResizeColumns(int fromIndex, int byUnits) {
			ArrayList lst = CreateColumnWidthesList(fromIndex);
			if(lst == null) return;
			ResizeColumns(fromIndex, byUnits, lst);
			RestoreColumnsVisibleWidthes(fromIndex, lst);
		}
		#endregion
	}
}
