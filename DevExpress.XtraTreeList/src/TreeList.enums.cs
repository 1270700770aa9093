/*
 * Declares three plain enumerations: tree list interaction states, hit-test result kinds and
 * summary calculation types. None are flags, so each value stands alone.
 */
namespace DevExpress.XtraTreeList {
	public enum TreeListState { Regular, ColumnDragging, ColumnSizing, ColumnPressed, ColumnButtonPressed, Editing, NodePressed, NodeDragging, NodeSizing }
	public enum HitInfoType { None, Empty, ColumnButton, BehindColumn, Column, ColumnEdge, RowIndicator, RowIndicatorEdge, RowIndent, Row, 
						RowPreview, RowFooter, Cell, Button, StateImage, SelectImage, SummaryFooter, CustomizationForm }
    public enum SummaryItemType { None, Sum, Min, Max, Count, Average, Custom }
}
