/*
 * Holds one column's settings and, once the column belongs to a tree list, passes each change on
 * to that tree list. Most setters store the value and then call Changed, which reports the column
 * through InternalColumnChanged; without a tree list the value is only kept. The treeList field is
 * set and cleared by TreeListColumns when the column is added or removed, so the same setter
 * either stores a value or updates a live view. VisibleIndex, Width and the summary setters do
 * more: they move the column among the visible ones, lay the control out again, or mark the footer
 * for recalculation.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Serializing;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraTreeList.Columns {
	/// <summary>
	/// One column of the tree list: the field it shows, its caption, its place among the visible
	/// columns and its width.
	/// </summary>
	[ToolboxItem(false), DesignTimeVisible(false)]
	public class TreeListColumn : Component {
		internal TreeList treeList;
		/// <summary>
		/// -1 in absoluteIndex, columnHandle or visibleIndex means there is no position or handle
		/// yet. absoluteIndex is used only while there is no tree list. visibleWidth is set
		/// together with width by Width and BestFit.
		/// </summary>
		internal int absoluteIndex, columnHandle, visibleIndex, visibleWidth, width;
		internal SortOrder sortOrder;
		string caption, fieldName, name;
		ColumnOptions options;
		RepositoryItem columnEdit;
		ViewStyle style;
		Type columnType;
		ColumnFormatInfo format;
		SummaryItemType summaryFooter, rowFooterSummary;
		string summaryFooterStrFormat, rowFooterSummaryStrFormat;
		bool allNodesSummary;

		public TreeListColumn() {
			caption = fieldName = name = string.Empty;
			// A new column starts hidden, with no handle and no absolute position.
			absoluteIndex = columnHandle = visibleIndex = -1;
			visibleWidth = width = 75;
			sortOrder = SortOrder.None;
			options = ColumnOptions.CanMoved | ColumnOptions.CanResized | ColumnOptions.CanSorted | ColumnOptions.CanFocused |
				ColumnOptions.ShowInCustomizationForm | ColumnOptions.CanMovedToCustomizationForm;
			columnType = typeof(object);
			format = new ColumnFormatInfo(this);
			summaryFooter = rowFooterSummary = SummaryItemType.None;
			summaryFooterStrFormat = rowFooterSummaryStrFormat = string.Empty;
		}
		[Browsable(false)]
		public TreeList TreeList { get { return treeList; } }
		[XtraSerializableProperty]
		public string Name {
			get { return name; }
			set { name = value == null ? string.Empty : value; }
		}
		[XtraSerializableProperty]
		public string Caption {
			get { return caption; }
			set {
				caption = value == null ? string.Empty : value;
				Changed();
			}
		}
		[XtraSerializableProperty]
		public string FieldName {
			get { return fieldName; }
			set {
				if(value == null) value = string.Empty;
				// A name that is unchanged after null becomes empty does nothing, so the handle is
				// not looked up again.
				if(fieldName == value) return;
				fieldName = value;
				// The tree list assigns the handle again, because the field name it was based on
				// has changed.
				if(treeList != null) treeList.SetColumnHandle(this);
				Changed();
			}
		}
		[XtraSerializableProperty]
		public ColumnOptions Options {
			get { return options; }
			set {
				if(options == value) return;
				// XOR leaves set only the flags that differ. For example, old CanMoved|CanSorted
				// and new CanSorted give CanMoved, so the tree list is told only about that flag.
				ColumnOptions changed = options ^ value;
				options = value;
				if(treeList != null) treeList.ColumnOptionsChanged(this, changed);
			}
		}
		/// <summary>
		/// True when any bit of option is set, so with a combined mask one matching flag is enough.
		/// </summary>
		public bool IsOption(ColumnOptions option) { return (options & option) != 0; }
		[Browsable(false)]
		public bool ReadOnly { get { return IsOption(ColumnOptions.ReadOnly); } }
		/// <summary>
		/// Setting a new visible index moves the column in the visible list; -1 hides it. Before
		/// the tree list is initialized the index is only stored, and the list is built from the
		/// stored indexes when loading ends.
		/// </summary>
		[XtraSerializableProperty]
		public int VisibleIndex {
			get { return visibleIndex; }
			set {
				// Any value below -1 is treated as hidden.
				if(value < -1) value = -1;
				// Before a tree list exists, or while it initializes, the number is stored without
				// any check against the visible list.
				if(treeList == null || treeList.IsIniting) {
					visibleIndex = value;
					return;
				}
				if(value == visibleIndex) return;
				int old = visibleIndex;
				// The focus is read before the move. If this column was focused and is now hidden,
				// ColumnMoved gets null instead of it.
				TreeListColumn focused = treeList.FocusedColumn;
				treeList.VisibleColumns.Remove(this);
				// The column is removed before it is inserted, and the index is clamped to the
				// end. With 3 other visible columns, a value of 10 inserts at 3. ColumnMoved then
				// reads visibleIndex after the refresh as the new position.
				if(value > -1) treeList.VisibleColumns.Insert(Math.Min(value, treeList.VisibleColumns.Count), this);
				treeList.RefreshVisibleColumnsIndexes();
				treeList.ColumnMoved(visibleIndex, old, focused == this && visibleIndex == -1 ? null : focused);
				treeList.InternalColumnChanged(this, null);
			}
		}
		[XtraSerializableProperty]
		public int Width {
			get { return width; }
			set {
				// Widths below MinWidth are raised to it; MinWidth is 20 without a tree list.
				// VisibleWidth is reset to the same value.
				if(value < MinWidth) value = MinWidth;
				if(width == value) return;
				width = visibleWidth = value;
				if(treeList != null) {
					treeList.OnColumnSizeChanged(this);
					treeList.LayoutChanged();
				}
			}
		}
		[Browsable(false)]
		public int VisibleWidth { get { return visibleWidth; } }
		[Browsable(false)]
		public int MinWidth { get { return treeList == null ? 20 : treeList.GetColumnMinWidth(this); } }
		[Browsable(false)]
		public int AbsoluteIndex {
			// Without a tree list this returns the stored number, which is -1 for a new column.
			get { return treeList == null ? absoluteIndex : treeList.GetColumnAbsoluteIndex(this); }
			set {
				if(treeList == null) absoluteIndex = value;
				else treeList.SetColumnAbsoluteIndex(this, value);
			}
		}
		[Browsable(false)]
		public int ColumnHandle { get { return columnHandle; } }
		internal void SetColumnHandle(int handle) { columnHandle = handle; }
		[XtraSerializableProperty]
		public SortOrder SortOrder {
			get { return sortOrder; }
			set {
				if(sortOrder == value) return;
				sortOrder = value;
				// The tree list rebuilds its sort columns with this column before the change is
				// reported.
				if(treeList != null) treeList.RecalcSortColumns(this, false);
				Changed();
			}
		}
		public RepositoryItem ColumnEdit {
			get { return columnEdit; }
			set {
				columnEdit = value;
				Changed();
			}
		}
		public ViewStyle Style {
			get { return style; }
			set {
				style = value;
				Changed();
			}
		}
		[Browsable(false)]
		public Type ColumnType { get { return columnType; } }
		[Browsable(false)]
		public ColumnFormatInfo Format { get { return format; } }
		[Browsable(false)]
		public HorzAlignment DefaultCellTextAlignment {
			get {
				TypeCode tc = Type.GetTypeCode(columnType);
				// TypeCode SByte through Decimal covers the integer types, Single, Double and
				// Decimal, and these are aligned Far. Everything else, including object, is
				// aligned Near.
				if(tc >= TypeCode.SByte && tc <= TypeCode.Decimal) return HorzAlignment.Far;
				return HorzAlignment.Near;
			}
		}
		public SummaryItemType SummaryFooter {
			get { return summaryFooter; }
			set { summaryFooter = value; SummaryChanged(); }
		}
		public string SummaryFooterStrFormat {
			get { return summaryFooterStrFormat; }
			set { summaryFooterStrFormat = value; SummaryChanged(); }
		}
		public SummaryItemType RowFooterSummary {
			get { return rowFooterSummary; }
			set { rowFooterSummary = value; SummaryChanged(); }
		}
		public string RowFooterSummaryStrFormat {
			get { return rowFooterSummaryStrFormat; }
			set { rowFooterSummaryStrFormat = value; SummaryChanged(); }
		}
		public bool AllNodesSummary {
			get { return allNodesSummary; }
			set { allNodesSummary = value; SummaryChanged(); }
		}
		/// <summary>
		/// Sets the width to the widest cell or caption of the column.
		/// </summary>
		public void BestFit() {
			if(treeList == null) return;
			// The computed width is stored directly, without the MinWidth check and without the
			// equality test that Width applies.
			width = visibleWidth = treeList.CalcColumnBestWidth(this);
			treeList.OnColumnSizeChanged(this);
			treeList.LayoutChanged();
		}
		void SummaryChanged() {
			if(treeList == null) return;
			// The whole footer is marked for recalculation, and then the column change is
			// reported.
			treeList.ViewInfo.SummaryFooterInfo.NeedsRecalcAll = true;
			Changed();
		}
		void Changed() {
			if(treeList != null) treeList.InternalColumnChanged(this, null);
		}
		protected override void Dispose(bool disposing) {
			// The column is removed only if it is still in the collection; removing it makes the
			// collection clear treeList.
			if(disposing && treeList != null && treeList.Columns.IndexOf(this) != -1)
				treeList.Columns.Remove(this);
			base.Dispose(disposing);
		}
		/// <summary>
		/// Returns the caption when it has one, otherwise the field name, which may itself be
		/// empty.
		/// </summary>
		public override string ToString() { return caption.Length > 0 ? caption : fieldName; }

		/// <summary>
		/// Turns cell values into display text and keeps the column's value type.
		/// </summary>
		public class ColumnFormatInfo {
			TreeListColumn column;
			internal ColumnFormatInfo(TreeListColumn column) {
				this.column = column;
			}
			public string GetDisplayText(object val) {
				// null and DBNull both display as empty text.
				if(val == null || val is DBNull) return string.Empty;
				return val.ToString();
			}
			public void ApplyColumnType(Type type) {
				// A null type falls back to object, which DefaultCellTextAlignment aligns Near.
				column.columnType = type == null ? typeof(object) : type;
			}
		}
	}
}
