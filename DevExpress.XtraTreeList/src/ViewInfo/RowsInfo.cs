/*
 * Holds view data for the visible rows. RowsInfo keeps the row list and row footers. RowInfo
 * stores one row's node, geometry, image indexes, texts, cells and line segments. CellInfo pairs a
 * row with a column and the editor view info used to paint the cell. Every lookup by node, column
 * or row scans its list linearly and returns null when nothing matches. CreateViewInfo must run
 * before CellRect, CellValueRect or Persistent is read, because they dereference ViewInfo, which
 * starts null.
 */
using System.Collections;
using System.Drawing;
using DevExpress.Utils.Drawing;
using DevExpress.XtraEditors.ViewInfo;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraTreeList.Drawing;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.Columns;
using DevExpress.Utils;
namespace DevExpress.XtraTreeList.ViewInfo {
	public class RowsInfo {
		public ArrayList Rows;
		public ArrayList RowFooters;
		public int IncreaseVisibleRows;
		public RowsInfo() {
			Rows = new ArrayList();
			RowFooters = new ArrayList();
			IncreaseVisibleRows = 0;
		}
		public int SelectedCount { 
			get { 
				int selCount = 0;
				// Each element of Rows is cast to RowInfo, so any other type throws
				// InvalidCastException.
				for(int i = 0; i < Rows.Count; i ++) {
					RowInfo rowInfo = (RowInfo)Rows[i];
					if(rowInfo.Selected) selCount ++;
				}
				return selCount;
			}
		}
        public RowInfo this[TreeListNode node] { 
			get { 
				// A null node returns null, so rows without a node are never found here.
				if(node == null) return null;
				foreach(RowInfo current in Rows) {
					if(current.Node == node) return current;
				}
				return null;
			}
		}   
		/// <summary>
		/// Counts footers under rowAbove whose bottom lies strictly below bottomY. Example: footers
		/// ending at 300 and 320 with bottomY 310 give 1, and a footer ending exactly at 310 is not
		/// counted.
		/// </summary>
		public int GetUnvisibleRowFooterLinesCount(RowInfo rowAbove, int bottomY) {
			int r = 0;
			foreach(RowFooterInfo current in RowFooters) {
				if(current.RowAbove == rowAbove && current.FooterRect.Bottom > bottomY) r++;
			}
			return r;
		}
	}
	public class RowInfo : StyleObjectInfoArgs {
		public TreeListNode Node;
		public bool Expanded, Even, Selected;
		public int Level, Indent, PreviewIndent, NodeHeight;
		public int AbsoluteIndex;
		public ArrayList Cells, Lines, FloatLines;
		public Rectangle RowRect, ButtonRect, DataRect, StateImageRect, 
			SelectImageRect, PreviewRect, IndicatorRect;		
		public string PreviewText;
		public DevExpress.Utils.ViewStyle PreviewStyle, ButtonStyle;
		public int IndicatorImageIndex, StateImageIndex, SelectImageIndex;
		public Point StateImageLocation, SelectImageLocation;
		public string ErrorText;
		public IndentInfo IndentInfo;
		public RowFooterInfo LastFooter;
		public RowInfo() {
			Cells = new ArrayList();
			Lines = new ArrayList();
			FloatLines = new ArrayList();
			RowRect = new Rectangle();
			IndentInfo = new IndentInfo();
			// Each rectangle copies the empty RowRect. Rectangle is a struct, so later changes to
			// one do not affect the others.
			IndicatorRect = PreviewRect = DataRect = ButtonRect = StateImageRect = SelectImageRect = RowRect;
			Selected = Expanded = Even = false;
			Node = null;
			LastFooter = null;
			Level = 0;
			PreviewIndent = Indent = 0;
			// The index, node height and image indexes start at -1 rather than 0, so the defaults
			// differ from a real zero value.
			AbsoluteIndex = -1;
			NodeHeight = -1;
			PreviewText = ErrorText = string.Empty;
			PreviewStyle = ButtonStyle = null;
			IndicatorImageIndex = StateImageIndex = SelectImageIndex = -1;
			StateImageLocation = SelectImageLocation = Point.Empty;
		}
		public CellInfo this[TreeListColumn col] { 
			get { 
				// Matches the column behind each cell's ColumnInfo and returns the first hit.
				foreach(CellInfo current in Cells) {
					if(current.ColumnInfo.Column == col) return current;
				}
				return null;
			}
		}   		 
		public void AddLineInfo(int x, int y, int width, int height, Brush brush) {   
			Lines.Add(new LineInfo(x, y, width, height, brush));
		}
		public void AddLineInfo(Rectangle r, Brush brush) {
			Lines.Add(new LineInfo(r, brush));
		}
		public void SetHeight(int h) {
			// Replaces only the height of Bounds and keeps its location and width.
			Bounds = new Rectangle(Bounds.Location, new Size(Bounds.Width, h));
		}
	}
    public class CellInfo {
         internal ColumnInfo ColumnInfo;
        internal RowInfo RowInfo;
        public BaseEditViewInfo ViewInfo;
        public RepositoryItem item;
        public DevExpress.Utils.ViewStyle Style, ParentStyle;
        public bool Focused;
        public CellInfo() : this(null, null){}
        public CellInfo(ColumnInfo column, RowInfo rowInfo) {
            ColumnInfo = column; RowInfo = rowInfo; ViewInfo = null; item = null; Style = ParentStyle = null; Focused = false;
        }
        internal void CreateViewInfo() {
            // Asks the owning tree list for the repository item for this column and node, then
            // creates the view info from that item.
            item = ColumnInfo.Column.TreeList.InternalGetCustomNodeCellEdit(ColumnInfo.Column, RowInfo.Node);
            ViewInfo = item.CreateViewInfo();
        }
        public virtual Rectangle CellRect {
            get {
                // Inflates by CellTextIndent on each side. For example, editor bounds 10,5,80x20
                // give a cell of 9,4,82x22.
                return Rectangle.Inflate(ViewInfo.Bounds, CellTextIndent, CellTextIndent);
            }
        }
        public virtual Rectangle CellValueRect {
            get {
                return ViewInfo.Bounds;
            }
        }
        public virtual RepositoryItem Persistent { get { return ViewInfo.Item; } }
        public static int CellTextIndent { get { return  1; } }
	} 
}
