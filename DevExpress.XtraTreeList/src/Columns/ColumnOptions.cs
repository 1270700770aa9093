using System;
namespace DevExpress.XtraTreeList.Columns {
    /// <summary>
    /// Specifies the end-user actions that are allowed for columns. 
    /// </summary>
	[Flags]
	public enum ColumnOptions {
        /// <summary>
        /// No user actions are allowed.
        /// </summary>
		None = 0x00, 
        /// <summary>
        /// Users can drag the column to change its position.
        /// </summary>
		CanMoved = 0x01,
        /// <summary>
        /// Users can resize the column.
        /// </summary>
		CanResized = 0x02,
        /// <summary>
        /// Users can sort tree list's values by clicking the column.
        /// </summary>
		CanSorted = 0x04,
        /// <summary>
        /// Users cannot change the column's values.
        /// </summary>
		ReadOnly = 0x08,
        /// <summary>
        /// Users cannot adjust the column's width.
        /// </summary>
		FixedWidth = 0x10,
        /// <summary>
        /// Users can focus cells in the column.
        /// </summary>
		CanFocused = 0x20,
        /// <summary>
        /// The column can be displayed on a customization form.
        /// </summary>
		ShowInCustomizationForm = 0x40,
        /// <summary>
        /// Users can drag the column in and out the customization form to hide or show the column.
        /// </summary>
		CanMovedToCustomizationForm = 0x80
	}
}
