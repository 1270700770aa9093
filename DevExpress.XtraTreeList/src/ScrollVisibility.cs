namespace DevExpress.XtraTreeList {
    /// <summary>
    /// Specifies when to display scrollbars of a treelist.
    /// </summary>
    public enum ScrollVisibility {
        /// <summary>
        /// Scrollbars are never displayed.
        /// </summary>
        Never,
        /// <summary>
        /// Scrollbars are always displayed.
        /// </summary>
        Always,
        /// <summary>
        /// Scroll bars are displayed as necessary based on treelist's content.
        /// </summary>
        Auto
    };
}
