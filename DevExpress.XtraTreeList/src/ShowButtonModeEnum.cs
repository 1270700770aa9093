namespace DevExpress.XtraTreeList
{
	/// <summary>
	/// Specifies when to display the TreeListColumn's button [...] in the cell.
	/// <para>Visibility is determined by the 
	/// <see cref="DevExpress.XtraTreeList.Columns.TreeListColumn.ShowButtonMode"></see>
	/// property.
	/// </para>
	/// </summary>
	public enum ShowButtonModeEnum
	{
		/// <summary>
		/// The button is always visible in every cell in the column.
		/// </summary>
		ShowAlways,
		/// <summary>
		/// The button is only visible in the cells in a focused row.
		/// </summary>
		ShowForFocusedRow,
		/// <summary>
		/// The button is only visible in a focused cell.
		/// </summary>
		ShowForFocusedCell,
		/// <summary>
		/// The button is only visible in the editing cell (in edit mode).
		/// </summary>
		ShowOnlyInEditor
	}
}
