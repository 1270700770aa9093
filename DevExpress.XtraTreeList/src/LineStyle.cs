namespace DevExpress.XtraTreeList {
    /// <summary>
    /// Specifies the pattern used to draw horizontal and vertical separator lines in a Tree List.
    /// </summary>
	public enum LineStyle {
        /// <summary>
        /// No lines are painted.
        /// </summary>
		None = 1,
        /// <summary>
        /// Fifty percent painted, fifty percent is the background color.
        /// </summary>
		Percent50 = 12,
        /// <summary>
        /// Seventy five percent painted, twenty five percent is the background color.
        /// </summary>
		Dark = 20,
        /// <summary>
        /// Twenty five percent painted, seventy five percent is the background color.
        /// </summary>
		Light = 18,
        /// <summary>
        /// Painted using fifty percent width.
        /// </summary>
		Wide = 23,
        /// <summary>
        /// Solid, one hundred percent painted.
        /// </summary>
		Solid = 0,
        /// <summary>
        /// An extra wide style.
        /// </summary>
		Large = 50
	}
}
