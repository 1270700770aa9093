/*
 * Holds the tree list's state and wires it together: the fields, a constructor that sets defaults
 * and builds the helper objects, teardown, the public properties, and the overrides that receive
 * mouse, keyboard, resize and focus input. The constructor creates collections before the objects
 * that are given them, registers styles inside an update lock, and ends by installing NodesData,
 * so a new control starts in unbound mode. Property setters keep their values within range and
 * often return early when nothing changed. After a change they trigger a layout pass, a row
 * refresh, a data reload, or a handler for the flags that changed. Mouse, drag and key input goes
 * to the handler object after the base Control method has run.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Serializing;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Handler;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.Painter;
using DevExpress.XtraTreeList.Printing;
using DevExpress.XtraTreeList.Scrolling;
using DevExpress.XtraTreeList.ViewInfo;

namespace DevExpress.XtraTreeList {
	/// <summary>
	/// The state of the tree list and its public properties. The layout, painting and input
	/// live in ViewInfo, Painter and Handler; the other partial files hold the behaviour.
	/// </summary>
	public partial class TreeList {
		TreeListViewInfo viewInfo;
		ScrollInfo scrollInfo;
		TreeListHandler handler;
		TreeListPainter painter;
		TreeListPrinter printer;
		TreeListNodesIterator nodesIterator;
		TreeListNavigationHelper navigationHelper;
		TreeListCustomizationForm customizationForm;
		ErrorInfo errorInfo;
		ViewStyleHashtable styles;
		StyleHashTable viewStyles;
		Hashtable autoHeights;
		LineStyle treeLineStyle;
		NodesComparer nodesComparer;
		TreeListColumns columns;
		TreeListNodes nodes;
		VisibleColumnsList visibleColumns, sortedColumns;
		TreeListMultiSelection selection;
		ITreeListDataEdit data;
		object dataSource;
		string dataMember, keyFieldName, parentFieldName, previewFieldName, imageIndexFieldName;
		object rootValue;
		BehaviorOptionsFlags behaviorOptions;
		ViewOptionsFlags viewOptions;
		PrintOptionsFlags printOptions;
		ScrollVisibility horzScrollVisibility, vertScrollVisibility;
		ShowButtonModeEnum showButtonMode;
		int previewLineCount, rowHeight, customizationRowCount;
		ImageList selectImageList, stateImageList;
		int lockUpdate, lockSort, lockScrollUpdate, lockUnbound, lockDataSource;
		TreeListNode focusedNode;
		/// <summary>
		/// A value of -1 in these indexes means nothing is focused yet. The constructor sets
		/// focusedRowIndex and focusedCellIndex to -1.
		/// </summary>
		int focusedRowIndex, focusedCellIndex, topVisibleNodeIndex, leftCoord;
		/// <summary>
		/// allNodesCount of -1 marks the count as not yet computed. AllNodesCount recomputes it
		/// whenever it is negative.
		/// </summary>
		int rowCount, allNodesCount, rowAsFooterCount, deletingNodeID;
		bool isFocusedNodeDataModified, mouseIn, treeListDisposing;

		public TreeList() {
			SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.DoubleBuffer |
				ControlStyles.ResizeRedraw | ControlStyles.Selectable, true);
			// This chained assignment sets five fields to -1 at once. For allNodesCount, it makes
			// the first read of AllNodesCount perform the count.
			focusedRowIndex = focusedCellIndex = rowCount = allNodesCount = deletingNodeID = -1;
			dataMember = previewFieldName = imageIndexFieldName = string.Empty;
			keyFieldName = "ID";
			parentFieldName = "ParentID";
			// The root value is a boxed int 0. RootValue compares values with Equals, so a long 0
			// assigned later counts as a different value.
			rootValue = 0;
			treeLineStyle = LineStyle.Percent50;
			horzScrollVisibility = vertScrollVisibility = ScrollVisibility.Auto;
			showButtonMode = ShowButtonModeEnum.ShowForFocusedCell;
			previewLineCount = 1;
			// -1 is the row height value meaning no fixed height, and the RowHeight setter never
			// lets the height go below it.
			rowHeight = -1;
			customizationRowCount = 7;
			// These are the default behaviour flags, combined bit by bit. IsSetOption tests
			// against the combined value.
			behaviorOptions = BehaviorOptionsFlags.Editable | BehaviorOptionsFlags.MoveOnEdit | 
				BehaviorOptionsFlags.ExpandNodeOnDrag | BehaviorOptionsFlags.ResizeNodes | 
				BehaviorOptionsFlags.AutoSelectAllInEditor | BehaviorOptionsFlags.AutoNodeHeight |
				BehaviorOptionsFlags.AutoChangeParent | BehaviorOptionsFlags.CloseEditorOnLostFocus |
				BehaviorOptionsFlags.KeepSelectedOnClick | BehaviorOptionsFlags.SmartMouseHover;
			viewOptions = ViewOptionsFlags.AutoWidth | ViewOptionsFlags.ShowButtons | ViewOptionsFlags.ShowColumns | 
				ViewOptionsFlags.ShowHorzLines | ViewOptionsFlags.ShowIndicator | ViewOptionsFlags.ShowRoot |
				ViewOptionsFlags.ShowVertLines | ViewOptionsFlags.ShowFocusedFrame;
			printOptions = PrintOptionsFlags.PrintPageHeader | PrintOptionsFlags.PrintReportFooter | 
				PrintOptionsFlags.PrintTree | PrintOptionsFlags.PrintTreeButtons | 
				PrintOptionsFlags.PrintImages | PrintOptionsFlags.PrintHorzLines | 
				PrintOptionsFlags.PrintVertLines | PrintOptionsFlags.AutoWidth | PrintOptionsFlags.AutoRowHeight;
			autoHeights = new Hashtable();
			columns = CreateColumns();
			nodes = new TreeListNodes(this, null);
			visibleColumns = new VisibleColumnsList();
			sortedColumns = new VisibleColumnsList();
			selection = new TreeListMultiSelection(this);
			nodesIterator = CreateNodesIterator();
			// sortedColumns is created above so it exists when it is handed to the comparer here.
			nodesComparer = new NodesComparer(this, sortedColumns);
			errorInfo = new ErrorInfo();
			errorInfo.Changed += new EventHandler(OnErrorInfo_Changed);
			viewInfo = CreateViewInfo();
			painter = CreatePainterCore();
			handler = CreateHandler();
			scrollInfo = new ScrollInfo(this);
			// Moving either scroll bar calls OnHScroll or OnVScroll through these subscriptions.
			scrollInfo.HScroll.ValueChanged += new EventHandler(OnHScroll);
			scrollInfo.VScroll.ValueChanged += new EventHandler(OnVScroll);
			printer = new TreeListPrinter(this);
			navigationHelper = new TreeListNavigationHelper();
			styles = new ViewStyleHashtable();
			styles.StyleAdded += new EventHandler(OnStyleAdded);
			styles.CheckIsNeedSerialize += new CheckIsNeedSerializeStyleEventHandler(OnCheckIsNeedSerializeStyle);
			viewStyles = new StyleHashTable(this);
			// Styles are registered while updates are locked. The finally block releases the lock
			// even if registration throws.
			BeginUpdate();
			try {
				RegisterDefaultStyles(false);
				FillViewStyles(viewStyles, defaultStyleNames);
			}
			finally {
				CancelUpdate();
			}
			// Data is a NodesData instance at this point, so IsUnboundMode is true for a newly
			// created tree list.
			data = new NodesData(this);
			LookAndFeel.StyleChanged += new EventHandler(OnLookAndFeel_StyleChanged);
			Painter.UpdateElementPainters();
		}
		protected override void Dispose(bool disposing) {
			if(disposing) {
				// The flag is set before anything is torn down, so code that checks
				// TreeListDisposing during the steps below sees it. The managed cleanup runs only
				// when disposing is true. Otherwise, only the base class runs.
				treeListDisposing = true;
				DestroyCustomization();
				SwitchListChangedEvent(null);
				if(data != null) data.Dispose();
				if(viewInfo.Graphics != null) viewInfo.Graphics.Dispose();
			}
			base.Dispose(disposing);
		}

		#region state
		internal TreeListViewInfo ViewInfo { get { return viewInfo; } }
		internal TreeListPainter Painter { get { return painter; } }
		internal ITreeListDataEdit Data {
			get { return data; }
			set {
				// The previous data object is disposed only when it is replaced by a different
				// one. Assigning the same instance again keeps it alive. Assigning null disposes
				// the old one and leaves Data null.
				if(data != null && data != value) data.Dispose();
				data = value;
			}
		}
		internal VisibleColumnsList VisibleColumns { get { return visibleColumns; } }
		internal VisibleColumnsList SortedColumns { get { return sortedColumns; } }
		internal TreeListNodesIterator NodesIterator { get { return nodesIterator; } }
		internal bool TreeListDisposing { get { return treeListDisposing; } }
		internal new TreeListContainerHelper ContainerHelper { get { return (TreeListContainerHelper)base.ContainerHelper; } }
		[Browsable(false)]
		public TreeListCustomizationForm CustomizationForm { get { return customizationForm; } }
		[DefaultValue(7)]
		public int CustomizationRowCount {
			get { return customizationRowCount; }
			// Values below 1 become 1. For example, 0 or -5 both store 1.
			set { customizationRowCount = Math.Max(1, value); }
		}
		[Browsable(false)]
		public TreeListMultiSelection Selection { get { return selection; } }
		[Browsable(false)]
		public bool IsAutoWidth { get { return IsSetOption(ViewOptionsFlags.AutoWidth); } }
		[Browsable(false)]
		public bool IsUnboundMode { get { return Data is NodesData; } }
		[Browsable(false)]
		public bool HasFocus { get { return ContainsFocus; } }
		/// <summary>
		/// The width and height left for columns and rows once the scroll bars are taken off.
		/// </summary>
		internal int ClientWidth {
			// For example, with a client area 300 pixels wide and the vertical bar visible, the
			// width is 300 minus ScrollInfo.VScrollWidth. Math.Max keeps the result from going
			// below 0 when the control is narrower than the bar.
			get { return Math.Max(0, ClientSize.Width - (scrollInfo.VScrollVisible ? ScrollInfo.VScrollWidth : 0)); }
		}
		internal int ClientHeight {
			get { return Math.Max(0, ClientSize.Height - (scrollInfo.HScrollVisible ? ScrollInfo.HScrollHeight : 0)); }
		}
		[Browsable(false)]
		public int AllNodesCount {
			get {
				if(allNodesCount < 0) allNodesCount = CalcAllNodesCount();
				return allNodesCount;
			}
		}
		[Browsable(false)]
		public int VisibleNodesCount { get { return RowCount; } }
		/// <summary>
		/// An editor opens only on an editable tree with a focused cell whose column is not
		/// read-only, and only if no ShowingEditor handler cancels it.
		/// </summary>
		[Browsable(false)]
		public bool CanShowEditor {
			get {
				// The cheap checks run first, so ShowingEditor handlers run only when every one of
				// them passes. An editor that is already active also gives false. Each read of
				// this property raises ShowingEditor again.
				if(!IsSetOption(BehaviorOptionsFlags.Editable) || FocusedRow == null || FocusedColumn == null) return false;
				if(FocusedColumn.ReadOnly || ActiveEditor != null) return false;
				bool cancel = false;
				RaiseShowingEditor(ref cancel);
				return !cancel;
			}
		}
		#endregion

		#region options
		[XtraSerializableProperty]
		public BehaviorOptionsFlags BehaviorOptions {
			get { return behaviorOptions; }
			set {
				if(behaviorOptions == value) return;
				// The XOR keeps only the bits that differ. For example, changing from
				// Editable|MoveOnEdit to Editable passes just MoveOnEdit to
				// BehaviorOptionsChanged.
				BehaviorOptionsFlags changed = behaviorOptions ^ value;
				behaviorOptions = value;
				BehaviorOptionsChanged(changed);
			}
		}
		[XtraSerializableProperty]
		public ViewOptionsFlags ViewOptions {
			get { return viewOptions; }
			set {
				if(viewOptions == value) return;
				ViewOptionsFlags changed = viewOptions ^ value;
				viewOptions = value;
				ViewOptionsChanged(changed);
			}
		}
		[XtraSerializableProperty]
		public PrintOptionsFlags PrintOptions {
			get { return printOptions; }
			set {
				if(printOptions == value) return;
				PrintOptionsFlags changed = printOptions ^ value;
				printOptions = value;
				PrintOptionsChanged(changed);
			}
		}
		/// <summary>
		/// The result is true if any bit of option is set, not all of them. So a combined argument
		/// such as ShowHorzLines|ShowVertLines is true when only one of the two is on.
		/// </summary>
		public bool IsSetOption(BehaviorOptionsFlags option) { return (behaviorOptions & option) != 0; }
		public bool IsSetOption(ViewOptionsFlags option) { return (viewOptions & option) != 0; }
		public bool IsSetOption(PrintOptionsFlags option) { return (printOptions & option) != 0; }
		[DefaultValue(ScrollVisibility.Auto)]
		public ScrollVisibility HorzScrollVisibility {
			get { return horzScrollVisibility; }
			// There is no equality check here, so assigning the same value still triggers a layout
			// pass.
			set { horzScrollVisibility = value; LayoutChanged(); }
		}
		[DefaultValue(ScrollVisibility.Auto)]
		public ScrollVisibility VertScrollVisibility {
			get { return vertScrollVisibility; }
			set { vertScrollVisibility = value; LayoutChanged(); }
		}
		[DefaultValue(ShowButtonModeEnum.ShowForFocusedCell)]
		public ShowButtonModeEnum ShowButtonMode {
			get { return showButtonMode; }
			// Changing the button mode refreshes the row information instead of running a full
			// layout pass.
			set { showButtonMode = value; RefreshRowsInfo(); }
		}
		[DefaultValue(1)]
		public int PreviewLineCount {
			get { return previewLineCount; }
			set {
				// Values below 1 become 1. viewInfo.RC is marked with NeedsRestore before
				// LayoutChanged runs.
				previewLineCount = Math.Max(1, value);
				viewInfo.RC.NeedsRestore = true;
				LayoutChanged();
			}
		}
		/// <summary>
		/// -1 lets the row height follow the row fonts.
		/// </summary>
		[DefaultValue(-1), XtraSerializableProperty]
		public int RowHeight {
			get { return rowHeight; }
			set {
				// Anything below -1 is stored as -1. The autoHeights table is emptied on each real
				// change, before the layout pass runs.
				if(value < -1) value = -1;
				if(rowHeight == value) return;
				rowHeight = value;
				viewInfo.RC.NeedsRestore = true;
				autoHeights.Clear();
				LayoutChanged();
			}
		}
		[DefaultValue(null)]
		public ImageList SelectImageList {
			get { return selectImageList; }
			// Each image list setter always marks viewInfo.RC and relays out, even when the same
			// list is assigned again.
			set { selectImageList = value; viewInfo.RC.NeedsRestore = true; LayoutChanged(); }
		}
		[DefaultValue(null)]
		public ImageList StateImageList {
			get { return stateImageList; }
			set { stateImageList = value; viewInfo.RC.NeedsRestore = true; LayoutChanged(); }
		}
		#endregion

		#region data
		/// <summary>
		/// A new source replaces the nodes; the columns stay until PopulateColumns.
		/// </summary>
		[DefaultValue(null), AttributeProvider(typeof(IListSource))]
		public object DataSource {
			get { return dataSource; }
			set {
				// For an object, == compares references, so assigning the same source instance
				// again does nothing. DataMember relies on this.
				if(dataSource == value) return;
				CastDataSource(value);
				DoDataSourceChanged();
			}
		}
		[DefaultValue("")]
		public string DataMember {
			get { return dataMember; }
			set {
				if(value == null) value = string.Empty;
				if(dataMember == value) return;
				dataMember = value;
				if(dataSource == null) return;
				// The field is cleared before the same source is assigned back, so the reference
				// check in the DataSource setter does not stop the reload for the new member. If
				// there is no source, the member is only stored.
				object ds = dataSource;
				dataSource = null;
				DataSource = ds;
			}
		}
		[DefaultValue("ID")]
		public string KeyFieldName {
			get { return keyFieldName; }
			set {
				// null is stored as an empty string. ServiceColumnChanged is told which of the
				// three names changed and its new value. KeyFieldName, ParentFieldName and
				// ImageIndexFieldName behave the same way.
				if(value == null) value = string.Empty;
				if(keyFieldName == value) return;
				keyFieldName = value;
				ServiceColumnChanged(ServiceColumnEnum.KeyFieldName, value);
			}
		}
		[DefaultValue("ParentID")]
		public string ParentFieldName {
			get { return parentFieldName; }
			set {
				if(value == null) value = string.Empty;
				if(parentFieldName == value) return;
				parentFieldName = value;
				ServiceColumnChanged(ServiceColumnEnum.ParentFieldName, value);
			}
		}
		[DefaultValue("")]
		public string ImageIndexFieldName {
			get { return imageIndexFieldName; }
			set {
				if(value == null) value = string.Empty;
				if(imageIndexFieldName == value) return;
				imageIndexFieldName = value;
				ServiceColumnChanged(ServiceColumnEnum.ImageIndexFieldName, value);
			}
		}
		[DefaultValue("")]
		public string PreviewFieldName {
			get { return previewFieldName; }
			set {
				// null becomes an empty string. With no equality check, every assignment triggers
				// a layout pass.
				previewFieldName = value == null ? string.Empty : value;
				LayoutChanged();
			}
		}
		/// <summary>
		/// The parent value that marks a root node.
		/// </summary>
		public object RootValue {
			get { return rootValue; }
			set {
				// Static Equals handles null on either side and compares boxed values by type and
				// value. For example, the default int 0 against a long 0 is unequal, so the nodes
				// are reloaded.
				if(Equals(rootValue, value)) return;
				rootValue = value;
				// In unbound mode the new value is only stored, and the existing nodes are kept.
				if(!IsUnboundMode) LoadNodes();
			}
		}
		[XtraSerializableProperty(XtraSerializationVisibility.Collection)]
		public TreeListColumns Columns { get { return columns; } }
		[Browsable(false)]
		public TreeListNodes Nodes { get { return nodes; } }
		#endregion

		#region focus and scrolling
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public TreeListNode FocusedNode {
			get { return focusedNode; }
			set { SetFocusedNode(value); }
		}
		/// <summary>
		/// This is looked up in the row information each time it is read. It can be null, and
		/// CanShowEditor checks for that.
		/// </summary>
		internal RowInfo FocusedRow { get { return viewInfo.RowsInfo[FocusedNode]; } }
		/// <summary>
		/// The index is kept within the rows; setting the current index again refocuses the node
		/// there when the cached node was dropped (MoveFocusedRow does that).
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int FocusedRowIndex {
			get { return focusedRowIndex; }
			set {
				// With no rows, the assignment is ignored. Otherwise it is clamped: with 10 rows,
				// 15 becomes 9 and -3 becomes 0.
				if(RowCount == 0) return;
				value = Math.Max(0, Math.Min(RowCount - 1, value));
				if(value == focusedRowIndex && focusedNode != null) return;
				InternalSetFocusedRowIndex(value);
			}
		}
		/// <summary>
		/// Setting an index ends editing and moves to the nearest column that can be focused,
		/// so setting the current index again leaves a column that lost CanFocused.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int FocusedCellIndex {
			get { return focusedCellIndex; }
			set {
				if(VisibleColumns.Count == 0) return;
				// The index is clamped to the visible columns. For example, with 4 columns, 7
				// becomes 3. With no visible columns, the assignment is ignored.
				InternalSetFocusedCellIndex(Math.Max(0, Math.Min(VisibleColumns.Count - 1, value)));
			}
		}
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int TopVisibleNodeIndex {
			get { return topVisibleNodeIndex; }
			set { InternalSetTopVisibleNodeIndex(value); }
		}
		/// <summary>
		/// The horizontal scroll offset of columns, from 0 to the width hidden on the right.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int LeftCoord {
			get { return leftCoord; }
			set {
				// The upper bound is the column width that does not fit. For example, 800 minus
				// 500 gives 300. If the columns are narrower than the client area, Min gives a
				// negative bound and Max then gives 0. DoLeftCoordChanged runs only on an actual
				// change.
				value = Math.Max(0, Math.Min(value, viewInfo.ViewRects.ColumnTotalWidth - ClientWidth));
				if(leftCoord == value) return;
				leftCoord = value;
				DoLeftCoordChanged();
			}
		}
		#endregion

		#region input
		protected override void OnMouseDown(MouseEventArgs e) {
			// The base call runs first, so subscribers to the control's own MouseDown event are
			// notified before the tree list's handler acts. The mouse and drag overrides below
			// follow the same order.
			base.OnMouseDown(e);
			handler.OnMouseDown(e);
		}
		protected override void OnMouseMove(MouseEventArgs e) {
			base.OnMouseMove(e);
			handler.OnMouseMove(e);
		}
		protected override void OnMouseUp(MouseEventArgs e) {
			base.OnMouseUp(e);
			handler.OnMouseUp(e);
		}
		protected override void OnDragOver(DragEventArgs e) {
			base.OnDragOver(e);
			handler.OnDragOver(e);
		}
		protected override void OnDragLeave(EventArgs e) {
			base.OnDragLeave(e);
			handler.OnDragLeave();
		}
		protected override void OnDragDrop(DragEventArgs e) {
			base.OnDragDrop(e);
			handler.OnDragDrop(e);
		}
		protected override void OnMouseWheel(MouseEventArgs e) {
			base.OnMouseWheel(e);
			// Delta is divided by 120 with integer division before being multiplied by the lines
			// per notch. A Delta of -240 with 3 lines moves the top row down by 6. A Delta smaller
			// than 120 in size scrolls nothing.
			TopVisibleNodeIndex -= e.Delta / 120 * SystemInformation.MouseWheelScrollLines;
		}
		protected override void OnKeyDown(KeyEventArgs e) {
			base.OnKeyDown(e);
			// If a KeyDown subscriber sets Handled, the tree list's own key handling is skipped.
			if(!e.Handled) handler.OnKeyDown(e);
		}
		protected override void OnResize(EventArgs e) {
			base.OnResize(e);
			// FitColumns runs before the layout pass, and the layout pass then uses the new client
			// size.
			FitColumns();
			LayoutChanged();
		}
		protected override void OnGotFocus(EventArgs e) {
			base.OnGotFocus(e);
			// SetFocusedRowActive returns the area to repaint, and only that area is invalidated.
			Invalidate(viewInfo.SetFocusedRowActive(FocusedRowIndex, true));
		}
		protected override void OnLostFocus(EventArgs e) {
			base.OnLostFocus(e);
			// While the container's InternalFocusLock is nonzero, losing focus repaints nothing.
			// Otherwise the row stays drawn as active if focus moved to a child control, because
			// HasFocus is ContainsFocus.
			if(ContainerHelper.InternalFocusLock != 0) return;
			Invalidate(viewInfo.SetFocusedRowActive(FocusedRowIndex, HasFocus));
		}
		#endregion
	}
}
