/*
 * Manages the nodes and column widths of a tree list. It spreads width changes over the visible
 * columns and appends, moves, copies and deletes nodes. Along the way it keeps the data source,
 * selection, focus and indentation in step with each change. It also finds nodes by ID or field
 * value and computes summary and preview values. Node edits are wrapped in BeginUpdate/EndUpdate
 * (or CancelUpdate) and BeginLockDataSource/CancelLockDataSource, and the cached rowCount and
 * allNodesCount are reset to -1 after structural changes. A re-sort through DoSort falls back to
 * LayoutChanged when DoSort returns false.
 */
using System;

namespace DevExpress.XtraTreeList {
    public partial class TreeList : DevExpress.XtraEditors.Container.EditorContainer, DevExpress.XtraPrinting.IPrintable, DevExpress.XtraPrinting.IBasePrintable, DevExpress.Utils.Serializing.IXtraSerializable, DevExpress.XtraEditors.INavigatableControl, DevExpress.Utils.IToolTipControlClient {
        /// <summary>
        /// Spreads byUnits (positive grows, negative shrinks) over the columns from fromIndex
        /// onward, writing the new widths into the ColumnWidthInfo entries of widthInfo rather than
        /// onto the columns. Each entry that is not fixed width gets byUnits / restColsCount. A
        /// column that would drop below MinWidth is clamped, and its shortfall goes back into rest.
        /// Example: -10 over 3 columns gives -3 each with rest -1. If one column is 40 wide with
        /// MinWidth 38, it is clamped to 38 and rest becomes -2.
        /// </summary>
        internal void ResizeColumns(int fromIndex, int byUnits, System.Collections.ArrayList widthInfo) {
            if(byUnits == 0) return;
            if(fromIndex < 0 || fromIndex > VisibleColumns.Count - 1) return;										
            int fixedRight = GetFixedColumnsCountRight(fromIndex);											
            // Fixed-width columns are excluded from the divisor because the loop below skips them.
            int restColsCount = Math.Max(0, VisibleColumns.Count - fromIndex - fixedRight);
            if(restColsCount == 0) return;
            // Integer division truncates toward zero, so rest keeps the sign of byUnits: -7 over 3
            // columns gives byPartUnit -2 and rest -1.
            int byPartUnit = byUnits / restColsCount;
            int rest = byUnits - byPartUnit * restColsCount;
            // When there are fewer units than columns, the whole amount is handed out one unit at
            // a time instead.
            if(byPartUnit == 0) {
                SlightResize(rest, widthInfo);
                return;
            }
            Columns.TreeListColumn col;
            foreach(ColumnWidthInfo info in widthInfo) {
                col = info.Column;
                if(col.IsOption(DevExpress.XtraTreeList.Columns.ColumnOptions.FixedWidth)) continue;
                if(info.Width + byPartUnit < col.MinWidth) {
                    // Adds back the part of the share this column could not absorb; it is negative
                    // when shrinking, so rest grows in magnitude.
                    rest += byPartUnit + (info.Width - col.MinWidth);
                    info.Width = col.MinWidth;										
                } else
                    info.Width += byPartUnit;
            }
            if(rest != 0) {
                // A leftover larger than one unit per column gets another proportional pass; a
                // smaller one is spread in single-unit steps.
                if(Math.Abs(rest) > VisibleColumns.Count - fromIndex) ResizeColumns(fromIndex, rest, widthInfo);
                else SlightResize(rest, widthInfo);
            }
        }
        /// <summary>
        /// Applies byUnits one unit at a time, in widthInfo order, to each column that is not fixed
        /// width and stays at or above MinWidth, then recurses with whatever is left. byUnits must
        /// be nonzero because step divides by its absolute value; both calls in ResizeColumns pass
        /// a nonzero value. Example: -5 over 3 adjustable columns takes -3 in the first pass and -2
        /// in the second.
        /// </summary>
        void SlightResize(int byUnits, System.Collections.ArrayList widthInfo) {
            Columns.TreeListColumn col;
            int rest = byUnits;
            int step = byUnits / Math.Abs(byUnits);
            foreach(ColumnWidthInfo info in widthInfo) {
                if(rest == 0) break;
                col = info.Column;
                if(info.Width + step >= col.MinWidth && !col.IsOption(DevExpress.XtraTreeList.Columns.ColumnOptions.FixedWidth)) {
                    info.Width += step;
                    rest -= step;
                }
            }
            // Stops when everything is used or when a whole pass changed nothing (rest still
            // equals byUnits), so columns that are all at MinWidth end a shrink instead of
            // recursing forever.
            if(rest != 0 && rest != byUnits) SlightResize(rest, widthInfo);
        }
        /// <summary>
        /// Recomputes the deepest indent level and refits the columns only when the indent grew.
        /// Nothing is done while lockUnbound is nonzero or during initialization.
        /// </summary>
        void CorrectIndentWidth() {
            if(lockUnbound != 0 || IsIniting) return;
            int oldIndentWidth = viewInfo.ViewRects.MaxIndents;
            viewInfo.CalcMaxIndents();
            if(viewInfo.ViewRects.MaxIndents > oldIndentWidth)
                FitColumns();
        }
        bool InServiceColumns(string serviceName) {
            return serviceName == KeyFieldName || serviceName == ParentFieldName || serviceName == ImageIndexFieldName;
        }
        /// <summary>
        /// Sums the smallest width the columns from fromIndex onward can take. Fixed-width columns
        /// count at their current visible width, because resizing never shrinks them.
        /// </summary>
        int GetMinColumnsWidthRight(int fromIndex) {
            int res = 0;
            for(int i = fromIndex; i < VisibleColumns.Count; i++) {
                Columns.TreeListColumn col = VisibleColumns[i];
                if(col.IsOption(DevExpress.XtraTreeList.Columns.ColumnOptions.FixedWidth)) res += col.VisibleWidth;				
                else res += VisibleColumns[i].MinWidth;
            }
            return res;
        }
        int GetFixedColumnsCountRight(int fromIndex) {
            int res = 0;
            for(int i = fromIndex; i < VisibleColumns.Count; i++) {				
                if(VisibleColumns[i].IsOption(DevExpress.XtraTreeList.Columns.ColumnOptions.FixedWidth)) res++;
            }
            return res;
        }
        /// <summary>
        /// Sets every non-fixed visible column to its MinWidth by writing the visibleWidth field
        /// directly; Width itself is not changed.
        /// </summary>
        void MinimizeVisibleWidthes() {
            for(int i = 0; i < VisibleColumns.Count; i++) {
                Columns.TreeListColumn col = VisibleColumns[i];
                if(!col.IsOption(DevExpress.XtraTreeList.Columns.ColumnOptions.FixedWidth))
                    col.visibleWidth = col.MinWidth;										
            }
        }
        /// <summary>
        /// Returns supposedIndex when that column can take focus. Otherwise it scans away from it,
        /// to the right when supposedIndex lies past FocusedCellIndex and to the left otherwise,
        /// and returns the VisibleIndex of the first focusable column. If the scan runs off an end,
        /// the edge index is used if that column is focusable; failing that, FocusedCellIndex is
        /// kept if it is focusable, and -1 is returned otherwise. Example: focus at 1, supposed 2
        /// not focusable, column 3 focusable, so the result is 3.
        /// </summary>
        int GetNearestCanFocusedColumnIndex(int supposedIndex) {
            if(VisibleColumns.Count == 0 || TreeListDisposing) return -1;
            Columns.TreeListColumn col = VisibleColumns[supposedIndex];
            int index = Math.Max(0, supposedIndex);
            int step = 1;
            if(col != null && col.IsOption(DevExpress.XtraTreeList.Columns.ColumnOptions.CanFocused)) return supposedIndex;
            step = (index > FocusedCellIndex ? 1 : -1);
            supposedIndex = index + step;
            while(true) {
                if(supposedIndex >= VisibleColumns.Count) {
                    supposedIndex = VisibleColumns.Count - 1;
                    break;
                }
                if(supposedIndex < 0) {
                    supposedIndex = 0;
                    break;
                }
                if(supposedIndex == index) break;
                Columns.TreeListColumn newcol = VisibleColumns[supposedIndex];
                if(newcol == null) break;
                // Advances before the focusable test, so continue moves on to the next column.
                supposedIndex += step;
                if(!newcol.IsOption(DevExpress.XtraTreeList.Columns.ColumnOptions.CanFocused)) {
                    if(supposedIndex == index) break;
                    else continue;
                }
                return newcol.VisibleIndex;
            }
            // Reached only after the scan hit either end, so supposedIndex now holds the clamped
            // edge index.
            col = VisibleColumns[supposedIndex];
            if(col == null) return FocusedCellIndex;
            if(col.IsOption(DevExpress.XtraTreeList.Columns.ColumnOptions.CanFocused)) return supposedIndex;
            col = VisibleColumns[FocusedCellIndex];
            if(col == null) return -1;
            if(col.IsOption(DevExpress.XtraTreeList.Columns.ColumnOptions.CanFocused)) return FocusedCellIndex;
            return -1;

        }
        /// <summary>
        /// Copies saved widths back onto consecutive visible columns starting at indexFrom, in list
        /// order; al must not hold more entries than there are columns from indexFrom on. Like the
        /// other two restore methods, it then clears autoHeights.
        /// </summary>
        void RestoreColumnsVisibleWidthes(int indexFrom, System.Collections.ArrayList al) {
            foreach(ColumnWidthInfo info in al) {
                VisibleColumns[indexFrom++].visibleWidth = info.Width;
            }
            autoHeights.Clear();
        }
        /// <summary>
        /// Resets each column's displayed width to its Width; RestoreColumnsWidthes below copies in
        /// the opposite direction.
        /// </summary>
        void RestoreColumnsVisibleWidthes() {
            for(int i = 0; i < VisibleColumns.Count; i++) {
                Columns.TreeListColumn col = VisibleColumns[i];
                col.visibleWidth = col.Width;
            }
            autoHeights.Clear();
        }
        /// <summary>
        /// Commits the displayed widths into width, the reverse of RestoreColumnsVisibleWidthes().
        /// </summary>
        void RestoreColumnsWidthes() {
            for(int i = 0; i < VisibleColumns.Count; i++) {
                Columns.TreeListColumn col = VisibleColumns[i];
                col.width = col.visibleWidth;
            }	
            autoHeights.Clear();
        }
        /// <summary>
        /// Handles a change of a service field name (key, parent or image index) in one update
        /// batch. Unless PopulateServiceColumns is set, the column with that name is disposed. In
        /// bound mode a change of the key or parent field reloads all nodes, because the hierarchy
        /// is built from those two fields.
        /// </summary>
        void ServiceColumnChanged(ServiceColumnEnum servColumn, string columnName) {
            BeginUpdate();
            try {
                if(!IsSetOption(BehaviorOptionsFlags.PopulateServiceColumns)) {
                    Columns.TreeListColumn col = Columns[columnName];
                    if(col != null) col.Dispose();
                }
                if(!IsUnboundMode)
                    if(servColumn == ServiceColumnEnum.KeyFieldName || servColumn == ServiceColumnEnum.ParentFieldName)
                        LoadNodes();
                FitColumns();
            } finally {
                EndUpdate();
            }
        }
        /// <summary>
        /// Adds a node with nodeID at the root or under parentNode and marks the parent as having
        /// children. Only child nodes go through the indent check. The needed indent is node.Level
        /// plus one when ShowRoot is set (level 3 with ShowRoot needs 4); when it exceeds
        /// MaxIndents, MaxIndents is raised and the layout is recalculated.
        /// </summary>
        internal Nodes.TreeListNode InternalCreateNode(int nodeID, Nodes.TreeListNode parentNode) {
            if(parentNode == null) {
                Nodes.TreeListNode newNode = Nodes.@add(nodeID);
                newNode.HasChildren = false;
                return newNode;
            }
            parentNode.HasChildren = true;
            Nodes.TreeListNode node = parentNode.Nodes.@add(nodeID);			
            node.HasChildren = false;
            int indentwidth = node.Level + (IsSetOption(ViewOptionsFlags.ShowRoot) ? 1 : 0);
            if(viewInfo.ViewRects.MaxIndents < indentwidth) {
                viewInfo.ViewRects.MaxIndents = indentwidth;
                LayoutChanged();
            }
            return node;
        }
        /// <summary>
        /// Appends through the overload below, then sets the three image indexes in one update
        /// batch. A null result is returned unchanged.
        /// </summary>
        public virtual Nodes.TreeListNode AppendNode(object nodeData, int parentNodeId, int imageIndex, int selectImageIndex, int stateImageIndex) {
            Nodes.TreeListNode node = AppendNode(nodeData, parentNodeId);
            if(node != null) {
                BeginUpdate();
                try {
                    node.ImageIndex = imageIndex;
                    node.SelectImageIndex = selectImageIndex;
                    node.StateImageIndex = stateImageIndex;
                } finally {
                    EndUpdate();
                }
            }
            return node;
        }
        /// <summary>
        /// The parent is looked up by node ID; whatever FindNodeByID yields, including null, is
        /// passed on, and a null parent appends at root level.
        /// </summary>
        public virtual Nodes.TreeListNode AppendNode(object nodeData, int parentNodeId) {
            Nodes.TreeListNode node = FindNodeByID(parentNodeId);
            return AppendNode(nodeData, node);
        }
        /// <summary>
        /// Data.Append creates the node (and its record), SetNodeData fills its values and parent
        /// link, and the owning collection is re-sorted. The data source is locked during the
        /// append. When this is the first root node, focus and selection move to it, and the focus
        /// events are raised only after the update and lock are released.
        /// </summary>
        public virtual Nodes.TreeListNode AppendNode(object nodeData, Nodes.TreeListNode parentNode) {
            Nodes.TreeListNode node = null;
            BeginUpdate();
            BeginLockDataSource();
            try {
                node = Data.Append(parentNode);
                // Returning here still runs the finally block, so the lock and the update count
                // are released.
                if(node == null) return null;
                SetNodeData(nodeData, node, parentNode);
                if(parentNode != null)
                    parentNode.HasChildren = true;
                rowCount = -1;
                allNodesCount = -1;
                DoSort(node.owner);
                viewInfo.SummaryFooterInfo.NeedsRecalcAll = true;
                if(parentNode == null && Nodes.Count == 1) {
                    ClearInternalSettings();
                    focusedNode = node;
                    focusedRowIndex = 0;
                    focusedCellIndex = 0;
                    Selection.Set(node);
                }
            } finally {
                CancelLockDataSource();
                EndUpdate();
            } 
            if(parentNode == null && Nodes.Count == 1) {
                RaiseFocusedNodeChanged(null, FocusedNode);
                RaiseFocusedColumnChanged(0, -1);
            }
            return node;
        }
        public bool MoveNode(Nodes.TreeListNode sourceNode, Nodes.TreeListNode destinationNode) {
            return MoveNode(sourceNode, destinationNode, false);
        }
        /// <summary>
        /// After a successful move the collection is re-sorted; when DoSort returns false,
        /// LayoutChanged refreshes the view instead.
        /// </summary>
        public bool MoveNode(Nodes.TreeListNode sourceNode, Nodes.TreeListNode destinationNode, bool modifySource) {
            bool result = MoveNodeCore(sourceNode, destinationNode, modifySource);
            if(result) {
                Nodes.TreeListNodes nodes = (destinationNode == null) ? this.Nodes : destinationNode.owner;
                if(!DoSort(nodes)) LayoutChanged();
            }
            return result;
        }
        /// <summary>
        /// Removes sourceNode from its collection and adds it to destinationNode's children, or to
        /// the root when destinationNode is null. The parent flags, indentation and focus are then
        /// updated. With modifySource the node's ParentFieldName is set to the new parent's key, or
        /// to RootValue at the root.
        /// </summary>
        protected internal virtual bool MoveNodeCore(Nodes.TreeListNode sourceNode, Nodes.TreeListNode destinationNode, bool modifySource) {
            if(!CanMove(sourceNode, destinationNode)) return false;
            Nodes.TreeListNodes nodes = destinationNode == null ? this.Nodes : destinationNode.Nodes;			
            rowCount = -1;
            sourceNode.owner.@remove(sourceNode);
            nodes._add(sourceNode);	        		
            // sourceNode.owner still refers to the collection the node left until it is reassigned
            // below, so HasChildren is recomputed against that collection.
            if(sourceNode.ParentNode != null)
                sourceNode.ParentNode.HasChildren = sourceNode.owner.Count > 0 ;
            if(destinationNode != null)
                destinationNode.HasChildren = true;
            sourceNode.owner = nodes;				
            CorrectIndentWidth();
            // Focus is checked only when no update batch is open.
            if(lockUpdate == 0)
                CheckFocusedNode(sourceNode);
                 
            if(modifySource)
                sourceNode[ParentFieldName] = sourceNode.ParentNode == null ? RootValue : sourceNode.ParentNode[KeyFieldName];
            return true;
        }
        public Nodes.TreeListNode CopyNode(Nodes.TreeListNode sourceNode, Nodes.TreeListNode destinationNode, bool cloneChildren) {
            return CopyNode(sourceNode, destinationNode, cloneChildren, false);
        }
        public Nodes.TreeListNode CopyNode(Nodes.TreeListNode sourceNode, Nodes.TreeListNode destinationNode, bool cloneChildren, bool modifySource) {
            Nodes.TreeListNode result = CopyNodeCore(sourceNode, destinationNode, modifySource, cloneChildren);
            if(result != null) {
                Nodes.TreeListNodes nodes = (destinationNode == null) ? this.Nodes : destinationNode.owner;
                if(!DoSort(nodes)) LayoutChanged();
            }
            return result;
        }
        /// <summary>
        /// Clones sourceNode into destinationNode's children, or into the root collection when
        /// destinationNode is null; null nodes and nodes from another tree give null. The new
        /// parent value is computed first so that modifySource can write it into the clone. With
        /// cloneChildren the subtree is copied too, and indentation is rechecked last, after any
        /// children are added.
        /// </summary>
        protected virtual Nodes.TreeListNode CopyNodeCore(Nodes.TreeListNode sourceNode, Nodes.TreeListNode destinationNode, bool modifySource, bool cloneChildren) {
            if(sourceNode == null) return null;
            if(sourceNode.TreeList != this) return null;
            Nodes.TreeListNodes destNodes = destinationNode == null ? this.Nodes : destinationNode.Nodes;
            rowCount = allNodesCount = -1;
            object newParentValue = destinationNode == null ? RootValue : destinationNode[KeyFieldName];
            Nodes.TreeListNode clonedNode = (Nodes.TreeListNode)sourceNode.Clone(); 
            destNodes._add(clonedNode);	
            clonedNode.owner = destNodes;
            if(destinationNode != null) 
                destinationNode.HasChildren = true;
            if(lockUpdate == 0)
                CheckFocusedNode(sourceNode);
            if(modifySource)
                clonedNode[ParentFieldName] = newParentValue;
            if(cloneChildren)CopyChildren(sourceNode, destinationNode, clonedNode);
            CorrectIndentWidth();
            return clonedNode;
        }
        /// <summary>
        /// Refuses null, a move onto itself, a node from another tree, a node already in the target
        /// collection, and a target that descends from the source, which would create a cycle.
        /// </summary>
        protected virtual bool CanMove(Nodes.TreeListNode sourceNode, Nodes.TreeListNode destinationNode) {			
            if(sourceNode == null) return false;
            if(sourceNode == destinationNode) return false;
            Nodes.TreeListNodes nodes = destinationNode == null ? this.Nodes : destinationNode.Nodes;
            if(sourceNode.TreeList != nodes.TreeList) return false;
            if(sourceNode.owner == nodes) return false;
            if(destinationNode != null && destinationNode.HasAsParent(sourceNode)) return false;
            return true;
        }
        /// <summary>
        /// Follows CanMove's rules except that the target may be the collection the source already
        /// sits in, so a node can be copied next to itself.
        /// </summary>
        protected virtual bool CanCloneChildren(Nodes.TreeListNode sourceNode, Nodes.TreeListNode destinationNode) {			
            if(sourceNode == destinationNode) return false;
            Nodes.TreeListNodes nodes = destinationNode == null ? this.Nodes : destinationNode.Nodes;
            if(sourceNode.TreeList != this) return false;
            if(sourceNode.TreeList != nodes.TreeList) return false;
            if(destinationNode != null && destinationNode.HasAsParent(sourceNode)) return false;
            return true;
        }
        /// <summary>
        /// Clones the source's children into clonedNode.Nodes through an iterator operation.
        /// HasChildren is then set from the actual child count, even when cloning was refused.
        /// </summary>
        void CopyChildren(Nodes.TreeListNode sourceNode, Nodes.TreeListNode destinationNode, Nodes.TreeListNode clonedNode){
            if(CanCloneChildren(sourceNode, destinationNode)) {
                Nodes.Operations.TreeListOperation operation = new
                    Nodes.Operations.TreeListOperationCloneChildren(clonedNode.Nodes, sourceNode.Nodes);
                NodesIterator.DoLocalOperation(operation, sourceNode.Nodes);
            }
            clonedNode.HasChildren = clonedNode.Nodes.Count > 0;		
        }
        public void DeleteNode(Nodes.TreeListNode node) {
            if(node == null) return;
            deleteNode(node, true);
        }
        /// <summary>
        /// Resets the cached counts and does nothing while the data source is locked.
        /// deletingNodeID holds the node's ID for the duration of the delete. With modifySource the
        /// data record is removed first, then SynchronizeNodesID is called and the node is removed
        /// from the tree.
        /// </summary>
        internal void deleteNode(Nodes.TreeListNode node, bool modifySource) {
            rowCount = allNodesCount = -1;
            if(lockDataSource != 0) return;
            deletingNodeID = node.Id;
            if(modifySource) RemoveNodeDataRecord(node);
            SynchronizeNodesID(node.Id, -1);
            DeleteNodeCore(node, modifySource);
            deletingNodeID = -1;
        }
        /// <summary>
        /// Ends with CancelUpdate rather than EndUpdate; the EndUpdate in DeleteNodeCore, which
        /// deleteNode calls next, closes out the deletion.
        /// </summary>
        void RemoveNodeDataRecord(Nodes.TreeListNode node) {
            BeginUpdate();
            BeginLockDataSource();
            try {
                Data.Remove(node);
            } finally {
                CancelLockDataSource();
                CancelUpdate();
            }
        }
        /// <summary>
        /// The node's index is captured before removal so that CheckFocusedNodeRemoved can work
        /// from it afterwards. Descendants are processed by the delete operation before the node
        /// itself leaves its collection. SelectionChanged is raised only if the node was selected,
        /// and only after EndUpdate.
        /// </summary>
        protected virtual void DeleteNodeCore(Nodes.TreeListNode node, bool modifySource) {
            rowCount = allNodesCount = -1;
            int removedNodeIndex = node.owner.IndexOf(node);
            bool removed = false;
            BeginLockDataSource();
            BeginUpdate();
            try {
                Nodes.Operations.TreeListOperationDeleteNodes operation = 
                    new Nodes.Operations.TreeListOperationDeleteNodes(node, modifySource);
                NodesIterator.DoLocalOperation(operation, node.Nodes);
                if(Selection.Contains(node)){ 
                    Selection.InternalRemove(node);
                    removed = true;
                }
                node.owner.@remove(node);
                if(node.ParentNode != null)
                    node.ParentNode.HasChildren = node.owner.Count > 0;
                viewInfo.CalcMaxIndents();
            } finally {
                CancelLockDataSource();
                viewInfo.SummaryFooterInfo.NeedsRecalcAll = true;
                EndUpdate();
            } 
            CheckFocusedNodeRemoved(node, removedNodeIndex);
            if(removed)RaiseSelectionChanged();
        }
        /// <summary>
        /// Gives -1 for null or a node that has no owning collection.
        /// </summary>
        public int GetNodeIndex(Nodes.TreeListNode node) {
            if(node == null) return -1;
            if(node.owner == null) return -1;
            return node.owner.IndexOf(node);
        }
        /// <summary>
        /// Clamps index to 0..Count-1 before the node is removed, so after removal an index equal
        /// to the new Count means append. Example: with 3 nodes, moving the first to 5 clamps to 2;
        /// after removal Count is 2, so the node is added at the end.
        /// </summary>
        public void SetNodeIndex(Nodes.TreeListNode node, int index) {
            if(node == null) return;
            if(node.owner == null) return;
            int oldIndex = node.owner.IndexOf(node);
            index = Math.Min(node.owner.Count - 1, Math.Max(index, 0));
            if(oldIndex == -1) return;
            if(index == oldIndex) return;
            node.owner.@remove(node);
            if(index == node.owner.Count)
                node.owner._add(node);
            else
                node.owner._insert(index, node);            
            CheckFocusedNode();
            if(!DoSort(node.owner)) LayoutChanged();
        }
        public virtual void SetDefaultRowHeight() {
            RowHeight = -1;
        }
        /// <summary>
        /// Clears the data source as well only in unbound mode.
        /// </summary>
        public void ClearNodes() {
            clearNodes(IsUnboundMode);
        }
        /// <summary>
        /// True when every ancestor is expanded, so root nodes are always visible; scrolling is not
        /// considered.
        /// </summary>
        public static bool IsNodeVisible(Nodes.TreeListNode node) {
            if(node == null) return false;
            for(Nodes.TreeListNode n = node.ParentNode; n != null; n = n.ParentNode)
                if(!n.Expanded) return false;
            return true;
        }
        /// <summary>
        /// Walks the whole tree with the nodes iterator and returns the node the operation found.
        /// </summary>
        public Nodes.TreeListNode FindNodeByID(int nodeID) {
            Nodes.Operations.TreeListOperationFindNodeByID operation =
                new Nodes.Operations.TreeListOperationFindNodeByID(nodeID);
            nodesIterator.DoOperation(operation);
            return operation.Node;
        }
        /// <summary>
        /// Gives null for null or DBNull keys. In bound mode it also gives null when the data
        /// source has no property named KeyFieldName. Otherwise the whole tree is searched on the
        /// key field.
        /// </summary>
        public Nodes.TreeListNode FindNodeByKeyID(object keyID) {
            if(keyID == null || keyID == System.DBNull.Value) return null;
            if(!IsUnboundMode) {
                System.ComponentModel.PropertyDescriptorCollection descriptorCollection = 
                    Data.DescriptorCollection;
                if(descriptorCollection == null) return null;
                System.ComponentModel.PropertyDescriptor descriptor = descriptorCollection[KeyFieldName];
                if(descriptor == null) return null;
            } 
            Nodes.Operations.TreeListOperationFindNodeByFieldVal operation =
                new Nodes.Operations.TreeListOperationFindNodeByFieldVal(keyID, KeyFieldName);
            nodesIterator.DoOperation(operation);
            return operation.Node;
        }
        /// <summary>
        /// Like FindNodeByKeyID, but matches on ParentFieldName.
        /// </summary>
        internal Nodes.TreeListNode FindNodeByParentID(object parentID) {
            if(parentID == null || parentID == System.DBNull.Value) return null;
            if(!IsUnboundMode) {
                System.ComponentModel.PropertyDescriptorCollection descriptorCollection = 
                    Data.DescriptorCollection;
                if(descriptorCollection == null) return null;
                System.ComponentModel.PropertyDescriptor descriptor = descriptorCollection[ParentFieldName];
                if(descriptor == null) return null;
            } 
            Nodes.Operations.TreeListOperationFindNodeByFieldVal operation =
                new Nodes.Operations.TreeListOperationFindNodeByFieldVal(parentID, ParentFieldName);
            nodesIterator.DoOperation(operation);
            return operation.Node;
        }
        /// <summary>
        /// With modifySource the data source is cleared before the nodes.
        /// </summary>
        internal void clearNodes(bool modifySource) {
            if(modifySource)
                Data.Clear();
            Nodes.Clear();
        }
        /// <summary>
        /// For the root collection the whole selection is cleared; for a child collection only
        /// those nodes are removed from the selection, inside an update ended with CancelUpdate. If
        /// the focused node lies under the cleared collection's parent, focus is reset and both
        /// focus events report the old values.
        /// </summary>
        protected internal virtual void OnClearNodes(Nodes.TreeListNodes nodes) {
            if(nodes == this.Nodes) {
                Selection.Clear();
            } else {
                Nodes.Operations.TreeListOperation operation = 
                    new Nodes.Operations.TreeListOperationDeleteNodeFromSelection(
                    Selection);
                BeginUpdate();
                try {
                    NodesIterator.DoLocalOperation(operation, nodes);
                } finally {					
                    CancelUpdate();
                }
            }
            rowCount = -1;
            if(FocusedNode != null && FocusedNode.HasAsParent(nodes.ParentNode)) {
                Nodes.TreeListNode oldNode = FocusedNode;
                focusedRowIndex = -1;
                focusedNode = null;
                int oldIndex = focusedCellIndex;
                focusedCellIndex = -1;
                RaiseFocusedNodeChanged(oldNode, null);
                RaiseFocusedColumnChanged(-1, oldIndex);
            }
            viewInfo.SummaryFooterInfo.NeedsRecalcAll = true;
            LayoutChanged();
        }
        /// <summary>
        /// Gives true when nothing is pending or no node has focus. A ValidateNode handler that
        /// marks the node invalid is turned into a WarningException carrying ErrorText, so that
        /// case and any thrown exception reach the same InvalidNodeException event. Ignore accepts
        /// the node; any other mode, or a HideException, refuses it. Rows are refreshed in all of
        /// these cases.
        /// </summary>
        protected virtual bool CheckValidateFocusNode() {			
            if(!isFocusedNodeDataModified || FocusedNode == null)
                return true;
            try {
                ValidateNodeEventArgs info = new ValidateNodeEventArgs(FocusedNode);
                RaiseValidateNode(info);
                if(!info.Valid) throw new System.ComponentModel.WarningException(info.ErrorText);
            } catch (Exception e) {
                try {
                    InvalidNodeExceptionEventArgs invalidExceptionInfo = new 
                        InvalidNodeExceptionEventArgs(e, e.Message + " Do you want to correct the value ?", FocusedNode);
                    RaiseInvalidNodeException(invalidExceptionInfo);
                    if(invalidExceptionInfo.ExceptionMode == DevExpress.XtraEditors.Controls.ExceptionMode.Ignore) return true;
                    else return false;
                } catch (DevExpress.Utils.HideException) {
                    return false;
                } finally {
                    RefreshRowsInfo();
                }
            }
            return true;
        }
        /// <summary>
        /// Builds every node from the data, starting with a null parent, then recomputes indents;
        /// LoadRoot and LoadChildren only recompute indents, and all three return true.
        /// </summary>
        bool LoadAll() {
            Data.CreateNodes(null);
            viewInfo.CalcMaxIndents();
            return true;
        }
        bool LoadRoot() {			
            viewInfo.CalcMaxIndents();
            return true;
        }
        bool LoadChildren(Nodes.TreeListNode node) {			
            viewInfo.CalcMaxIndents();
            return true;
        }
        /// <summary>
        /// Rebuilds the tree in one update batch and raises NodesReloaded after EndUpdate.
        /// </summary>
        internal void LoadNodes() {
            BeginUpdate();
            try {
                LoadAll();
            } finally {
                EndUpdate(); 
            }
            RaiseNodesReloaded();
        }
        /// <summary>
        /// ListData stores nodeData as given; other data kinds convert it to an array sized to
        /// FieldCount. A child also gets its parent's key in ParentFieldName.
        /// </summary>
        void SetNodeData(object nodeData, Nodes.TreeListNode node, Nodes.TreeListNode parentNode) {
            if(Data is ListData)
                node.NodeItems = nodeData;
            else node.NodeItems = GetObjectArrayByNodeData(nodeData);
            if(parentNode != null) node[ParentFieldName] = parentNode[KeyFieldName];
        }
        /// <summary>
        /// A null value gives an all-null array of FieldCount entries. An object[] or DataRow whose
        /// length equals Columns.Count is used as is; otherwise it is copied into the field array.
        /// Example: FieldCount 4, two items and three columns give [a, b, null, null]. Any other
        /// type yields the all-null array.
        /// </summary>
        object[] GetObjectArrayByNodeData(object nodeData) {
            object[] objArray = new object[(uint)Data.FieldCount];
            if(nodeData == null) return objArray; 
            if(nodeData is object[] || nodeData is System.Data.DataRow) {
                object[] nodeItems = nodeData as object[];
                if(nodeItems == null) nodeItems = ((System.Data.DataRow)nodeData).ItemArray;
                if(nodeItems.GetLength(0) == this.Columns.Count)
                    return nodeItems;
                else return CopyToFieldArray(nodeItems, objArray);
            }
            return objArray;
        }
        /// <summary>
        /// Copies up to the shorter of the two lengths; extra items are dropped and missing ones
        /// stay null.
        /// </summary>
        object[] CopyToFieldArray(object[] items, object[] fieldValues) {
            for(int i = 0; i < items.GetLength(0); i++) {
                if(i >= fieldValues.GetLength(0)) break;
                fieldValues.SetValue(items.GetValue(i), i);					
            }
            return fieldValues;
        }
        void NodeImageChanged(Nodes.TreeListNode node) {
            RefreshRowsInfo();
        }
        /// <summary>
        /// Only value types are converted, so null and reference values (strings included) give -1.
        /// Convert.ToInt32 rounds 2.6 to 3 and throws OverflowException for out-of-range values.
        /// </summary>
        protected virtual int GetImageIndexFromDataSource(Nodes.TreeListNode node) { 
            if(node == null) return -1;
            object imageIndex = node[ImageIndexFieldName];
            int result = -1;
            if(imageIndex != null && imageIndex.GetType().IsValueType)
                result = Convert.ToInt32(imageIndex);
            return result;
        }
        /// <summary>
        /// Starts from the field text and lets GetPreviewText handlers replace it; a null node
        /// gives an empty string with no event.
        /// </summary>
        internal string InternalGetPreviewText(Nodes.TreeListNode node) {
            if(node == null) return "";
            string result = GetNativePreviewText(node);
            RaiseGetPreviewText(node, ref result);
            return result;
        }
        /// <summary>
        /// Same as InternalGetPreviewText but raises the print-specific event.
        /// </summary>
        internal string InternalGetPrintPreviewText(Nodes.TreeListNode node) {
            if(node == null) return "";
            string result = GetNativePreviewText(node);
            RaiseGetPrintPreviewText(node, ref result);
            return result;
        }
        /// <summary>
        /// Empty when PreviewFieldName is null or empty.
        /// </summary>
        string GetNativePreviewText(Nodes.TreeListNode node) {
            string text = "";
            if(PreviewFieldName != null && PreviewFieldName != "") {
                text = node.GetDisplayText(PreviewFieldName);
            }
            return text;
        }
        /// <summary>
        /// Defaults to true; BeforeDragNode handlers can set it to false to block the drag.
        /// </summary>
        internal bool InternalGetCanDragNode(Nodes.TreeListNode node) {
            bool result = true;
            RaiseBeforeDragNode(node, ref result);
            return result; 
        }
        internal void InternalAfterDragNode(Nodes.TreeListNode node) {
            RaiseAfterDragNode(node);
        }
        /// <summary>
        /// Custom summaries come from the print-specific event; all other kinds are computed by
        /// GetSummaryValue.
        /// </summary>
        internal object GetPrintSummaryValue(Nodes.TreeListNodes nodes, Columns.TreeListColumn col, 
            SummaryItemType item, bool recursively) {
            if(nodes == null || col == null) return null;
            if(item == SummaryItemType.Custom) {
                object result = null;
                RaiseGetPrintCustomSummaryValue(nodes, col, ref result);
                return result;
            } else return GetSummaryValue(nodes, col, item, recursively);
        }
        /// <summary>
        /// A recursive Count returns AllNodesCount for the whole tree whatever nodes holds, while a
        /// non-recursive one counts only the collection. Sum, Min, Max and Average run an iterator
        /// operation over nodes, Custom asks the event, and any other kind gives null.
        /// </summary>
        internal object GetSummaryValue(Nodes.TreeListNodes nodes, Columns.TreeListColumn col, 
            SummaryItemType item, bool recursively) {
            if(nodes == null || col == null) return null;
            Nodes.Operations.TreeListOperationCalcSummary operation = null;
            switch (item) {
                case SummaryItemType.Count:
                    if(recursively) 
                        return AllNodesCount;
                    else
                        return nodes.Count;
                case SummaryItemType.Sum:
                    operation = new Nodes.Operations.TreeListOperationCalcSummarySum(col, item, recursively);
                    break;
                case SummaryItemType.Max:
                case SummaryItemType.Min:
                    operation = new Nodes.Operations.TreeListOperationCalcSummaryMinMax(col, item, recursively);
                    break;
                case SummaryItemType.Average:
                    operation = new Nodes.Operations.TreeListOperationCalcSummaryAverage(col, item, recursively);
                    break;
                case SummaryItemType.Custom:
                    object result = null;					
                    RaiseGetCustomSummaryValue(nodes, col, ref result);
                    return result;
            }
            if(operation != null) {
                nodesIterator.DoLocalOperation(operation, nodes);
                return operation.Result;
            }
            return null;
        }
        /// <summary>
        /// With row footer summaries shown and indexFrom before indexTo, it converts the group
        /// footers between two visible rows into row units. The ratio is rounded to even before
        /// multiplying. Example: footer 20 and row 16 give 1.25, which rounds to 1, so 2 parent
        /// rows count as 2.
        /// </summary>
        protected int GetRowsAsFootersCount(int indexFrom, int indexTo) {
            int result = 0;
            if(IsSetOption(ViewOptionsFlags.ShowRowFooterSummary) && 
                (indexFrom < indexTo) && indexFrom != -1) {
                Nodes.TreeListNode nodeFrom = GetNodeByVisibleIndex(indexFrom);
                Nodes.TreeListNode nodeTo = GetNodeByVisibleIndex(indexTo);
                int parentRows = GetVisibleParentNodesCount(nodeFrom, nodeTo);
                result = parentRows * 
                    Convert.ToInt32((float)viewInfo.RC.groupFooterHeight / (float)viewInfo.RowHeight);
            }
            return result;
        }        
    }
}
