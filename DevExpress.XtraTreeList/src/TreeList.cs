/*
 * Part of the TreeList control that covers four jobs: it decides when scroll bars are needed,
 * manages named view styles, runs the in-place cell editor, and keeps the node tree in step with a
 * bound data source. Default look comes from parallel arrays indexed by a style name's position in
 * defaultStyleNames, and GetStyleByName resolves aliases through ViewStyles. The editor path runs
 * ShowEditor, then ActivateEditor, then PostEditor, then HideEditorCore, and marks each stage with
 * a row indicator image. A data source is wrapped in DataViewData, ListData or NodesData, its
 * ListChanged event is routed to OnDataListChanged, and each list change is mapped to node
 * creation, deletion or renumbering so node ids follow list positions. Bulk changes are wrapped in
 * BeginUpdate with EndUpdate or CancelUpdate, and style changes set viewInfo.RC.NeedsRestore
 * before layout.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using DevExpress.Utils;
using DevExpress.Utils.Serializing;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList {
    public partial class TreeList : XtraEditors.Container.EditorContainer, XtraPrinting.IPrintable, XtraPrinting.IBasePrintable, Utils.Serializing.IXtraSerializable, XtraEditors.INavigatableControl, Utils.IToolTipControlClient {
        /// <summary>
        /// An explicit Never or Always setting wins. In auto-width mode a bar is needed when the
        /// value GetMinColumnsWidthRight(0) returns exceeds the client width left after the
        /// indicator column; otherwise the bar is needed when the total column width exceeds the
        /// client width.
        /// </summary>
        protected internal virtual bool IsNeededHScrollBar {
            get {
                if(HorzScrollVisibility == ScrollVisibility.Never) return false;
                if(HorzScrollVisibility == ScrollVisibility.Always) return true;
                if(IsAutoWidth)
                    return GetMinColumnsWidthRight(0) > ClientWidth - viewInfo.ViewRects.IndicatorWidth;
                return viewInfo.ViewRects.ColumnTotalWidth > ClientWidth;
            }
        }
        /// <summary>
        /// Measures only when scrolled to the top; once TopVisibleNodeIndex is above zero the bar
        /// is always needed, and an empty Nodes collection never needs one.
        /// </summary>
        protected internal virtual bool IsNeededVScrollBar {
            get {
                if(VertScrollVisibility == ScrollVisibility.Never) return false;
                if(VertScrollVisibility == ScrollVisibility.Always) return true;
                if(Nodes.Count == 0) return false;
                if(TopVisibleNodeIndex == 0) {
                    // With no measured rows height, estimates from RowCount times the row height.
                    // For example, 12 rows at 20 px give 240, against 250 - 20 - 20 = 210 for the
                    // client height minus the column panel and footer, so a bar is shown.
                    if(viewInfo.ViewRects.RowsTotalHeight <= 0) {
                        return RowCount * viewInfo.TotalRowHeight > ClientHeight - 
                            viewInfo.ColumnPanelHeight - viewInfo.FooterPanelHeight;
                    }
                    else return viewInfo.ViewRects.RowsTotalHeight > viewInfo.ViewRects.Rows.Height ||
                        RowCount > viewInfo.VisibleRowCount || !LowestRowFooterIsVisible;
                }
                return true;
            }
        }
        internal bool PreviewColumnExists { get { return Columns[PreviewFieldName] != null; } }
        bool LowestRowFooterIsVisible { get { return LowestRowFooterLines == 0; } }
        /// <summary>
        /// Lazily cached count: it is recalculated whenever the cached value is below Nodes.Count,
        /// which is why OnItemAdded resets it to -1. The setter triggers a layout only when the
        /// value actually changes.
        /// </summary>
        protected internal virtual int RowCount {
            get {
                if(rowCount < Nodes.Count) rowCount = CalcRowCount();
                return rowCount;
            }
            set {
                if(rowCount != value) {
                    rowCount = value;
                    LayoutChanged();
                }
            }
        }
        protected override Size DefaultSize { get { return new Size(400, 200); } }
        /// <summary>
        /// True while loading or before initialization completes; TreeLineStyle uses it to skip
        /// rebuilding the line brush during that phase.
        /// </summary>
        protected internal bool IsIniting { get { return IsLoading || !IsInitialized; } }
        #region UseTabKey
        bool CanUseTab { get { return IsSetOption(BehaviorOptionsFlags.UseTabKey); } }
        #endregion UseTabKey

        /// <summary>
        /// Hooks a newly added style so its changes reach OnStyleChanged and its default alignment
        /// comes from the painter. The layout pass is skipped while loading.
        /// </summary>
        void OnStyleAdded(object sender, EventArgs e) {
            ViewStyle vs = (ViewStyle)sender;
            vs.Changed += new EventHandler(OnStyleChanged);
            vs.GetDefaultHorzAlignment += new Utils.ViewStyleGetDefaultHorzAlignment(painter.OnGetDefaultHorzAlignment);
            viewInfo.RC.NeedsRestore = true;
            FireChanged();
            if(!IsLoading) LayoutChanged();
        }
        #region styles
        /// <summary>
        /// Clears the cached auto heights and refits columns before the layout pass, so sizes are
        /// recomputed from the changed style; the customization form is refreshed afterwards.
        /// </summary>
        void OnStyleChanged(object sender, EventArgs e) {
            FireChanged();
            viewInfo.RC.NeedsRestore = true;
            viewInfo.SummaryFooterInfo.NeedsRecalcRects = true;
            autoHeights.Clear();
            FitColumns();
            LayoutChanged();
            RefreshCustomizationForm();
        }

        /// <summary>
        /// Notifies the designer's IComponentChangeService that this control changed, but only at
        /// design time and not during loading; at run time it does nothing.
        /// </summary>
        public void FireChanged() {
            if(!DesignMode) return;
            if(IsLoading) return;
            System.ComponentModel.Design.IComponentChangeService ch = GetService(typeof(System.ComponentModel.Design.IComponentChangeService)) as System.ComponentModel.Design.IComponentChangeService;
            if(ch != null) ch.OnComponentChanged(this, null, null, null);
        }

        [DefaultValue(LineStyle.Percent50), XtraSerializableProperty]
        public LineStyle TreeLineStyle {
            get {
                return treeLineStyle;
            }
            set {
                if(treeLineStyle != value) {
                    treeLineStyle = value;
                    // During initialization the brush is not rebuilt, but the rows info is still
                    // refreshed.
                    if(!IsIniting) viewInfo.LineBrushChanged(treeLineStyle, GetStyleByName("TreeLine"));
                    RefreshRowsInfo();
                }
            }
        }
        [
        DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
        Browsable(false)
        ]
        public Utils.ViewStyleHashtable Styles {
            get {
                return styles;
            }
        }

        #region Print Styles
        [
        DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
        Browsable(false)
        ]
        public Utils.ViewStyleHashtable PrintStyles {
            get { return printer.Styles; }
        }
        #endregion Print Styles

        /// <summary>
        /// Alias table that GetStyleByName consults first: it maps a requested style name to the
        /// name of the style actually stored in Styles.
        /// </summary>
        [
        DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
        Browsable(false)
        ]
        public StyleHashTable ViewStyles {
            get {
                return viewStyles;
            }
        }
        /// <summary>
        /// Only "PressedColumn" inherits from another style ("HeaderPanel"); every other default
        /// style gets an empty parent name.
        /// </summary>
        internal static string DefaultParentStyleName(string style) {
            if(style == "PressedColumn") return "HeaderPanel";
            else return "";
        }
        internal static bool DefaultWordWrap(string style) {
            if(style == "Preview") return true;
            return false;
        }

        internal static bool DefaultStyleEnabled(string style) {
            if(style == "EvenRow" || style == "OddRow") return false;
            return true;
        }
        /// <summary>
        /// Entry i is the default back color for defaultStyleNames[i]; all three default arrays
        /// hold 17 entries, matching that list. For example, "FocusedRow" is index 3 and takes
        /// entry 3 of each array.
        /// </summary>
        internal static Color[] defaultBackColors = new Color[] { SystemColors.Control, 
            SystemColors.Control, SystemColors.Window, 
            Color.LightSkyBlue, Color.LightSalmon,
            SystemColors.Control, SystemColors.Control,
            SystemColors.Window, SystemColors.ControlDark,
            SystemColors.Highlight, SystemColors.Window, SystemColors.Window,
            SystemColors.Window, SystemColors.Control, SystemColors.Window,
            SystemColors.Highlight, SystemColors.InactiveCaption };
        /// <summary>
        /// An unknown name maps to index 0, so it receives the "Empty" defaults.
        /// </summary>
        internal static Color DefaultStyleBackColor(string style) {
            return defaultBackColors[CalcDefaultStyleIndex(style)];
        }
        static Color[] defaultForeColors = new Color[] { SystemColors.ControlText,
            SystemColors.ControlText, SystemColors.WindowText, 
            SystemColors.WindowText, SystemColors.WindowText,
            SystemColors.ControlText, SystemColors.Control, 
            Color.Blue, SystemColors.ControlLightLight, SystemColors.HighlightText,
            SystemColors.WindowText, SystemColors.ControlDark, SystemColors.ControlDark,
            SystemColors.ControlText, SystemColors.WindowText, SystemColors.HighlightText,
            SystemColors.InactiveCaptionText };
        internal static Color DefaultStyleForeColor(string style) {
            return defaultForeColors[CalcDefaultStyleIndex(style)];
        }
        static HorzAlignment[] defaultStyleHAlignments = new HorzAlignment[] { HorzAlignment.Center, 
            HorzAlignment.Near, HorzAlignment.Default, HorzAlignment.Default, HorzAlignment.Default,
            HorzAlignment.Default, HorzAlignment.Center, HorzAlignment.Center, HorzAlignment.Center,
            HorzAlignment.Default, HorzAlignment.Default, HorzAlignment.Default, HorzAlignment.Default,
            HorzAlignment.Near, HorzAlignment.Default, HorzAlignment.Default, HorzAlignment.Default };
        internal static HorzAlignment DefaultStyleHAlignment(string style) {
            return defaultStyleHAlignments[CalcDefaultStyleIndex(style)];
        }
        internal static VertAlignment DefaultStyleVAlignment(string style) {
            return VertAlignment.Center;
        }
        /// <summary>
        /// Resolves an alias through ViewStyles, uses the name itself when it has no alias, and
        /// falls back to the "Row" style when nothing is registered under the resolved name.
        /// </summary>
        public ViewStyle GetStyleByName(string name) {
            string real = (string)ViewStyles[name];
            if(real == null) real = name;
            ViewStyle res = Styles[real];
            if(res == null) res = Styles["Row"];
            return res;
        }
        /// <summary>
        /// Measures "Wg" in the fonts of Row, EvenRow and OddRow with a 100-unit layout width and
        /// returns the style whose text is strictly widest, so a tie keeps the earlier style. The
        /// Graphics object is disposed even if measuring throws.
        /// </summary>
        internal ViewStyle GetWidestRowStyle() {
            string[] rowStyleNames = new string[] { "Row", "EvenRow", "OddRow" };
            ViewStyle widestStyle = null;
            Graphics g = CreateGraphics();
            try {
                int widestWidth = 0;
                for(int i = 0; i < rowStyleNames.Length; i++) {
                    ViewStyle vs = GetStyleByName(rowStyleNames[i]);
                    if(vs == null) continue;
                    int width = Convert.ToInt32(g.MeasureString("Wg", vs.Font, 100).Width);
                    if(width > widestWidth || widestStyle == null) {
                        widestStyle = vs;
                        widestWidth = width;
                    }
                }
            }
            finally {
                g.Dispose();
            }
            return widestStyle;
        }
        /// <summary>
        /// Skipped while loading so mappings that were just deserialized are not overwritten;
        /// otherwise builds an identity map of name to name. Hashtable.Add would throw on a
        /// repeated name.
        /// </summary>
        internal void FillViewStyles(Hashtable viewStyles, string[] defaultStyleNames) {
            if(IsLoading) return;
            viewStyles.Clear();
            for(int i = 0; i < defaultStyleNames.Length; i++)
                viewStyles.Add(defaultStyleNames[i], defaultStyleNames[i]);
        }
        /// <summary>
        /// The order here is the index used by defaultBackColors, defaultForeColors and
        /// defaultStyleHAlignments, so inserting or reordering a name requires editing all three
        /// arrays in step.
        /// </summary>
        internal static string[] defaultStyleNames = new string[] {
            "Empty", "Preview", "FilterPanel", "FocusedRow",
            "FooterPanel", "GroupFooter", "GroupPanel", "GroupRow",
            "HeaderPanel", "HideSelectionRow", "HorzLine", "EvenRow",
            "OddRow", "PressedColumn", "Row", "SelectedRow", "VertLine"
			};
        /// <summary>
        /// Linear search that returns 0 for an unknown name and never returns -1.
        /// </summary>
        static internal int CalcDefaultStyleIndex(string style) {
            for(int i = 0; i < defaultStyleNames.Length; i++) {
                if(defaultStyleNames[i] == style) return i;
            }
            return 0;
        }
        /// <summary>
        /// Calls RegisterDefaultStyles with refresh set, so every existing default style is reset
        /// to its defaults, not only missing ones; the update bracket turns the changes into one
        /// layout pass.
        /// </summary>
        public void RestoreDefaultStyles() {
            if (IsLoading) return;
            BeginUpdate();
            try {
                RegisterDefaultStyles(true);
            } finally {
                EndUpdate();
            }
        }
        /// <summary>
        /// Without refresh, only missing default styles are created and existing ones keep their
        /// values. Afterwards every default style that exists is marked internal.
        /// </summary>
        internal void RegisterDefaultStyles(bool refresh) {
            if(refresh) this.viewInfo.RC.NeedsRestore = true;
            for(int i = 0; i < defaultStyleNames.Length; i++) {
                AddStyle(defaultStyleNames[i], refresh);
            }
            CheckDefaultStylesLoaded();
        }
        void CheckDefaultStylesLoaded() {
            for(int i = 0; i < defaultStyleNames.Length; i++) {
                ViewStyle vs = Styles[defaultStyleNames[i]];
                if(vs != null) vs.SetStyleAsInternal();
            }
        }
        /// <summary>
        /// Clears the parent name first and sets it last, so the default values are assigned to the
        /// style itself before it is re-parented. EvenRow and OddRow end up with Enabled removed,
        /// because DefaultOptions gives them Enabled and DefaultStyleEnabled then strips it.
        /// </summary>
        internal static void AddStyle(string styleName, ViewStyle s) {
            s.BeginUpdate();
            s.ParentStyleName = "";
            s.SetStyleAsInternal();
            s.BackColor = DefaultStyleBackColor(styleName);
            s.ForeColor = DefaultStyleForeColor(styleName);
            s.Font = ViewStyle.DefaultFont;
            s.HAlignment = DefaultStyleHAlignment(styleName);
            s.VAlignment = DefaultStyleVAlignment(styleName);
            s.WordWrap = DefaultWordWrap(styleName);
            s.Options = DefaultOptions(styleName);
            if(!DefaultStyleEnabled(styleName))
                s.Options = s.Options & ~StyleOptions.Enabled;
            s.ParentStyleName = DefaultParentStyleName(styleName);
            s.CancelUpdate();
        }
        /// <summary>
        /// An existing style is left untouched unless refresh is set; a new style is registered
        /// under this control's type name.
        /// </summary>
        internal void AddStyle(string style, bool refresh) {
            ViewStyle vs;
            if(Styles.Contains(style)) {
                if(!refresh) return;
                vs = Styles[style];
            }
            else vs = Styles.Add(style, GetType().Name);
            AddStyle(style, vs);
        }
        internal static string[] rowStyleNames = new string[] { "EvenRow", "OddRow", 
            "FocusedRow", "SelectedRow", "HideSelectionRow" };
        /// <summary>
        /// Traced cases: "PressedColumn" gives Enabled, UseForeColor and UseHorzAlignment.
        /// FocusedRow, SelectedRow and HideSelectionRow get ViewStyle's default options minus
        /// EnabledAll and UseBackColor. Row, EvenRow and OddRow are forced back to plain Enabled,
        /// even though EvenRow and OddRow are in rowStyleNames. Any other name gets Enabled.
        /// </summary>
        internal static StyleOptions DefaultOptions(string style) {
            StyleOptions v = StyleOptions.Enabled;
            if(style == "PressedColumn") v |= StyleOptions.UseForeColor | StyleOptions.UseHorzAlignment;
            StyleOptions dopt = ViewStyle.DefaultStyleOptions;
            dopt &= ~(StyleOptions.EnabledAll | StyleOptions.UseBackColor);
            if(Array.IndexOf(rowStyleNames, style) != -1)
                v = dopt;
            if(style == "Row" || style == "EvenRow" || style == "OddRow")
                v = StyleOptions.Enabled;
            return v;
        }
        /// <summary>
        /// Goes through GetStyleByName, so an unregistered name reports the Enabled flag of the
        /// "Row" style.
        /// </summary>
        internal bool IsUseStyle(string styleName) {
            ViewStyle vs = GetStyleByName(styleName);
            return (vs.Options & StyleOptions.Enabled) == 0 ? false : true;
        }
        internal void OnViewStyleValueChanged(object val) {
            viewInfo.RC.NeedsRestore = true;
            viewInfo.SummaryFooterInfo.NeedsRecalcRects = true;
            FireChanged();
            LayoutChanged();
        }

        /// <summary>
        /// Print styles share the painter's default alignment, and any change to one marks the
        /// printer's layout for recalculation.
        /// </summary>
        internal void OnPrintStyleAdded(ViewStyle printStyle) {
            printStyle.GetDefaultHorzAlignment += new Utils.ViewStyleGetDefaultHorzAlignment(painter.OnGetDefaultHorzAlignment);
            printStyle.Changed += new EventHandler(OnPrintStyleChanged);
            FireChanged();
        }

        void OnPrintStyleChanged(object sender, EventArgs e) {
            printer.printInfo.NeedsRecalc = true;
            FireChanged();
        }

        /// <summary>
        /// Only styles that cannot be deleted are checked. A fresh style is filled with the
        /// defaults for the same name and compared field by field, so a built-in style is
        /// serialized only when it differs from its defaults.
        /// </summary>
        protected void OnCheckIsNeedSerializeStyle(object sender, CheckIsNeedSerializeStyleEventArgs e) {
            if(e.Style == null) return;
            if(e.Style.CanDelete) return;
            ViewStyle def = new ViewStyle();
            if(CalcDefaultStyleIndex(e.Style.StyleName) != -1) {
                AddStyle(e.Style.StyleName, def);
                e.NeedSerialize = !def.IsFieldsEqualTo(e.Style);
            }
        }
        #endregion

        #region editor item
        [Browsable(false)]
        public XtraEditors.BaseEdit ActiveEditor {
            get { return ContainerHelper.ActiveEditor; }
        }
        /// <summary>
        /// Reads and writes go to the active editor; without one the getter returns null and the
        /// setter does nothing.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public virtual object EditingValue {
            get { 
                if(ActiveEditor == null) return null;
                return ActiveEditor.EditValue; 
            }
            set { if(ActiveEditor != null) ActiveEditor.EditValue = value; }
        }
        /// <summary>
        /// Posts the value first and then hides the editor; when validation fails PostEditor writes
        /// nothing, and the editor is still hidden.
        /// </summary>
        public virtual void CloseEditor() {
            PostEditor();
            HideEditor();
        }

        public virtual void HideEditor() {
            HideEditorCore(true);
        }
        /// <summary>
        /// Undoes what ActivateEditor set up: it resets the indicator image to 0, returns the
        /// control to the Regular state, updates the navigator buttons and raises the hidden-editor
        /// event. setFocus decides whether focus returns to the control.
        /// </summary>
        protected virtual void HideEditorCore(bool setFocus) {
            if(ActiveEditor == null) return;
            ContainerHelper.DeactivateEditor(setFocus);
            SetRowIndicatorImage(FocusedRow, 0);
            handler.SetControlState(TreeListState.Regular);
            navigationHelper.UpdateButtons();
            RaiseHiddenEditor();
        }
        /// <summary>
        /// Writes only when there is a focused node and an active, modified editor that passes
        /// validation. The last argument is true only on the first post since
        /// isFocusedNodeDataModified was last cleared. The cached cell value is updated so the row
        /// shows the posted value.
        /// </summary>
        public virtual void PostEditor() {
            if(FocusedNode == null || ActiveEditor == null || !ActiveEditor.IsModified) return;
            object value = null;
            if(!ContainerHelper.ValidateEditor()) return;
            try {
                Data.DataHelper.Posting = true;
                value = EditingValue;
                Data.SetEditValue(FocusedNode.Id, FocusedColumn, value, !isFocusedNodeDataModified);
                isFocusedNodeDataModified = true;
                FocusedRow[FocusedColumn].ViewInfo.EditValue = value;
                RaiseCellValueChanged(new CellValueChangedEventArgs(FocusedColumn, FocusedNode, value));
            }
            catch(Exception exc) {
                if(!(exc is XtraEditors.Controls.EditorValueException))
                    exc = new XtraEditors.Controls.EditorValueException(exc, exc.Message);
                ContainerHelper.OnInvalidValueException(exc, value);
            }
            finally {
                Data.DataHelper.Posting = false;
            }
        }

        /// <summary>
        /// Scrolls the focused column into view before locating the cell, so the editor bounds are
        /// taken after scrolling.
        /// </summary>
        public virtual void ShowEditor() {
            if (!CanShowEditor) return;
            MakeColumnVisible(viewInfo.ColumnsInfo[FocusedColumn]);
            XtraTreeList.ViewInfo.RowInfo ri = FocusedRow;
            if(ri != null) {
                XtraTreeList.ViewInfo.CellInfo ci = ri[FocusedColumn];
                if(ci != null) {
                    ActivateEditor(ci);
                }
            }
        }
        /// <summary>
        /// The editor is placed over the cell value rectangle clipped to the rows area. Activation
        /// is abandoned when the clipped width is zero or less, unless the clipped height equals
        /// the row height. The indicator image is set to 2 while editing, and the editor's
        /// read-only flag follows the column.
        /// </summary>
        void ActivateEditor(XtraTreeList.ViewInfo.CellInfo cell) {
            if(cell == null) return;
            Rectangle rc = Rectangle.Intersect(cell.CellValueRect, viewInfo.ViewRects.Rows);
            if(rc.Width <= 0 && rc.Height != viewInfo.RowHeight) return;
            SetRowIndicatorImage(cell.RowInfo, 2);
            ViewStyle vs = CloneEditStyle(cell);
            ContainerHelper.ActivateEditor(cell.Persistent, new XtraEditors.Container.UpdateEditorInfoArgs(false, rc, vs, 
                cell.ViewInfo.EditValue, LookAndFeel));
            if(vs.HAlignment == HorzAlignment.Default) vs.HAlignment = cell.ColumnInfo.DefaultCellTextAlignment;
            ActiveEditor.Properties.ReadOnly = cell.ColumnInfo.Column.ReadOnly;
            handler.SetControlState(TreeListState.Editing);
            navigationHelper.UpdateButtons();
            RaiseShownEditor();
        }
        /// <summary>
        /// Copies the cell style, and its parent if there is one, so settings made for the editor
        /// do not alter the shared cell styles. A Default alignment falls back to the column's
        /// default, and if it is still Default the copied parent gets the column default.
        /// </summary>
        static ViewStyle CloneEditStyle(XtraTreeList.ViewInfo.CellInfo cell) {
            ViewStyle vs = new ViewStyle();
            cell.Style.AssignTo(vs);
            if(cell.ParentStyle != null) {
                ViewStyle ps = new ViewStyle();
                cell.ParentStyle.AssignTo(ps);
                vs.RealParent = ps;
            }
            if(vs.HAlignment == HorzAlignment.Default) vs.HAlignment = cell.ColumnInfo.DefaultCellTextAlignment;
            if(vs.HAlignment == HorzAlignment.Default && vs.RealParent != null && vs.RealParent.HAlignment == HorzAlignment.Default)
                vs.RealParent.HAlignment = cell.ColumnInfo.DefaultCellTextAlignment;
            return vs;
        }

        /// <summary>
        /// Sets indicator image 1 to mark an unposted change and raises CellValueChanging with the
        /// editor's current value.
        /// </summary>
        protected internal virtual void OnActiveEditor_ValueChanged(object sender, EventArgs e) {
            SetRowIndicatorImage(FocusedRow, 1);
            RaiseCellValueChanging(new CellValueChangedEventArgs(FocusedColumn, FocusedNode, EditingValue));
        }

        /// <summary>
        /// Focus changes made while the container holds its internal focus lock are ignored.
        /// </summary>
        protected internal virtual void OnActiveEditor_GotFocus(object sender, EventArgs e) {
            if(ContainerHelper.InternalFocusLock != 0) return;
            RefreshRowsInfo();
        }

        /// <summary>
        /// With CloseEditorOnLostFocus set, a modified value is posted when the control itself no
        /// longer has focus. A HideException from posting returns early and leaves the editor open;
        /// otherwise the editor is hidden without taking focus back. The focused row is then
        /// repainted in its active or inactive state.
        /// </summary>
        protected internal virtual void OnActiveEditor_LostFocus(object sender, EventArgs e) {
            if(ContainerHelper.InternalFocusLock != 0) return;
            if(IsSetOption(BehaviorOptionsFlags.CloseEditorOnLostFocus)) {
                if(!HasFocus && ActiveEditor.IsModified) {
                    try {
                        PostEditor();
                    }
                    catch(Utils.HideException) { 
                        return; 
                    }
                }
                HideEditorCore(false);
            }
            Rectangle rc = viewInfo.SetFocusedRowActive(FocusedRowIndex, HasFocus);
            base.Invalidate(rc);
        }

        /// <summary>
        /// Repaints only the indicator area, and only when the image index actually changes.
        /// </summary>
        void SetRowIndicatorImage(XtraTreeList.ViewInfo.RowInfo ri, int imageIndex) {
            if(ri != null && ri.IndicatorImageIndex != imageIndex) {
                ri.IndicatorImageIndex = imageIndex;
                Invalidate(ri.IndicatorRect);
            }
        }
        #endregion
        /// <summary>
        /// Starts from the column's editor, or the default repository editor for the column type,
        /// and lets the event handler replace it per node; a handler's null keeps the column's.
        /// </summary>
        internal XtraEditors.Repository.RepositoryItem InternalGetCustomNodeCellEdit(Columns.TreeListColumn column, Nodes.TreeListNode node) {
            XtraEditors.Repository.RepositoryItem ri = GetColumnEdit(column);
            XtraTreeList.GetCustomNodeCellEditEventArgs cellEditEvent = new GetCustomNodeCellEditEventArgs(column, node, ri);
            RaiseGetCustomNodeCellEdit(cellEditEvent, ref ri); 
            // A handler that sets the item to null falls back to the column's editor.
            if(ri == null) ri = GetColumnEdit(column);
            return ri;
        }
        /// <summary>
        /// A column without its own editor gets the default repository item for its value type.
        /// </summary>
        protected virtual XtraEditors.Repository.RepositoryItem GetColumnEdit(Columns.TreeListColumn column) {
            if(column.ColumnEdit != null)  return column.ColumnEdit;
            return ContainerHelper.DefaultRepository.GetRepositoryItem(column.ColumnType);
        }

        /// <summary>
        /// A handler may substitute a style for this cell; a null result falls back to the style
        /// passed in.
        /// </summary>
        internal ViewStyle InternalGetCustomNodeCellStyle(Columns.TreeListColumn column, Nodes.TreeListNode node, ViewStyle style) {
            ViewStyle res = style;
            GetCustomNodeCellStyleEventArgs cellStyleEvent = new GetCustomNodeCellStyleEventArgs(column, node, res);
            RaiseGetCustomNodeCellStyle(cellStyleEvent, ref res); 
            if(res == null) res = style;
            return res;
        }
        #region data management
        /// <summary>
        /// Returns null for a node of another tree. For a DataView source the node's Id is used as
        /// the row index and the DataRow is returned; for any other source the node's own item
        /// values are returned. Any exception yields null.
        /// </summary>
        public virtual object GetDataRecordByNode(XtraTreeList.Nodes.TreeListNode node) {
            if(node == null || node.TreeList != this) return null;
            try {
                if(Data.DataList is DataView) {
                    return ((DataView)Data.DataList)[node.Id].Row;
                }
                return node.NodeItems;
            }
            catch {}
            return null;
        }
        public virtual void RefreshDataSource() {
            Data.Refresh();
        }
        /// <summary>
        /// With no data layer this returns null, so IsValidColumnName reports false.
        /// </summary>
        protected internal DataColumnInfo GetDataColumnInfo(string columnName) {
            if (Data == null) return null;
            return Data.GetDataColumnInfo(columnName);
        }
        internal bool IsValidColumnName(string columnName) {
            return (GetDataColumnInfo(columnName) != null);
        }
        /// <summary>
        /// Rewires the list-changed handler before the dataSource field is replaced, because
        /// SwitchListChangedEvent reads the current DataSource to unsubscribe. A DataSet is
        /// narrowed to its table named by DataMember before the storage is built.
        /// </summary>
        void CastDataSource(object dataSourceValue) {
            BeginUpdate();
            try {
                SwitchListChangedEvent(dataSourceValue);
                object dataStorageSource = dataSourceValue;
                if(dataSourceValue is DataSet) dataStorageSource = ((DataSet)dataSourceValue).Tables[DataMember];
                CreateInnerDataStorage(dataStorageSource);
                dataSource = dataSourceValue;
            }
            finally {
                CancelUpdate();
            }
        }
        /// <summary>
        /// Unsubscribing before subscribing means that passing the same source again leaves exactly
        /// one handler attached.
        /// </summary>
        void SwitchListChangedEvent(object newDataSource) {
            System.ComponentModel.IBindingList iblOld = GetBindingList(DataSource);
            if(iblOld != null) {
                iblOld.ListChanged -= new System.ComponentModel.ListChangedEventHandler(OnDataListChanged);
            }
            System.ComponentModel.IBindingList iblNew = GetBindingList(newDataSource);
            if(iblNew != null) {
                iblNew.ListChanged += new System.ComponentModel.ListChangedEventHandler(OnDataListChanged);
            }
        }

        /// <summary>
        /// Resolves a source to the list that raises change events: an IBindingList is used
        /// directly, a DataSet is narrowed to the DataMember table, and an IListSource supplies its
        /// list (a DataTable yields its DataView). Other sources return null and produce no change
        /// notifications.
        /// </summary>
        System.ComponentModel.IBindingList GetBindingList(object ds) {
            System.ComponentModel.IBindingList result = null;
            if(ds != null) {
                if(ds is System.ComponentModel.IBindingList) {
                    result = ds as System.ComponentModel.IBindingList;
                }
                else {
                    if(ds is DataSet) ds = ((DataSet)ds).Tables[DataMember];
                    if(ds is System.ComponentModel.IListSource)
                        result = ((System.ComponentModel.IListSource)ds).GetList() as System.ComponentModel.IBindingList;
                }
            }
            return result;
        }
        /// <summary>
        /// Chooses the data layer: a DataView, or a DataTable's DefaultView, becomes DataViewData;
        /// another IListSource's list or a plain IList becomes ListData; anything else, null
        /// included, becomes unbound NodesData.
        /// </summary>
        void CreateInnerDataStorage(object dataSourceValue) {
            DataView dv = null;
            if(dataSourceValue is DataView) dv = dataSourceValue as DataView;
            else if(dataSourceValue is DataTable) dv = ((DataTable)dataSourceValue).DefaultView;
            IList l = null;
            if(dv != null) l = dv;
            else if(dataSourceValue is System.ComponentModel.IListSource) l = (dataSourceValue as System.ComponentModel.IListSource).GetList();
            else l = dataSourceValue as System.Collections.IList;
            if(dv != null) {
                Data = new DataViewData(this, dv);
                return;
            }
            if(l != null) {
                Data = new ListData(this, l);
                return;
            }
            Data = new NodesData(this);
        }
        /// <summary>
        /// Rebuilds the columns from the data descriptors, giving each populated descriptor
        /// consecutive visible and absolute indexes. The column from descriptor 0 is widened by the
        /// first-column indent; with a 20 px indent, a 75 px width becomes 95. If descriptor 0
        /// cannot be populated, no column is widened.
        /// </summary>
        protected virtual void LoadDataColumns() {
            Columns.Clear();
            SortedColumns.Clear(); 
            System.ComponentModel.PropertyDescriptorCollection list = Data.DescriptorCollection;
            if(list != null) {
                int currVisibleIndex = 0;
                for(int i =0; i < list.Count; i++) {
                    System.ComponentModel.PropertyDescriptor prop = list[i];
                    if (!Data.CanPopulate(prop)) continue;
                    Columns.TreeListColumn column = CreateColumn(prop); 
                    if(column != null) {
                        column.visibleIndex = column.absoluteIndex = currVisibleIndex++;
                        if (i == 0) {
                            column.visibleWidth += viewInfo.FirstColumnIndent;
                            column.width = column.visibleWidth;
                        }
                    }
                }
            }
            RefreshColumnHandles(list);
        }

        /// <summary>
        /// Summary footers are always marked for full recalculation. While lockDataSource is
        /// nonzero, every change is ignored except an ItemDeleted with deletingNodeID at -1 and an
        /// index other than -1, which still removes the matching nodes.
        /// </summary>
        protected virtual void OnDataListChanged(object sender, System.ComponentModel.ListChangedEventArgs e) {
            this.viewInfo.SummaryFooterInfo.NeedsRecalcAll = true;
            if(lockDataSource != 0) {
                if (e.ListChangedType == ListChangedType.ItemDeleted && this.deletingNodeID == -1 && this.deletingNodeID != e.NewIndex) {
                    OnItemDeleted(e.NewIndex); 
                }
                return; 
            }
            switch(e.ListChangedType) {
                case ListChangedType.Reset:
                    OnReset();
                    break;
                case ListChangedType.ItemAdded:
                    OnItemAdded(e.NewIndex);
                    break;
                case ListChangedType.ItemDeleted:
                    OnItemDeleted(e.NewIndex);
                    break;
                case ListChangedType.ItemMoved:
                    OnItemMoved(e.OldIndex, e.NewIndex);
                    break;
                case ListChangedType.ItemChanged:
                    InternalItemChanged(e.NewIndex);
                    break;
                case ListChangedType.PropertyDescriptorAdded:
                    OnPropertyDescriptorAdded();
                    break;
                case ListChangedType.PropertyDescriptorDeleted:
                    OnPropertyDescriptorDeleted();
                    break;
                case ListChangedType.PropertyDescriptorChanged:
                    OnPropertyDescriptorChanged();
                    break;
            }
        }
        /// <summary>
        /// Rebuilds the tree from scratch, then focuses the node whose id equals the data layer's
        /// current position, selects the first cell and scrolls back by IncreaseVisibleRows so
        /// those extra rows stay in view.
        /// </summary>
        protected virtual void DoDataSourceChanged() {
            BeginUpdate();
            try {
                ClearInternalSettings();
                Nodes.Clear();
                ClearColumnErrors();
                ResetBindingManager();
                LoadNodes();
                if(RowCount > 0) {
                    FocusedNode = FindNodeByID(Data.Position);
                    FocusedCellIndex = 0;
                    if(ViewInfo.RowsInfo.IncreaseVisibleRows > 0)
                        TopVisibleNodeIndex -= ViewInfo.RowsInfo.IncreaseVisibleRows;
                }
                FitColumns();
            }
            finally {
                EndUpdate();
            }
        }

        /// <summary>
        /// The first cell is focused only after EndUpdate, and only when rows exist.
        /// </summary>
        protected virtual void OnReset() {
            BeginUpdate();
            try {
                ClearInternalSettings();
                ReloadNodes();
            }
            finally {
                EndUpdate();
            }
            if (RowCount > 0) FocusedCellIndex = 0;
        }

        /// <summary>
        /// Per-node data and the focused cell index are saved before Nodes is cleared and reapplied
        /// after LoadNodes, followed by sorting. The focused cell and the focused node (found by
        /// the data position) are set after EndUpdate.
        /// </summary>
        void ReloadNodes() {
            Hashtable ht = SaveNodesData();
            int fci = FocusedCellIndex;
            BeginUpdate();
            try {
                Nodes.Clear();
                if(Data != null) {
                    ResetBindingManager();
                    LoadNodes();
                    RestoreNodesData(ht);
                    FitColumns();
                    DoSort(Nodes);
                }
            }
            finally {
                EndUpdate();
            }
            FocusedCellIndex = fci;
            if(RowCount > 0) {
                FocusedNode = FindNodeByID(Data.Position);
            }
        }

        /// <summary>
        /// Ids after the inserted index shift by one to follow list positions. If any node already
        /// uses the new row's key as its parent key, the whole tree is reloaded so those nodes move
        /// under it.
        /// </summary>
        protected virtual void OnItemAdded(int index) {
            object parentValue = Data.GetValue(index, ParentFieldName);
            // Setting both counters to -1 makes RowCount recalculate on its next read.
            rowCount = allNodesCount = -1;
            // A node that already carries this index means the ids are out of step with the list,
            // so the tree is reloaded instead.
            if(FindNodeByID(index) == null) {
                TreeListNode parent = null;
                // A null parent value or one equal to RootValue places the new node at the root.
                if(parentValue != null && !parentValue.Equals(RootValue))
                    parent = FindNodeByKeyID(parentValue);
                InternalCreateNode(index, parent);
                SynchronizeNodesID(index, 1);
            } else {
                ReloadNodes();
                return;
            }
            object keyValue = Data.GetValue(index, KeyFieldName);
            if(keyValue != null && FindNodeByParentID(keyValue) != null) {
                ReloadNodes();
            }
        }
        /// <summary>
        /// Removes every node whose id matches the index, looking up again after each removal, then
        /// calls SynchronizeNodesID(index, -1) so the ids after the deleted position step back by
        /// one.
        /// </summary>
        protected virtual void OnItemDeleted(int index) {
            TreeListNode node = FindNodeByID(index);
            BeginUpdate();
            try {
                for(; node != null; node = FindNodeByID(index))
                    DeleteNodeCore(node, false);
                SynchronizeNodesID(index, -1);
            }
            finally {
                EndUpdate();
            }
        }
        /// <summary>
        /// An old index of -1 is treated as an addition and a new index of -1 as a deletion. The
        /// node is looked up before renumbering so the right one is moved. Moving 5 to 2 calls
        /// BoundSynchronizeNodesID(1, 1, 4), and moving 2 to 5 calls BoundSynchronizeNodesID(2, -1,
        /// 5); the moved node then takes the new index.
        /// </summary>
        protected virtual void OnItemMoved(int oldIndex, int newIndex) {
            if(oldIndex == newIndex) return;
            if(oldIndex == -1) {
                OnItemAdded(newIndex);
                return;
            }
            if(newIndex == -1) {
                OnItemDeleted(oldIndex);
                return;
            }
            TreeListNode node = FindNodeByID(oldIndex);
            if(oldIndex < newIndex) BoundSynchronizeNodesID(oldIndex, -1, newIndex);
            else BoundSynchronizeNodesID(newIndex - 1, 1, oldIndex - 1);
            if(node != null) node.SetId(newIndex);
            OnItemChanged(newIndex);
        }
        /// <summary>
        /// Internal entry point to the virtual OnItemChanged, used by OnDataListChanged for
        /// ItemChanged notifications.
        /// </summary>
        internal void InternalItemChanged(int index) {
            OnItemChanged(index);
        }

        #endregion

    }
}
