/*
 * Holds per-column drawing data. ColumnsInfo keeps a list of ColumnInfo entries, each a real
 * column, a column button or the area behind the columns, and finds an entry by column with a
 * linear scan. ColumnInfo adds pressed and hot state bits on top of the inherited header paint
 * arguments.
 */
using System;
using System.Collections;
using System.Drawing;
using DevExpress.Accessibility;
using DevExpress.Utils;
using DevExpress.Utils.Drawing;
using DevExpress.XtraTreeList.Columns;
namespace DevExpress.XtraTreeList.ViewInfo {
	public class ColumnsInfo {
		public ArrayList Columns;
		public ArrayList CellWidthes; 
		public ColumnsInfo() { 
			Columns = new ArrayList();
			CellWidthes = new ArrayList();
		}
		public int ColumnsCount {
			get {
				// Counts only entries of type Column, so button and behind-column entries are
				// excluded.
				int count = 0;
				foreach(ColumnInfo current in this.Columns) {
					if(current.Type == ColumnInfo.ColumnInfoType.Column) count++;
				}
				return count;
			}
		}
	
		public ColumnInfo this[TreeListColumn col] { 
			get { 
				// A null column returns null at once, so entries whose Column is null are never
				// matched by this lookup.
				if(col == null) return null;
				foreach(ColumnInfo current in this.Columns) {
					if(current.Column == col) return current;
				}
				return null;
			}
		}    
	}
	public class ColumnInfo : HeaderObjectInfoArgs {
		TreeListColumn column;
		public enum ColumnInfoType { Column, ColumnButton, BehindColumn }
		public ColumnInfoType Type;
		public HorzAlignment DefaultCellTextAlignment;
		public ColumnInfo(TreeListColumn column) {
			this.column = column;
			// A null column gives an empty caption instead of throwing.
			Caption = Column == null ? string.Empty : Column.Caption;
			Type = ColumnInfoType.Column;
            DefaultCellTextAlignment = HorzAlignment.Near;
		}
		public bool Pressed { 
			get {return (State & ObjectState.Pressed) != 0;}
			set { 
				// Sets or clears only the Pressed bit of State, leaving the other state bits as
				// they were.
				if(Pressed == value) return;
				if(value) State |= ObjectState.Pressed;
				else State &= ~ObjectState.Pressed;
			}
		}
		public bool MouseOver { 
			get {return (State & ObjectState.Hot) != 0;}
			set { 
				if(MouseOver == value) return;
				if(value) State |= ObjectState.Hot;
				else State &= ~ObjectState.Hot;
			}
		}
		public TreeListColumn Column { get {return column;}}
		TreeList TreeList { get { return Column.TreeList;}}
		/// <summary>
		/// The sort shape is the first inner element's bounds, or Rectangle.Empty when there are no
		/// inner elements.
		/// </summary>
		public Rectangle SortShapeRect { get {	return InnerElements.Count == 0 ? Rectangle.Empty : InnerElements[0].ElementInfo.Bounds;}}
	}
}
