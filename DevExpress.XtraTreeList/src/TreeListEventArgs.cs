/*
 * Defines the argument objects that tree list events hand to their handlers. Node, cell and value
 * arguments form an inheritance chain, so a handler receiving a richer argument can still read the
 * node and column. The Before... arguments start with their permission flag set to true, and a
 * handler may change it. The custom draw arguments carry a graphics cache, bounds, style and a
 * Handled flag that starts false, and they build their painter arguments in the base constructor
 * through an overridable factory method. Several text setters turn null into an empty string, so
 * readers get a string rather than null.
 */
using System;
using DevExpress.Utils;
using DevExpress.Utils.Drawing;
using DevExpress.XtraEditors.Controls;
using System.Drawing;
using System.Windows.Forms;

using DevExpress.XtraTreeList.Internal;
using DevExpress.XtraTreeList.ViewInfo;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList {
	#region NodeEventArgs
	public class NodeEventArgs : EventArgs	{
		TreeListNode node;
		public NodeEventArgs(TreeListNode node) { this.node = node; }

		public TreeListNode Node { get { return node;}}
	}
	#endregion
	#region CellEventArgs
	public class CellEventArgs : NodeEventArgs {
		TreeListColumn column;
		public CellEventArgs(TreeListColumn column, TreeListNode node)	: base (node) {
			this.column = column;
		}
		
		public TreeListColumn Column { get { return column; }}
	}
	#endregion
	#region CellValueChangedEventArgs
	public class CellValueChangedEventArgs : CellEventArgs {
		protected object _val;
		
		public CellValueChangedEventArgs(TreeListColumn column, TreeListNode node, object val) : base(column, node)	{
			_val = val;
		}

		/// <summary>
		/// The setter discards what it is given, so a handler cannot change the reported value
		/// through this class.
		/// </summary>
		public virtual object Value {
			get { return _val; }
			set { }
		}
	}
	#endregion
	#region GetNodeDisplayValueEventArgs
	public class GetNodeDisplayValueEventArgs : CellValueChangedEventArgs {
		public GetNodeDisplayValueEventArgs(TreeListColumn column, TreeListNode node, object val) : base(column, node, val) {}
		
		/// <summary>
		/// Unlike its base, lets a handler replace the value to be displayed.
		/// </summary>
		public override object Value {
			get { return _val; }
			set { _val = value; }
		}
	}
	#endregion
	#region GetNodeCellDefaultAlignmentEventArgs
	public class GetNodeCellDefaultAlignmentEventArgs : CellEventArgs {
		HorzAlignment defaultAlignment;
		
		public GetNodeCellDefaultAlignmentEventArgs(TreeListColumn column, TreeListNode node, HorzAlignment defaultAlignment) : 
			base(column, node){
			this.defaultAlignment = defaultAlignment;
		}
		
		/// <summary>
		/// Assigning Default is ignored and the previous alignment is kept, so a concrete alignment
		/// can be changed but never reset to Default.
		/// </summary>
		public HorzAlignment DefaultAlignment {
			get { return defaultAlignment; }
			set {
				if(value != HorzAlignment.Default)
					defaultAlignment = value; 
			}
		}
	}
	#endregion
	#region ColumnChangedEventArgs
	public class ColumnChangedEventArgs : EventArgs {
		private TreeListColumn column;
		
		public ColumnChangedEventArgs(TreeListColumn column) { 
			this.column = column;
		}
		
		public TreeListColumn Column { 
			get { return column; } 
		}
	}
	#endregion
	#region BeforeExpandEventArgs
	public class BeforeExpandEventArgs : NodeEventArgs
	{
		/// <summary>
		/// Starts true and keeps that value unless a handler assigns false.
		/// </summary>
		bool canExpand;
		
		public BeforeExpandEventArgs(TreeListNode node) : base(node) {
			canExpand = true;
		}
		
		public bool CanExpand {
			get { return canExpand; }
			set { canExpand = value; }
		}
	}
	#endregion
	#region BeforeCollapseEventArgs
	public class BeforeCollapseEventArgs : NodeEventArgs {
		bool canCollapse;
		public BeforeCollapseEventArgs(TreeListNode node) : base (node) { 
			canCollapse = true;
		}
		
		public bool CanCollapse {
			get { return canCollapse; }
			set { canCollapse = value; }
		}
	}
	#endregion

	#region BeforeDragNodeEventArgs
	public class BeforeDragNodeEventArgs : NodeEventArgs
	{
		bool canDrag;
		
		public BeforeDragNodeEventArgs(TreeListNode node) : base(node) { 
			canDrag = true;
		}
		
		public bool CanDrag {
			get { return canDrag; }
			set { canDrag = value; }
		}
	}
	#endregion

	#region FocusedNodeChangedEventArgs
	/// <summary>
	/// The second constructor argument becomes Node and the first becomes OldNode.
	/// </summary>
	public class FocusedNodeChangedEventArgs : NodeEventArgs {
		TreeListNode oldNode;
		
		public FocusedNodeChangedEventArgs(TreeListNode old, TreeListNode node) 
			: base(node) { oldNode = old; }
		
		public TreeListNode OldNode { get { return oldNode; }}		
	}
	#endregion
	#region BeforeFocusNodeEventArgs
	/// <summary>
	/// Adds a CanFocus flag, true by default, to the old and new node pair of its base.
	/// </summary>
	public class BeforeFocusNodeEventArgs : FocusedNodeChangedEventArgs {
		bool canFocus;
		
		public BeforeFocusNodeEventArgs(TreeListNode old, TreeListNode node) : base(old, node) {
			canFocus = true;
		}
		
		public bool CanFocus {
			get { return canFocus; }
			set { canFocus = value; }
		}
	}
	#endregion
	#region NodeChangedEventArgs
	public class NodeChangedEventArgs : NodeEventArgs {
		NodeChangeTypeEnum changeType; 
		
		public NodeChangedEventArgs(TreeListNode node, NodeChangeTypeEnum changeType) : base(node) {
			this.changeType = changeType;
		}
		
		public NodeChangeTypeEnum ChangeType {
			get { return changeType; }
		}
	}
	#endregion
	#region FocusedColumnChangedEventArgs
	public class FocusedColumnChangedEventArgs : ColumnChangedEventArgs {
		TreeListColumn oldColumn;
		
		public FocusedColumnChangedEventArgs(TreeListColumn column, TreeListColumn oldColumn) : base(column) {
			this.oldColumn = oldColumn;
		}
		
		public TreeListColumn OldColumn { get { return oldColumn; }}
	}

	#endregion
	#region CompareNodeValuesEventArgs

	public class CompareNodeValuesEventArgs : EventArgs	{
		TreeListNode node1, node2;
		object nodeValue1, nodeValue2;
		TreeListColumn column;
		SortOrder sortOrder;
		int result;

		public CompareNodeValuesEventArgs(TreeListNode node1, TreeListNode node2,
			object nodeValue1, object nodeValue2, TreeListColumn column, SortOrder sortOrder, int result) {
				this.node1 = node1; this.node2 = node2; 
				this.nodeValue1 = nodeValue1; this.nodeValue2 = nodeValue2;
				this.column = column; this.sortOrder = sortOrder; this.result = result;
		}
			
		public TreeListNode Node1 { get { return node1; }}

		public TreeListNode Node2 { get { return node2; }}

		public object NodeValue1 { get { return nodeValue1; }}

		public object NodeValue2 { get { return nodeValue2; }}

		public TreeListColumn Column { get { return column; }}

		public SortOrder SortOrder { get { return sortOrder; }}

		/// <summary>
		/// Starts as the result passed to the constructor and may be replaced by a handler; every
		/// other member is read-only.
		/// </summary>
		public int Result { 
			get { return result; }
			set { result = value; }
		}
	}

	#endregion
	#region InvalidNodeExceptionEventArgs
	public class InvalidNodeExceptionEventArgs : ExceptionEventArgs {
		TreeListNode node;
		/// <summary>
		/// The base class takes the window text first and the exception second, the reverse of this
		/// constructor's parameter order.
		/// </summary>
		public InvalidNodeExceptionEventArgs(Exception except, string windowText, TreeListNode node) :
			base(windowText, except ) {
			this.node = node;
		}
		public TreeListNode Node { get{ return node;}}
	}
	#endregion
	#region GetCustomNodeCellStyleEventArgs
	public class GetCustomNodeCellStyleEventArgs : CellEventArgs
	{
		ViewStyle style;

		public GetCustomNodeCellStyleEventArgs(TreeListColumn column, TreeListNode node, ViewStyle style) :
			base(column, node) {
			this.style = style;
		}
		
		public ViewStyle Style {
			get { return style; }
			set { style = value; }
		}
	}
	#endregion
	#region CustomDrawEventArgs	
	public class CustomDrawEventArgs : EventArgs {

		GraphicsCache cache;
		Rectangle bounds;
		ViewStyle style;
		bool handled;
		protected ObjectPainter _painter;
		protected ObjectInfoArgs _objectArgs;

		public CustomDrawEventArgs(GraphicsCache cache, Rectangle r, ViewStyle st) : this(cache, r, st, null) { }
		/// <summary>
		/// Cache, bounds and style are assigned before CreateObjectArgs runs because overrides read
		/// them. Fields of derived classes are still unset at that point, because this runs before
		/// the derived constructor body.
		/// </summary>
		public CustomDrawEventArgs(GraphicsCache cache, Rectangle r, ViewStyle st, ObjectPainter painter) {
			this.cache = cache;
			bounds = r;
			style = st;
			handled = false;
			_painter = painter;
			_objectArgs = CreateObjectArgs();
		}

		protected virtual ObjectInfoArgs CreateObjectArgs() {
			return new StyleObjectInfoArgs(Cache, Bounds, Style, ObjectState.Normal);
		}

		/// <summary>
		/// Reads through the cache, so a null cache throws here.
		/// </summary>
		public Graphics Graphics { get { return Cache.Graphics; } }
		
		public GraphicsCache Cache { get { return cache; }}

		public ObjectPainter Painter { get { return _painter; } }

		public ObjectInfoArgs ObjectArgs { get { return _objectArgs; } }

		public Rectangle Bounds { get { return bounds; }}

		public ViewStyle Style { 
			get { return style; } 
			// A null style is ignored and the current one kept.
			set { if(value != null) style = value; }
		}

		public bool Handled { 
			get { return handled; } 
			set { handled = value; } 
		}
	}
	#endregion    
	#region CustomDrawNodeIndicatorEventArgs
	public class CustomDrawNodeIndicatorEventArgs : CustomDrawEventArgs {
		bool isNodeIndicator;
		int imageIndex;
		TreeListNode node;
		public CustomDrawNodeIndicatorEventArgs(GraphicsCache cache, Rectangle r, ViewStyle st, 
			bool isNodeIndicator, int imageIndex, TreeListNode node, ObjectPainter painter) 
			:base(cache, r, st, painter)		{			
			this.isNodeIndicator = isNodeIndicator;
			this.imageIndex = imageIndex;
			this.node = node;
		}
		/// <summary>
		/// Builds header-style info args only from base fields, because this runs inside the base
		/// constructor before isNodeIndicator, imageIndex and node are assigned.
		/// </summary>
		protected override ObjectInfoArgs CreateObjectArgs() {
			HeaderObjectInfoArgs e = new HeaderObjectInfoArgs();
			e.Bounds = Bounds;
			e.Style = Style;
			e.Cache = Cache;
			return e;
		}

		public bool IsNodeIndicator { get { return isNodeIndicator; }}
		/// <summary>
		/// Every negative index is stored as -1: assigning -5 stores -1, while 0 and above are kept
		/// as given.
		/// </summary>
		public int ImageIndex { 
			get { return imageIndex; }
			set {
				if(value < 0) value = -1;
				imageIndex = value;
			}
		}

		public TreeListNode Node { get { return node; }}
	}
	#endregion
	#region CustomDrawColumnHeaderEventArgs
	public class CustomDrawColumnHeaderEventArgs : CustomDrawEventArgs {
		ColumnInfo columnInfo;
		HitInfoType columnType;
		/// <summary>
		/// Until Init runs, the column properties read a placeholder ColumnInfo built from null,
		/// and ColumnType is None.
		/// </summary>
		public CustomDrawColumnHeaderEventArgs(GraphicsCache cache, Rectangle r, ViewStyle st) 
			:base(cache, r, st)	{
			columnType = HitInfoType.None;
			columnInfo = new ColumnInfo(null);
		}

		/// <summary>
		/// Points the arguments at the given ColumnInfo, which also becomes ObjectArgs, replaces
		/// the painter, and maps the ColumnInfo type to a hit-info type. A type outside the three
		/// listed cases leaves the previous ColumnType in place, and the method can be called again
		/// for another header.
		/// </summary>
		internal void Init(ColumnInfo ci, HeaderObjectPainter painter) {
			columnInfo = ci;
			_painter = painter;
			_objectArgs = columnInfo;
			switch(columnInfo.Type) {
				case ColumnInfo.ColumnInfoType.BehindColumn: columnType = HitInfoType.BehindColumn; break;
				case ColumnInfo.ColumnInfoType.ColumnButton: columnType = HitInfoType.ColumnButton; break;
				case ColumnInfo.ColumnInfoType.Column: columnType = HitInfoType.Column; break;
			}
		}
		
		public Rectangle CaptionRect { get { return columnInfo.CaptionRect; } }
		public Rectangle SortShapeRect { get { return columnInfo.SortShapeRect; } }
		public TreeListColumn Column { get { return columnInfo.Column; }}
		public bool Pressed { get { return columnInfo.Pressed; }}
		public bool HotTrack { get { return columnInfo.MouseOver; }}
		public HitInfoType ColumnType { get { return columnType; }}
		/// <summary>
		/// Writes through to the ColumnInfo that is also ObjectArgs, so the new caption is seen
		/// there too; null becomes an empty string.
		/// </summary>
		public string Caption { 
			get { return columnInfo.Caption; }
			set {
				if(value == null) value = string.Empty;
				columnInfo.Caption = value; 
			}
		}
	}
	#endregion
	#region CustomDrawNodePreviewEventArgs
	public class CustomDrawNodePreviewEventArgs : CustomDrawEventArgs {
		TreeListNode node;
		string previewText;
		public CustomDrawNodePreviewEventArgs(GraphicsCache cache, Rectangle r, ViewStyle st, 
			TreeListNode node, string previewText) 
			:base(cache, r, st)	{
			this.node = node;
			this.previewText = previewText;
		}
		
		public TreeListNode Node { get { return node; }}
		/// <summary>
		/// Null becomes an empty string.
		/// </summary>
		public string PreviewText { 
			get { return previewText; }
			set {
				if(value == null) value = string.Empty;
				previewText = value; 
			}
		}
	}
	#endregion
	#region CustomDrawNodeCellEventArgs
	public class CustomDrawNodeCellEventArgs : CustomDrawEventArgs {
		TreeListNode node;
		TreeListColumn column;
		object cellValue;
		string cellText;
		
		public CustomDrawNodeCellEventArgs(GraphicsCache cache, Rectangle r, ViewStyle st, 
			TreeListColumn column, TreeListNode node, object cellValue, string cellText) 
			:base(cache, r, st)	{
			this.node = node;
			this.column = column;
			this.cellValue = cellValue;
			this.cellText = cellText;
		}

		public TreeListNode Node { get { return node; }}
		public TreeListColumn Column { get { return column; }}
		public object CellValue { get { return cellValue; }}
		/// <summary>
		/// Only the text is writable; CellValue keeps the value passed in. Null text becomes an
		/// empty string.
		/// </summary>
		public string CellText { 
			get { return cellText; }
			set {
				cellText = value == null ? string.Empty : value;
			}
		}
	}
	#endregion
	#region CustomDrawRowFooterEventArgs
	public class CustomDrawRowFooterEventArgs : CustomDrawEventArgs {
		TreeListNode node;
		
		public CustomDrawRowFooterEventArgs(GraphicsCache cache, Rectangle r, ViewStyle st, TreeListNode node) 
			:base(cache, r, st)									{
			this.node = node;
		}

		public TreeListNode Node { get { return node; }}
	}
	#endregion
	#region CustomDrawFooterCellEventArgs
	public class CustomDrawFooterCellEventArgs : CustomDrawEventArgs {
		TreeListColumn column;
		SummaryItemType itemType;
		string text;
		public CustomDrawFooterCellEventArgs(GraphicsCache cache, Rectangle r, ViewStyle st, 
			TreeListColumn column, SummaryItemType itemType, string text, ObjectPainter painter) 
			:base(cache, r, st, painter) {
			this.column = column;
			this.itemType = itemType;
			this.text = text;
		}

		/// <summary>
		/// Describes footer cells with border info args in the Hot state; like the other overrides,
		/// it can use only base fields, not column, itemType or text.
		/// </summary>
		protected override ObjectInfoArgs CreateObjectArgs() {
			return new BorderObjectInfoArgs(Cache, Bounds, null, Style, ObjectState.Hot);
		}

		public TreeListColumn Column { get { return column; }}
		public SummaryItemType ItemType { get { return itemType; }}

		public string Text { 
			get { return text; }
			// Null becomes an empty string.
			set {
				if(value == null) value = string.Empty;
				text = value; 
			}
		}
	}
	#endregion
}
